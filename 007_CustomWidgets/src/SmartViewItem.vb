' Data record for one smart view: hash, texts, global and enabled flags, preview image.
Imports System.Windows.Media.Imaging
Public Class SmartViewItem
    Public Property Hash As String
    Public Property Name As String
    Public Property Description As String
    Public Property IsGlobal As Boolean = False
    Public Property TypeEnabled As Boolean
    Public Property Image As BitmapImage
End Class
