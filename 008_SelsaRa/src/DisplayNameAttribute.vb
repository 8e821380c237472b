''' <summary>
''' Attribute placed at most once on a field. GetDisplayName reads it from enum fields and shows its
''' text instead of the field name.
''' </summary>
<AttributeUsage(AttributeTargets.Field, AllowMultiple:=False)>
Public Class DisplayNameAttribute
    Inherits Attribute

    Private _DisplayName As String

    Public Sub New(displayName As String)
        Me._DisplayName = displayName
    End Sub

    Public ReadOnly Property DisplayName() As String
        Get
            Return Me._DisplayName
        End Get
    End Property

End Class
