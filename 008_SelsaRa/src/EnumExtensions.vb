' Returns the DisplayName attribute text of an enum value's field, or the value's ToString when
' there is none.
Imports System.Reflection

Public Module EnumExtensions
    Public Function GetDisplayName(enumValue As [Enum]) As String
        ' A combined flags value or an undefined number has no field of that name, so it falls
        ' back to ToString.
        Dim fieldInfo = enumValue.[GetType]().GetField(enumValue.ToString())
        If fieldInfo IsNot Nothing Then
            Dim attrs = fieldInfo.GetCustomAttributes(GetType(DisplayNameAttribute), False)
            If attrs.Length > 0 Then
                Return (CType(attrs(0), DisplayNameAttribute)).DisplayName
            End If
        End If
        Return enumValue.ToString()
    End Function

End Module
