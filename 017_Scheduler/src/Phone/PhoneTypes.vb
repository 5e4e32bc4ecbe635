Namespace Classes
    ''' <summary>The kind of phone device a line runs on (hspLine.gModemType, clsLineWork.gModemType).</summary>
    Public Enum hspenum_modemtypes
        STANDARD = 0    ' serial voice modem
        TAPI = 1        ' system telephony line
        HSPCI = 2       ' PCI voice card
        HIPHONE = 3     ' USB phone-line box with a local handset
        HIFAX = 4       ' fax/voice modem
        Digium1 = 5
        Digium2 = 6
    End Enum
End Namespace

''' <summary>Text helpers of the phone system that need no line.</summary>
Public NotInheritable Class PhoneUtil
    Private Sub New()
    End Sub

    ''' <summary>
    ''' A caller-id name made presentable: commas become spaces, quotes are dropped, blank runs
    ''' collapse and each word is capitalised (' DOE,  "JOHN" ' gives "Doe John").
    ''' </summary>
    Public Shared Function FixCIDName(ByVal st As String) As String
        If st Is Nothing OrElse st.Trim = "" Then Return ""
        Dim s As String = st.Trim.Replace(",", " ").Replace("""", "")
        Dim words As New List(Of String)
        For Each w As String In s.Split(" "c)
            w = w.Trim
            If w <> "" Then words.Add(w.Substring(0, 1).ToUpper & w.Substring(1).ToLower)
        Next
        Return String.Join(" ", words)
    End Function

    ''' <summary>A path the program builds with "\" made usable on the system it runs on.</summary>
    Public Shared Function OsPath(ByVal p As String) As String
        If p Is Nothing Then Return ""
        Return p.Replace("\"c, IO.Path.DirectorySeparatorChar)
    End Function
End Class

Public Module PhoneGlobals
    ''' <summary>The phone system; Nothing when the phone interface is not started.</summary>
    Friend gPhoneApp As PhoneApp
    ''' <summary>The phone scripting interface (mailboxes, address book, voice commands).</summary>
    Friend ghsp As hsp
End Module
