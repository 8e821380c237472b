''' <summary>
''' A serializable layer record with public fields. ToString writes them as brace-delimited text
''' with quoted names. Clone builds a new instance field by field, and since every field is a string
''' or a value type, the copies share nothing mutable.
''' </summary>
<Serializable>
Public Class LayerStruct
  Public Name As String = ""
  Public TypeName As String = ""
  Public Color As Integer = 0
  Public Number As Integer = 0
  Public Visibility As Boolean = True
  
  Public Overrides Function ToString() As String
        Return "{Name: """ + Name + """, " + "TypeName: """ + TypeName + """, " + "Color: " + Color.ToString() + ", " + "Number: " + Number.ToString() + ", " + "Visibility: " + Visibility.ToString() + "}"
  End Function

  Public Function Clone() As LayerStruct
    Return New LayerStruct() With {.Color = Color, .Name = Name, .Number = Number, .TypeName = TypeName, .Visibility = Visibility}
  End Function
End Class
