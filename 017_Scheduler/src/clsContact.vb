' Holds one contact record as a serializable, COM-exposed class: names, several phone and fax
' numbers, emails, home and business addresses, announcement and wav settings, ring-pattern
' values, flag integers and generic misc slots. The constructor sets every String field to an
' empty string, so a fresh object reads back "" rather than Nothing. Almost every property is a
' direct get/set of one private field. Only First and Last pass incoming values through the
' private Filter routine, which strips a fixed set of characters and spells out ampersands. The
' five Sort members are public fields with no property wrapper.
Option Strict Off
Option Explicit On

''' <summary>
''' Serializable makes every instance field, private and public, part of the serialized state for
''' formatters that honor the attribute. Renaming, retyping or removing a field changes what
''' previously saved data maps onto.
''' </summary>
<Serializable()> _
<ComClass(clsContact.ClassId, clsContact.InterfaceId, clsContact.EventsId)> _
<System.Runtime.InteropServices.ComVisible(True)> _
Public Class clsContact
    ''' <summary>
    ''' Fixed GUID strings referenced by the ComClass attribute above; a new class needs its own
    ''' values rather than copies of these.
    ''' </summary>
    Public Const ClassId As String = "10AF1021-71EC-4B6E-BFFF-C4CDD7B1BCEA"
    Public Const InterfaceId As String = "EFD395DE-3FDC-446A-9F91-AF54B254C262"
    Public Const EventsId As String = "106331B6-03DE-4F1C-884D-0DB04AB3FC14"

    ''' <summary>
    ''' Cleans a name value before it is stored. Nothing or an all-whitespace input yields "".
    ''' Otherwise the trimmed text is scanned one character at a time, and each character is
    ''' dropped, replaced, or appended to the output. Trimming happens only before the scan, so
    ''' removed characters can leave spaces at the ends. For example, "  Smith &amp; Jones: #1 "
    ''' becomes "Smith  and  Jones 1", and "Ann :" becomes "Ann " with a trailing space.
    ''' </summary>
    Private Function Filter(ByVal instring As String) As String
        Dim i As Short
        Dim test As Integer
        Dim outp As String = ""
        Dim inp As String = ""

        ' Both guards return "" so callers never receive Nothing. The Nothing check must come
        ' first, because calling Trim on Nothing would throw.
        If instring Is Nothing Then
            Filter = ""
            Exit Function
        End If
        If Len(instring.Trim) = 0 Then
            Filter = ""
            Exit Function
        End If
        inp = instring.Trim
        ' Mid is 1-based, so the loop runs from 1 to the length of the trimmed string; an empty
        ' string never reaches this point.
        For i = 1 To Len(inp)

            ' Asc returns the character's code under the current ANSI code page. The numeric
            ' ranges below are therefore code-page values, not necessarily Unicode code points,
            ' for characters beyond 127.
            test = Asc(Mid(inp, i, 1))
            ' Codes 0 through 31, the control characters, fail this test and fall through to the
            ' label without being appended.
            If test < 0 OrElse test > 31 Then
                ' Codes 34 and 35, the double quote and the number sign, are dropped the same way.
                If test < 34 OrElse test > 35 Then
                    ' Code 37, the percent sign, is dropped.
                    If test <> 37 Then
                        ' An ampersand is not copied but expanded to " and " with a space on each
                        ' side, which is why "A&B" turns into "A and B".
                        If test = 38 Then
                            outp = outp & " and "
                        Else
                            ' Codes 58 to 64 cover the colon, semicolon, less-than, equals,
                            ' greater-than, question mark and at sign; all are skipped.
                            If test >= 58 AndAlso test <= 64 Then GoTo contloop
                            Select Case test
                                ' Backslash (92), DEL (127) and code 255 are also skipped.
                                ' Anything reaching Case Else is kept unchanged, such as letters,
                                ' digits, spaces, apostrophes, hyphens and periods.
                                Case 92, 127, 255
                                    GoTo contloop
                                Case Else
                                    outp = outp & Mid(inp, i, 1)
                            End Select
                        End If
                    End If
                End If
            End If
' Jump target for skipped characters; labels are case-insensitive, so the lowercase GoTo contloop
' reaches it.
ContLoop:
        Next
        ' The result can be shorter than the input, or longer when ampersands were expanded.
        Filter = outp
    End Function


    ''' <summary>
    ''' Initializes every String field to "" directly, bypassing the First and Last setters and
    ''' therefore Filter. Integer, Short, Boolean and Date fields and the public Sort fields keep
    ''' their type defaults of zero, False and the default Date.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        mvarperson = ""
        mvarnumber = ""
        mvarlast = ""
        mvarbusiness_phone = ""
        mvarpager_phone = ""
        mvaremail_address = ""
        mvarannouncement = ""
        mvarcell_phone = ""
        mvarannounce_wav = ""
        mvarcustom1 = ""
        mvarcustom2 = ""
        mvarcid_name = ""
        mvarprofile = ""
        mvarannounce_local_wav = ""
        mvaremail_address_2 = ""
        mvarbusiness_phone_2 = ""
        mvarcell_phone_2 = ""
        mvarhome_phone_2 = ""
        mvarpager_pin = ""
        mvarfax_home = ""
        mvarfax_work = ""
        mvarcompany_name = ""
        mvarhome_address_1 = ""
        mvarhome_address_2 = ""
        mvarhome_address_3 = ""
        mvarhome_city = ""
        mvarhome_state_province = ""
        mvarhome_postal_code = ""
        mvaremail_address_3 = ""
        mvarbusiness_address_1 = ""
        mvarbusiness_address_2 = ""
        mvarbusiness_address_3 = ""
        mvarbusiness_city = ""
        mvarbusiness_postal_code = ""
        mvarbusiness_state_province = ""
        mvarbusiness_country = ""
        mvarhome_country = ""
        mvarcid_group_category = ""
        mvarMisc1 = ""
        mvarMisc2 = ""
        mvarMisc3 = ""
        mvarMisc4 = ""
        mvarMisc5 = ""
        mvarMisc6 = ""
    End Sub

    ''' <summary>
    ''' Backs the First property; the field name differs from the property name.
    ''' </summary>
    Private mvarperson As String
    ''' <summary>
    ''' Backs home_phone rather than any generic number property; the constructor clears it to "".
    ''' </summary>
    Private mvarnumber As String
    ''' <summary>
    ''' flags and cidflags are plain integers here. This class assigns no meaning to their bits and
    ''' does no masking.
    ''' </summary>
    Private mvarflags As Integer

    Private mvarcidflags As Integer
    Private mvarlast As String

    Private mvarbusiness_phone As String
    Private mvarpager_phone As String
    Private mvaremail_address As String
    Private mvarannouncement As String
    Private mvarcell_phone As String
    Private mvarannounce_wav As String
    Private mvarcustom1 As String
    Private mvarcustom2 As String
    ''' <summary>
    ''' Declared Short, so a caller passing a larger Integer under Option Strict Off gets an
    ''' overflow error at the implicit conversion.
    ''' </summary>
    Private mvaranswer_rings_count As Short
    Private mvaranswer_rings As Boolean
    Private mvarcid_name As String
    Private mvarprofile As String
    Private mvarannounce_local_wav As String
    ''' <summary>
    ''' Ring-pattern settings are stored as given. Nothing here checks that the on, off and delay
    ''' values are positive or consistent with EnableRingPattern.
    ''' </summary>
    Private mvarEnableRingPattern As Boolean
    Private mvarRingOn As Integer
    Private mvarRingOff As Integer
    Private mvarRingDelay As Integer
    Private mvaremail_address_2 As String
    Private mvarbusiness_phone_2 As String
    Private mvarcell_phone_2 As String
    Private mvarhome_phone_2 As String
    Private mvarpager_pin As String
    Private mvarfax_home As String
    Private mvarfax_work As String
    Private mvarcompany_name As String
    Private mvarhome_address_1 As String
    Private mvarhome_address_2 As String
    Private mvarhome_address_3 As String
    Private mvarhome_city As String
    Private mvarhome_state_province As String
    Private mvarhome_postal_code As String
    Private mvaremail_address_3 As String
    Private mvarbusiness_address_1 As String
    Private mvarbusiness_address_2 As String
    Private mvarbusiness_address_3 As String
    Private mvarbusiness_city As String
    Private mvarbusiness_postal_code As String
    Private mvarbusiness_state_province As String
    Private mvarbusiness_country As String
    Private mvarhome_country As String
    Private mvarcid_group_category As String
    Private mvarMisc1 As String
    Private mvarMisc2 As String
    Private mvarMisc3 As String
    Private mvarMisc4 As String
    Private mvarMisc5 As String
    Private mvarMisc6 As String
    Private mvarMiscNum1 As Integer
    Private mvarMiscNum2 As Integer
    Private mvarMiscNum3 As Integer
    Private mvarMiscNum4 As Integer
    Private mvarRef As Integer
    ''' <summary>
    ''' Not set by the constructor, so it reads as the default Date value until assigned.
    ''' </summary>
    Private mvarLastCalled As Date
    Public Property LastCalled() As Date
        Get
            LastCalled = mvarLastCalled
        End Get
        Set(ByVal value As Date)
            mvarLastCalled = value
        End Set
    End Property

    ''' <summary>
    ''' Plain integer with no uniqueness or range check in this class.
    ''' </summary>
    Public Property Ref() As Integer
        Get
            Ref = mvarRef
        End Get
        Set(ByVal value As Integer)
            mvarRef = value
        End Set
    End Property

    ''' <summary>
    ''' The four MiscNum properties and six Misc properties are spare slots with no checks; their
    ''' meaning is decided entirely by callers.
    ''' </summary>
    Public Property MiscNum4() As Integer
        Get
            MiscNum4 = mvarMiscNum4
        End Get
        Set(ByVal value As Integer)
            mvarMiscNum4 = value
        End Set
    End Property

    Public Property MiscNum3() As Integer
        Get
            MiscNum3 = mvarMiscNum3
        End Get
        Set(ByVal value As Integer)
            mvarMiscNum3 = value
        End Set
    End Property

    Public Property MiscNum2() As Integer
        Get
            MiscNum2 = mvarMiscNum2
        End Get
        Set(ByVal value As Integer)
            mvarMiscNum2 = value
        End Set
    End Property

    Public Property MiscNum1() As Integer
        Get
            MiscNum1 = mvarMiscNum1
        End Get
        Set(ByVal value As Integer)
            mvarMiscNum1 = value
        End Set
    End Property

    Public Property Misc6() As String
        Get
            Misc6 = mvarMisc6
        End Get
        Set(ByVal value As String)
            mvarMisc6 = value
        End Set
    End Property

    Public Property Misc5() As String
        Get
            Misc5 = mvarMisc5
        End Get
        Set(ByVal value As String)
            mvarMisc5 = value
        End Set
    End Property

    Public Property Misc4() As String
        Get
            Misc4 = mvarMisc4
        End Get
        Set(ByVal value As String)
            mvarMisc4 = value
        End Set
    End Property

    Public Property Misc3() As String
        Get
            Misc3 = mvarMisc3
        End Get
        Set(ByVal value As String)
            mvarMisc3 = value
        End Set
    End Property

    Public Property Misc2() As String
        Get
            Misc2 = mvarMisc2
        End Get
        Set(ByVal value As String)
            mvarMisc2 = value
        End Set
    End Property

    Public Property Misc1() As String
        Get
            Misc1 = mvarMisc1
        End Get
        Set(ByVal value As String)
            mvarMisc1 = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given, with no lookup against any list of groups.
    ''' </summary>
    Public Property cid_group_category() As String
        Get
            cid_group_category = mvarcid_group_category
        End Get
        Set(ByVal value As String)
            mvarcid_group_category = value
        End Set
    End Property

    ''' <summary>
    ''' The address, country, fax and secondary phone and email properties from here on store
    ''' whatever is assigned, including Nothing. Unlike First and Last, they do no trimming or
    ''' filtering.
    ''' </summary>
    Public Property home_country() As String
        Get
            home_country = mvarhome_country
        End Get
        Set(ByVal Value As String)
            mvarhome_country = Value
        End Set
    End Property

    Public Property business_country() As String
        Get
            business_country = mvarbusiness_country
        End Get
        Set(ByVal Value As String)
            mvarbusiness_country = Value
        End Set
    End Property

    Public Property business_state_province() As String
        Get
            business_state_province = mvarbusiness_state_province
        End Get
        Set(ByVal Value As String)
            mvarbusiness_state_province = Value
        End Set
    End Property

    Public Property business_postal_code() As String
        Get
            business_postal_code = mvarbusiness_postal_code
        End Get
        Set(ByVal Value As String)
            mvarbusiness_postal_code = Value
        End Set
    End Property

    Public Property business_city() As String
        Get
            business_city = mvarbusiness_city
        End Get
        Set(ByVal Value As String)
            mvarbusiness_city = Value
        End Set
    End Property

    Public Property business_address_3() As String
        Get
            business_address_3 = mvarbusiness_address_3
        End Get
        Set(ByVal Value As String)
            mvarbusiness_address_3 = Value
        End Set
    End Property

    Public Property business_address_2() As String
        Get
            business_address_2 = mvarbusiness_address_2
        End Get
        Set(ByVal Value As String)
            mvarbusiness_address_2 = Value
        End Set
    End Property

    Public Property business_address_1() As String
        Get
            business_address_1 = mvarbusiness_address_1
        End Get
        Set(ByVal Value As String)
            mvarbusiness_address_1 = Value
        End Set
    End Property

    Public Property email_address_3() As String
        Get
            email_address_3 = mvaremail_address_3
        End Get
        Set(ByVal Value As String)
            mvaremail_address_3 = Value
        End Set
    End Property

    Public Property home_postal_code() As String
        Get
            home_postal_code = mvarhome_postal_code
        End Get
        Set(ByVal Value As String)
            mvarhome_postal_code = Value
        End Set
    End Property

    Public Property home_state_province() As String
        Get
            home_state_province = mvarhome_state_province
        End Get
        Set(ByVal Value As String)
            mvarhome_state_province = Value
        End Set
    End Property

    Public Property home_city() As String
        Get
            home_city = mvarhome_city
        End Get
        Set(ByVal Value As String)
            mvarhome_city = Value
        End Set
    End Property

    Public Property home_address_3() As String
        Get
            home_address_3 = mvarhome_address_3
        End Get
        Set(ByVal Value As String)
            mvarhome_address_3 = Value
        End Set
    End Property

    Public Property home_address_2() As String
        Get
            home_address_2 = mvarhome_address_2
        End Get
        Set(ByVal Value As String)
            mvarhome_address_2 = Value
        End Set
    End Property

    Public Property home_address_1() As String
        Get
            home_address_1 = mvarhome_address_1
        End Get
        Set(ByVal Value As String)
            mvarhome_address_1 = Value
        End Set
    End Property

    Public Property company_name() As String
        Get
            company_name = mvarcompany_name
        End Get
        Set(ByVal Value As String)
            mvarcompany_name = Value
        End Set
    End Property

    Public Property fax_work() As String
        Get
            fax_work = mvarfax_work
        End Get
        Set(ByVal Value As String)
            mvarfax_work = Value
        End Set
    End Property

    Public Property fax_home() As String
        Get
            fax_home = mvarfax_home
        End Get
        Set(ByVal Value As String)
            mvarfax_home = Value
        End Set
    End Property

    Public Property pager_pin() As String
        Get
            pager_pin = mvarpager_pin
        End Get
        Set(ByVal Value As String)
            mvarpager_pin = Value
        End Set
    End Property

    Public Property home_phone_2() As String
        Get
            home_phone_2 = mvarhome_phone_2
        End Get
        Set(ByVal Value As String)
            mvarhome_phone_2 = Value
        End Set
    End Property

    Public Property cell_phone_2() As String
        Get
            cell_phone_2 = mvarcell_phone_2
        End Get
        Set(ByVal Value As String)
            mvarcell_phone_2 = Value
        End Set
    End Property

    Public Property business_phone_2() As String
        Get
            business_phone_2 = mvarbusiness_phone_2
        End Get
        Set(ByVal Value As String)
            mvarbusiness_phone_2 = Value
        End Set
    End Property

    Public Property email_address_2() As String
        Get
            email_address_2 = mvaremail_address_2
        End Get
        Set(ByVal Value As String)
            mvaremail_address_2 = Value
        End Set
    End Property

    ''' <summary>
    ''' RingDelay, RingOff and RingOn are raw integers; no unit or conversion is applied in this
    ''' class.
    ''' </summary>
    Public Property RingDelay() As Integer
        Get
            RingDelay = mvarRingDelay
        End Get
        Set(ByVal value As Integer)
            mvarRingDelay = value
        End Set
    End Property

    Public Property RingOff() As Integer
        Get
            RingOff = mvarRingOff
        End Get
        Set(ByVal value As Integer)
            mvarRingOff = value
        End Set
    End Property

    Public Property RingOn() As Integer
        Get
            RingOn = mvarRingOn
        End Get
        Set(ByVal value As Integer)
            mvarRingOn = value
        End Set
    End Property

    ''' <summary>
    ''' A separate Boolean; reading RingOn, RingOff or RingDelay does not consult it.
    ''' </summary>
    Public Property EnableRingPattern() As Boolean
        Get
            EnableRingPattern = mvarEnableRingPattern
        End Get
        Set(ByVal value As Boolean)
            mvarEnableRingPattern = value
        End Set
    End Property

    ''' <summary>
    ''' announce_local_wav and announce_wav are independent strings; no path check or file access
    ''' happens here.
    ''' </summary>
    Public Property announce_local_wav() As String
        Get
            announce_local_wav = mvarannounce_local_wav
        End Get
        Set(ByVal value As String)
            mvarannounce_local_wav = value
        End Set
    End Property

    Public Property profile() As String
        Get
            profile = mvarprofile
        End Get
        Set(ByVal value As String)
            mvarprofile = value
        End Set
    End Property

    Public Property cid_name() As String
        Get
            cid_name = mvarcid_name
        End Get
        Set(ByVal value As String)
            mvarcid_name = value
        End Set
    End Property

    ''' <summary>
    ''' answer_rings and answer_rings_count are stored independently; setting the count does not
    ''' turn answer_rings on.
    ''' </summary>
    Public Property answer_rings() As Boolean
        Get
            answer_rings = mvaranswer_rings
        End Get
        Set(ByVal value As Boolean)
            mvaranswer_rings = value
        End Set
    End Property

    Public Property answer_rings_count() As Short
        Get
            answer_rings_count = mvaranswer_rings_count
        End Get
        Set(ByVal value As Short)
            mvaranswer_rings_count = value
        End Set
    End Property

    Public Property custom2() As String
        Get
            custom2 = mvarcustom2
        End Get
        Set(ByVal value As String)
            mvarcustom2 = value
        End Set
    End Property

    Public Property custom1() As String
        Get
            custom1 = mvarcustom1
        End Get
        Set(ByVal value As String)
            mvarcustom1 = value
        End Set
    End Property

    Public Property announce_wav() As String
        Get
            announce_wav = mvarannounce_wav
        End Get
        Set(ByVal value As String)
            mvarannounce_wav = value
        End Set
    End Property

    Public Property cell_phone() As String
        Get
            cell_phone = mvarcell_phone
        End Get
        Set(ByVal value As String)
            mvarcell_phone = value
        End Set
    End Property

    Public Property announcement() As String
        Get
            announcement = mvarannouncement
        End Get
        Set(ByVal value As String)
            mvarannouncement = value
        End Set
    End Property

    Public Property email_address() As String
        Get
            email_address = mvaremail_address
        End Get
        Set(ByVal value As String)
            mvaremail_address = value
        End Set
    End Property

    Public Property pager_phone() As String
        Get
            pager_phone = mvarpager_phone
        End Get
        Set(ByVal value As String)
            mvarpager_phone = value
        End Set
    End Property

    Public Property business_phone() As String
        Get
            business_phone = mvarbusiness_phone
        End Get
        Set(ByVal value As String)
            mvarbusiness_phone = value
        End Set
    End Property

    ''' <summary>
    ''' Reads back the filtered form, so an assigned value can differ when read. For example,
    ''' "O'Neil &amp; Co." reads back as "O'Neil  and  Co.".
    ''' </summary>
    Public Property Last() As String
        Get
            Last = mvarlast
        End Get
        Set(ByVal value As String)
            ' Filter maps Nothing to "", so Last never holds Nothing after a set.
            mvarlast = Filter(value)
        End Set
    End Property

    Public Property cidflags() As Integer
        Get
            cidflags = mvarcidflags
        End Get
        Set(ByVal value As Integer)
            mvarcidflags = value
        End Set
    End Property

    Public Property flags() As Integer
        Get
            flags = mvarflags
        End Get
        Set(ByVal Value As Integer)
            mvarflags = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes mvarnumber. Numbers are not filtered, so characters such as # or : that
    ''' Filter would remove are kept here.
    ''' </summary>
    Public Property home_phone() As String
        Get
            home_phone = mvarnumber
        End Get
        Set(ByVal Value As String)
            mvarnumber = Value
        End Set
    End Property

    ''' <summary>
    ''' Same filtering as Last. "Mary-Ann" stays intact because the hyphen (45) lies outside every
    ''' dropped range.
    ''' </summary>
    Public Property First() As String
        Get
            First = mvarperson
        End Get
        Set(ByVal Value As String)
            ' Nothing or whitespace-only input leaves First as "", not Nothing.
            mvarperson = Filter(Value)
        End Set
    End Property

    ''' <summary>
    ''' Public fields rather than properties, so they have no accessor logic. They start at zero and
    ''' are serialized with the rest of the instance.
    ''' </summary>
    Public SortCIDAnnounce As Short
    Public SortCIDBlocked As Short
    Public SortCIDGreeting As Short
    Public SortHangup As Short
    Public SortVoiceDial As Short
End Class
