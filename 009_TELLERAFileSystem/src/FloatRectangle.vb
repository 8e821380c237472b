''' <summary>
''' A serializable rectangle whose position and size are Decimal values, not floats.
''' </summary>
<Serializable()>
Public Class FloatRectangle

#Region " Properties "

  Property X As Decimal
  Property Y As Decimal
  Property Width As Decimal
  Property Height As Decimal

#End Region

End Class
