''' <summary>
''' Measurement units; MeasurementUnit matches their names as text ("inch", "mil", "mm", "cm").
''' </summary>
Public Enum Units
    inch
    mil
    mm
    cm
End Enum

''' <summary>
''' The board layers a file layer can be identified as: the keys of CAMIntegration.LayerCatalog,
''' labelled with its friendly names.
''' </summary>
Public Enum LayerNames
    <DisplayName("Board Outline")> BoardOutline
    <DisplayName("Top Copper")> TopCopper
    <DisplayName("Top Silk Screen")> TopSilkScreen
    <DisplayName("Top Solder Mask")> TopSolderMask
    <DisplayName("Top Solder Paste")> TopSolderPaste
    <DisplayName("Top Stencil")> TopStencil
    <DisplayName("Bottom Copper")> BottomCopper
    <DisplayName("Bottom Silk Screen")> BottomSilkScreen
    <DisplayName("Bottom Solder Mask")> BottomSolderMask
    <DisplayName("Bottom Solder Paste")> BottomSolderPaste
    <DisplayName("Bottom Stencil")> BottomStencil
    <DisplayName("Plated Drills")> PlatedDrills
    <DisplayName("Non-Plated Drills")> NonPlatedDrills
    <DisplayName("Plated Internal Routes")> PlatedInternalRouts
    <DisplayName("Non-Plated Internal Routes")> NonPlatedInternalRouts
End Enum

''' <summary>
''' Kind of a ResultMessage.
''' </summary>
Public Enum Severity
    errors
End Enum
