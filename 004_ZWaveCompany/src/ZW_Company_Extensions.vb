' Lets enum constants carry long and short display names through custom attributes, and reads them
' back with extension methods on any Enum. Each reader finds the constant's field by its ToString
' name through reflection and returns the first matching attribute's Value. It falls back to the
' constant's name when the field has no such attribute, and returns an empty string when the field
' can't be found or read.
Imports System.Reflection

Public Module ZW_Company_Extensions

    Public NotInheritable Class LongNameAttribute
        Inherits Attribute

        Public Value As String

        Public Sub New(_Value As String)
            Value = _Value
        End Sub

    End Class

    Public NotInheritable Class ShortNameAttribute
        Inherits Attribute

        Public Value As String

        Public Sub New(_Value As String)
            Value = _Value
        End Sub

    End Class

    <System.Runtime.CompilerServices.Extension>
    Public Function LongName(EnumConstant As [Enum]) As String

        Dim fi As FieldInfo
        Try
            fi = EnumConstant.GetType().GetField(EnumConstant.ToString())
        Catch ex As Exception
            Return ""
        End Try
        Dim aattr As LongNameAttribute()
        ' An undefined value or a flags combination formats as "5" or "A, B", which names no
        ' field, so the result is "".
        If fi Is Nothing Then Return ""
        aattr = Nothing
        Try
            aattr = CType(fi.GetCustomAttributes(GetType(LongNameAttribute), False), LongNameAttribute())
        Catch ex As Exception
            Return ""
        End Try

        If aattr Is Nothing Then Return ""

        If aattr.Length > 0 Then
            Return aattr(0).Value
        Else
            Return EnumConstant.ToString()
        End If
    End Function


    <System.Runtime.CompilerServices.Extension>
    Public Function ShortName(EnumConstant As [Enum]) As String

        Dim fi As FieldInfo = Nothing
        Try
            fi = EnumConstant.GetType().GetField(EnumConstant.ToString())
        Catch ex As Exception
        End Try
        ' A failed lookup is swallowed above, leaving fi Nothing so this returns "".
        If fi Is Nothing Then Return ""
        Dim aattr As ShortNameAttribute() = Nothing
        Try
            aattr = CType(fi.GetCustomAttributes(GetType(ShortNameAttribute), False), ShortNameAttribute())
        Catch ex As Exception
            Return ""
        End Try

        If aattr Is Nothing Then Return ""

        If aattr.Length > 0 Then
            Return aattr(0).Value
        Else
            Return EnumConstant.ToString()
        End If
    End Function

End Module
