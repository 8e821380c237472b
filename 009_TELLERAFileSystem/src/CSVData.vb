''' <summary>
''' Holds the state of one delimited-text import, tagged BOM or PNP through MyFileType, with BOM as
''' the default. HeaderRowIndex and every Index_ column property start at -1. No zero-based position
''' can take that value, so it stands for unset. RawData keeps whole lines as strings, while
''' ParsedData, CombinedData and SingleRowData keep rows as string arrays. All four of these
''' collections and HeaderRow start empty, and ColumnDefinitionsMatch starts False.
''' </summary>
Public Class CSVData

#Region " Enums "

  Enum FileType
    BOM
    PNP
  End Enum

#End Region

#Region " Properties "

  Property HeaderRow As Collections.ObjectModel.Collection(Of String) = New Collections.ObjectModel.Collection(Of String)
  Property HeaderRowIndex As Integer = -1
  Property ColumnDefinitionsMatch As Boolean = False
  Property Index_DESC As Integer = -1
  Property Index_DNP As Integer = -1
  Property Index_Footprint As Integer = -1
  Property Index_LocationX As Integer = -1
  Property Index_LocationY As Integer = -1
  Property Index_MFG As Integer = -1
  Property Index_MFGPN As Integer = -1
  Property Index_VEND As Integer = -1
  Property Index_VENDPN As Integer = -1
  Property Index_Orientation As Integer = -1
  Property Index_QTY As Integer = -1
  Property Index_RefDes As Integer = -1
  Property Index_Side As Integer = -1
  Property Index_SizeX As Integer = -1
  Property Index_SizeY As Integer = -1
  Property MyFileType As FileType = FileType.BOM
  Property ParsedData As Collections.ObjectModel.Collection(Of String()) = New Collections.ObjectModel.Collection(Of String())
  Property CombinedData As Collections.ObjectModel.Collection(Of String()) = New Collections.ObjectModel.Collection(Of String())
  Property RawData As Collections.ObjectModel.Collection(Of String) = New Collections.ObjectModel.Collection(Of String)
  Property SingleRowData As Collections.ObjectModel.Collection(Of String()) = New Collections.ObjectModel.Collection(Of String())

#End Region

End Class
