Option Strict Off
Option Explicit On

<System.Runtime.InteropServices.ComVisible(True)> Public Class QueryString
      Dim items As New Collection
      Dim keys As New Collection
      Public LastError As Short
      Public Sub remove(ByRef index As Object)
          On Error Resume Next
          items.Remove(index)
      End Sub
      Public Default Property Item(ByVal index As Object) As Object
          Get
              Try
                  Item = items.Item(index)
                  Exit Property
              Catch ex As Exception
                  ' A missing key or position is not an error to the caller. Item returns
                  ' Nothing and only LastError records the failure.
                  LastError = Err.Number
              End Try
              Item = Nothing
          End Get
          Set(ByVal Value As Object)
          End Set
      End Property

      Public Function count() As Short
          count = items.Count
      End Function

      ''' <summary>
      ''' The Collection is 1-based. Entries can be read by that position or by key, and key
      ''' lookup ignores case.
      ''' </summary>
      Public Sub Add(ByRef Item As Object, ByRef key As String)
          On Error Resume Next
          ' A duplicate key makes Add fail, and the error is ignored, so the first value stored
          ' under a key is the one kept.
          items.Add(Item, key)
          keys.Add(item:=key)
      End Sub

  End Class

  <System.Runtime.InteropServices.ComVisible(True)> Public Class Cookies

      Public state As StateObject

      Private Function GetCookie(ByVal find_name As String) As Object
          Try
              For Each s As String In state.hdrs
                  ' Any header whose text contains "cookie" in any case is scanned. The first
                  ' match across all headers wins.
                  If InStr(1, UCase(s), "COOKIE") <> 0 Then

                      ' Only the first ":" ends the header name, so cookie values may contain
                      ' colons.
                      Dim pos As Integer = InStr(1, s, ":") ' find the first ":"
                      If pos <> 0 Then
                          ' get only the cookies
                          Dim c As String = Mid(s, pos + 1)
                          '  split into each of the cookie name=value pairs, delimited by a ;

                          Dim v() As String = Split(c, ";") 'split the cookie string by the semicolon

                          ' we should now have an array of name=value strings in v, one per cookie
                          If Not v Is Nothing Then

                              For i As Integer = 0 To UBound(v)  ' iterate through the array
                                  If v(i) <> "" Then ' we must check for the condition where there are no cookies and has a bogus name=value pair to avoid an error
                                      c = v(i)  ' get the current cookie
                                      ' Splitting at the first "=" keeps any later "=" in the
                                      ' value. For "Cookie: a=1; b=x=y", asking for b returns
                                      ' "x=y".
                                      pos = InStr(1, c, "=") 'split it by the first = 
                                      If pos <> 0 Then ' skip entries that have no =
                                          Dim n As String = Mid(c, 1, pos - 1).Trim ' get the name off the left of the =
                                          Dim Value As String = Mid(c, pos + 1).Trim ' and the value off the right

                                          ' The name match is case-sensitive.
                                          If find_name.Trim = n Then ' trim needed because of the space after a ;
                                              ' we've found the one we're looking for
                                              Return Value
                                          End If
                                      End If
                                  End If
                              Next i
                          End If
                      End If
                  End If
              Next
          Catch ex As Exception
              ' A failure here, including a Nothing name, is logged and the caller gets Nothing.
              Global_Utils.WriteMon("Error", "Error getting cookie " & find_name & " at " & state.remoteip & ", " & ex.Message, "", 0, "BravoBex", 0, True)
          End Try
          Return Nothing 'we didn't find it
      End Function

      Public Default ReadOnly Property Item(ByVal index As Object) As Object
          Get
              Try
                  Item = GetCookie(index)
              Catch
                  Item = Nothing
              End Try
          End Get
      End Property

      Public Function count() As Short
          Dim l As String
          Dim pos As Integer
          Dim i As Integer
          Dim c As String
          Dim v() As String
          count = 0
          Try
              For Each l In state.hdrs
                  If InStr(1, UCase(l), "COOKIE") <> 0 Then
                      pos = InStr(1, l, ":")
                      If pos <> 0 Then
                          ' get only the cookies
                          c = Mid(l, pos + 1)
                          ' split into each of the cookie name=value pairs, delimited by a ;
                          v = Split(c, ";")
                          For i = 0 To UBound(v)
                              ' Empty segments, such as the one after a trailing ";", are
                              ' skipped. So are segments with no "=", which makes "a=1; ;b"
                              ' count as 1.
                              If v(i) <> "" Then ' we must check for an empty string to avoid an error
                                  c = v(i)  ' get the current cookie
                                  pos = InStr(1, c, "=")
                                  If pos <> 0 Then ' skip entries that have no =
                                      count = count + 1
                                  End If
                              End If
                          Next i
                      End If
                  End If
              Next
          Catch ex As Exception
              Global_Utils.WriteMon("Error", "Error counting cookies for " & state.UserName & " at " & state.remoteip & ", " & ex.Message, "", 0, "BravoBex", 0, True)
          End Try

      End Function
  End Class
