''' <summary>
''' SmartView starts as a new instance, so it is initially never Nothing.
''' </summary>
Public Class GlobalTemplateView

#Region " Properties "

  Property Name As String
  Property Description As String
  Property ThumbnailPath As String
  Property SmartView As SmartView = New SmartView

#End Region


End Class
