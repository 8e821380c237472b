Imports System.ComponentModel
Imports System.Collections.ObjectModel

''' <summary>
''' All members are Shared and stateless. Each one reads or writes the application through the
''' late-bound o.CAM object, so member names and argument types are checked only at run time. The
''' scans here treat layer numbers as starting at 1.
''' </summary>
Public Class Layer

    'Manage CAM tecnology dependency
    Public Class Names
        Public Const BoardOutline = "BoardOutline"
        ''' <summary>
        ''' Used by CoreCam Rotation Polarity, Panel and Labeling functions
        ''' </summary>
        ''' <remarks></remarks>
        Public Const BottomCopper = "BottomCopper"
        ''' <summary>
        ''' Used by CoreCam Rotation Polarity, Panel and Labeling functions
        ''' </summary>
        ''' <remarks></remarks>
        Public Const BottomSilkScreen = "BottomSilkScreen"
        ''' <summary>
        ''' Used by CoreCam Rotation Polarity, Panel and Labeling functions
        ''' </summary>
        ''' <remarks></remarks>
        Public Const BottomSolderMask = "BottomSolderMask"
        ''' <summary>
        ''' Used by CoreCam Rotation Polarity, Panel and Labeling functions
        ''' </summary>
        ''' <remarks></remarks>
        Public Const BottomSolderPaste = "BottomSolderPaste"
        ''' <summary>
        ''' Used by CoreCam Rotation Polarity, Panel and Labeling functions
        ''' </summary>
        ''' <remarks></remarks>
        Public Const BottomStencil = "BottomStencil"
        ''' <summary>
        ''' Used by CoreCam Rotation Polarity, Panel and Labeling functions
        ''' </summary>
        ''' <remarks></remarks>
        Public Const TopCopper = "TopCopper"
        ''' <summary>
        ''' Used by CoreCam Rotation Polarity, Panel and Labeling functions
        ''' </summary>
        ''' <remarks></remarks>
        Public Const TopSilkScreen = "TopSilkScreen"
        ''' <summary>
        ''' Used by CoreCam Rotation Polarity, Panel and Labeling functions
        ''' </summary>
        ''' <remarks></remarks>
        Public Const TopSolderMask = "TopSolderMask"
        ''' <summary>
        ''' Used by CoreCam Rotation Polarity, Panel and Labeling functions
        ''' </summary>
        ''' <remarks></remarks>
        Public Const TopSolderPaste = "TopSolderPaste"
        ''' <summary>
        ''' Used by CoreCam Rotation Polarity, Panel and Labeling functions
        ''' </summary>
        ''' <remarks></remarks>
        Public Const TopStencil = "TopStencil"
        ''' <summary>
        ''' Used by CoreCam Rotation Polarity, Panel and Labeling functions
        ''' </summary>
        ''' <remarks></remarks>
        Public Const NonPlatedInternalRouts = "NonPlatedInternalRouts"
        ''' <summary>
        ''' Used by CoreCam Rotation Polarity, Panel and Labeling functions
        ''' </summary>
        ''' <remarks></remarks>
        Public Const PlatedInternalRouts = "PlatedInternalRouts"
        ''' <summary>
        ''' Used by CoreCam Rotation Polarity, Panel and Labeling functions
        ''' </summary>
        ''' <remarks></remarks>
        Public Const PlatedDrills = "PlatedDrills"
        ''' <summary>
        ''' Used by CoreCam Rotation Polarity, Panel and Labeling functions
        ''' </summary>
        ''' <remarks></remarks>
        Public Const NonPlatedDrills = "NonPlatedDrills"
        ''' <summary>
        ''' Used by CoreCam components identification
        ''' For TOP LAYER
        ''' </summary>
        ''' <remarks></remarks>
        Public Const TopComponentLayer = "TopComponents"
        ''' <summary>
        ''' Used by CoreCam components identification
        ''' For BOTTOM LAYER
        ''' </summary>
        ''' <remarks></remarks>
        Public Const BottomComponentLayer = "BottomComponents"
        ''' <summary>
        ''' Used by CoreCam components identification
        ''' For TOP LAYER
        ''' </summary>
        ''' <remarks></remarks>
        Public Const TopVisibleLayer = "TopVisibleComponents"
        ''' <summary>
        ''' Used by CoreCam components identification
        ''' For BOTTOM LAYER
        ''' </summary>
        ''' <remarks></remarks>
        Public Const BottomVisibleLayer = "BottomVisibleComponents"
        ''' <summary>
        ''' Used by CoreCam components identification
        ''' For TOP LAYER
        ''' </summary>
        ''' <remarks></remarks>
        Public Const TopHighlightedLayer = "TopSelectedComponents"
        ''' <summary>
        ''' Used by CoreCam components identification
        ''' For BOTTOM LAYER
        ''' </summary>
        ''' <remarks></remarks>
        Public Const BottomHighlightedLayer = "BottomSelectedComponents"
        ''' <summary>
        ''' Used by CoreCam two sided panel 
        ''' </summary>
        ''' <remarks></remarks>
        Public Const ViewDescriptionBgLayer = "ViewDescription - Background"
        ''' <summary>
        ''' Used by CoreCam two sided panel 
        ''' </summary>
        ''' <remarks></remarks>
        Public Const ViewDescriptionTextLayer = "ViewDescription - Text"
        ''' <summary>
        ''' Used by CoreCam identification
        ''' </summary>
        ''' <remarks></remarks>
        Public Const PendingPadLayer = "Pads Pending Identification"
    End Class

    ''' <summary>
    ''' Enumeration Side
    ''' </summary>
    Enum Side
        ''' <summary>
        ''' Sometimes the layer is not defined
        ''' </summary>
        NotDefined = -2
        ''' <summary>
        ''' Bottom and Top are opposite in sign around Both = 0.
        ''' </summary>
        Bottom = -1 'vmBottomSide
        Both = 0
        Top = 1 'vmTopSide
        All = 2
    End Enum


    ''' <summary>
    ''' information about the layers for the ScrComboBox component.
    ''' </summary>
    Enum Color
        ''' <summary>
        ''' Values 1 to 15 match the palette range read by GetColorLayerPalette.
        ''' </summary>
        DarkBlue = 1
        Green = 2
        DarkGreen = 3
        DarkRed = 4
        Violet = 5
        DarkYellow = 6
        DarkGray = 7
        LightGray = 8
        Blue = 9
        LightGreen = 10
        Cyan = 11
        Red = 12
        Magenta = 13
        Yellow = 14
        Orange = 15
    End Enum

    ''' <summary>
    ''' Describe visibility
    ''' </summary>
    Enum Visibility
        ''' <summary>
        ''' These values are the ones VisibilityAllLayers tests, where anything but NotVisible turns
        ''' layers on.
        ''' </summary>
        NotVisible = 0
        Visible = 1
    End Enum

    ''' <summary>
    ''' These are layer type codes of the kind returned by GetTypeName. "MSU" and "MSL" are the same
    ''' codes used by the solder mask finders.
    ''' </summary>
    Private Shared _RequiredTypeLayers As String() = {"MSU", "MSL"}
    Private Shared _OptionalTypeLayers As String() = {"CPU", "CPL", "SKU", "SKL"}

    ''' <summary>
    ''' The same shared array instance is returned on every call, so a caller that changes an
    ''' element changes it for every later caller.
    ''' </summary>
    Public Shared ReadOnly Property RequiredTypeLayers As String()
        Get
            Return _RequiredTypeLayers
        End Get

    End Property

    ''' <summary>
    ''' The same shared array instance is returned on every call, so a change to an element made
    ''' through this property is seen everywhere.
    ''' </summary>
    Public Shared ReadOnly Property OptionalTypeLayers As String()
        Get
            Return _OptionalTypeLayers
        End Get

    End Property

    ''' <summary>
    ''' Set the current layer
    ''' </summary>    
    ''' <param name="o">The  object in CAMObject.vb</param>
    ''' <param name="layerNumber">current layer number  </param>
    Public Shared Sub SetCurrent(o As CAMObject, layerNumber As Integer)
        '  LayerNumber  = Layer number (Required) 
        o.CAM.CurrentLayer = layerNumber
    End Sub

    ''' <summary>
    ''' Gets the current layer
    ''' </summary>
    ''' <param name="o">The  object in CAMObject.vb</param> 
    ''' <returns>current layer number </returns>
    Public Shared Function GetCurrent(o As CAMObject) As Integer
        Return o.CAM.CurrentLayer
    End Function

    ''' <summary>
    ''' Set the number layer
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <param name="layerNumber"></param>
    ''' <param name="layerName"></param>
    Public Shared Sub SetName(o As CAMObject, layerNumber As Integer, layerName As String)
        ' LayerNumber = Layer number (Required)
        ' LayerName  = Name for a layer (Required) 
        o.CAM.LayerName(layerNumber) = layerName
    End Sub

    ''' <summary>
    ''' for gets the name of a layer.
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <param name="layerNumber"></param>
    ''' <returns> name of a layer </returns> 
    Public Shared Function GetName(o As CAMObject, layerNumber As Integer) As String
        ' CStr turns the late-bound result into a String for the name comparisons in
        ' GetLayerNumberByName.
        Return CStr(o.CAM.LayerName(layerNumber))
    End Function

    ''' <summary>
    ''' Gets the extension of Layer
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <param name="layerNumber"></param>
    ''' <returns></returns>
    Public Shared Function GetExtension(o As CAMObject, layerNumber As Integer) As String
        Return CStr(o.CAM.LayerExtension(layerNumber))
    End Function

    ''' <summary>
    ''' Set the type for a layer
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <param name="layerNumber"></param>
    ''' <param name="layerType"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetTypeName(o As CAMObject, layerNumber As Integer, layerType As String)
        ' LayerNumber = Layer number (Required)
        ' LayerType   = A string of the layer’s type (Required)
        o.CAM.LayerType(layerNumber) = layerType
    End Sub

    ''' <summary>
    ''' Gets the Type for a layer
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <param name="layerNumber"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetTypeName(o As CAMObject, layerNumber As Integer) As String
        ' The type finders in this class compare this value against short type codes such as "MSU"
        ' or "PTH".
        Return CStr(o.CAM.LayerType(layerNumber))
    End Function

    ''' <summary>
    ''' set color of the layer
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <param name="layerNumber"></param>
    ''' <param name="layerManagerColor"></param>
    Public Shared Sub SetColor(o As CAMObject, layerNumber As Integer, layerManagerColor As Integer)
        o.CAM.LayerColor(layerNumber) = layerManagerColor
    End Sub


    ''' <summary>
    ''' gets the color for a layer
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <param name="layerNumber"></param>
    ''' <returns></returns>
    Public Shared Function GetColor(o As CAMObject, layerNumber As Integer) As Integer
        Return CInt(o.CAM.LayerColor(layerNumber))
    End Function

    ''' <summary>
    ''' Sets the visibility for a layer:
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <param name="layerNumber"></param>
    ''' <param name="visibility"></param>
    Public Shared Sub SetVisibility(o As CAMObject, layerNumber As Integer, visibility As Boolean)
        ' The CAM side takes 1 or 0 here, not a Boolean.
        o.CAM.LayerVisible(layerNumber) = IIf(visibility, 1, 0)
    End Sub

    ''' <summary>
    ''' Checks if layer is visible
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    '''<param name="layerNumber"> number of the layer</param>
    '''<returns> True if the layer is visible</returns>    
    Public Shared Function IsVisible(o As CAMObject, layerNumber As Integer) As Boolean
        ' Only a value of exactly 1 counts as visible. Any other value the CAM reports is read as
        ' not visible.
        Return o.CAM.LayerVisible(layerNumber) = 1
    End Function

    '=====================
    ' UTILITIES LAYER 
    '=====================

#Region "SourceLayerNumber"

    ''' <summary>
    ''' This method copies the data from one layer to another layer number in the layer manager
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <param name="SourceLayerNumber">This is the location of the source data </param>
    ''' <param name="DestinationLayerNumber">This is the location for the destination data</param>    
    ''' <remarks></remarks>
    Public Shared Sub Copy(o As CAMObject, SourceLayerNumber As Integer, DestinationLayerNumber As Integer)
        ' SourceLayerNumber = Source layer number(Required)
        ' DestinationLayerNumber = Destination layer number (Required) 

        o.CAM.LayerCopy(SourceLayerNumber, DestinationLayerNumber)
    End Sub

    ''' <summary>
    ''' Informs whether or not to delete the "Layer Name" for the specified layer
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <param name="layerNumber"></param> 
    '''<param name="deleteName">Flag True or False - if false, Layer Name is not deleted</param>        
    Public Shared Sub Delete(o As CAMObject, layerNumber As Integer, deleteName As Boolean)
        ' The third argument is the inverse of deleteName, so passing True for deleteName sends
        ' False. "All" is always sent as the second argument.
        o.CAM.LayerDelete(layerNumber, "All", Not deleteName)
    End Sub


    'NOTE TOGGLE ALL LAYER IS NOT WORKING
    ''' <summary>
    ''' toggles the visibility for all layers.
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    Public Shared Sub ToogleAllLayers(o As CAMObject)
        ' The mode is passed as the literal string "Toggle".
        o.CAM.AllLayersVis("Toggle")
    End Sub

    ''' <summary>
    ''' the visibility of all layers
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    '''<param name="visibility">enumeration to set visible(true)/not visible (false) all layers</param>
    Public Shared Sub VisibilityAllLayers(o As CAMObject, visibility As Visibility)
        ' Any Visibility value other than NotVisible is sent as "On".
        o.CAM.AllLayersVis(IIf(visibility = Visibility.NotVisible, "Off", "On"))
    End Sub

    ''' <summary>
    ''' Returns layers with data.
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <param name="onlyVisible"> A flag, if it's true then returns visible layers with data;
    ''' otherwise returns all layers with data</param>
    ''' <returns></returns>
    Public Shared Function GetLayersWithData(o As CAMObject, onlyVisible As Boolean) As String
        ' The string is returned exactly as the CAM produces it, with no parsing or conversion.
        Return o.CAM.GetLayersWithData(onlyVisible)
    End Function

#End Region

    ''' <summary>
    '''  intersects two layers.
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <param name="targetLayerNumber">target layer number</param>
    ''' <param name="sourceLayerNumber">source layer number</param>
    ''' <remarks></remarks>
    Public Shared Sub IntersectLayers(o As CAMObject, targetLayerNumber As Integer, sourceLayerNumber As Integer)
        ' IntersectLayers has two parameters:
        ' TargetLayerNumber =  target layer number 
        ' SourceLayerNumber = source layer number

        o.CAM.IntersectLayers(targetLayerNumber, sourceLayerNumber)
        'TargetLayer (Required): A long that specifies the target layer.
        'SourceLayer (Required): A long that specifies the source layer.
    End Sub
    '<param name="o">The  object in CAMObject.vb</param>
    ''' <param name="LayerNumber_A">Layer number A to be swapped</param>
    ''' <param name="LayerNumber_B">Layer number B to be swapped</param>
    Public Shared Sub Swap(o As CAMObject, LayerNumber_A As Integer, LayerNumber_B As Integer)
        ' LayerSwap has two parameters:
        ' LayerNumber_A = Layer number A to be swapped 
        ' LayerNumber_B = Layer number B to be swapped 
        o.CAM.LayerSwap(LayerNumber_A, LayerNumber_B)
    End Sub


    ''' <summary>
    ''' Make only some layers visible
    ''' LayerNumber : A comma delimited string that specifies which layers to show - when one of the layers is “0” all layers are shown
    ''' The layers to be visible must be specified.
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <param name="LayerNumbers"></param>
    Public Shared Sub MakeOnlyVisible(o As CAMObject, LayerNumbers As Integer())

        ' The numbers are joined with ", ", so {1, 3, 5} becomes "1, 3, 5". An empty array sends
        ' an empty string.
        MakeOnlyVisible(o, String.Join(", ", LayerNumbers.Select(Function(x) x.ToString).ToArray))

    End Sub

    ''' <summary>
    ''' Make only some layers visible overload
    ''' LayerNumber : A comma delimited string that specifies which layers to show - when one of the layers is “0” all layers are shown
    ''' The layers to be visible must be specified.
    ''' Change the visibility of some layers.
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <param name="LayerNumbers">A comma delimited string that specifies which layers to show.</param>
    Public Shared Sub MakeOnlyVisible(o As CAMObject, LayerNumbers As String)
        o.CAM.MakeOnlyVisibleLayers(LayerNumbers)
    End Sub


    ''' <summary>
    ''' Manager current layer
    ''' Clear All other layers before setting the current layer
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <param name="flag">Flag to mage current layer visible and all other not visible</param>
    Public Shared Sub OnlyCurrentLayer(o As CAMObject, flag As Boolean)
        o.CAM.OnlyCurrentLayer(flag)
    End Sub

    ''' <summary>
    ''' Get highest layer
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <returns>The layer number with highest code.</returns>
    Public Shared Function GetHighestLoadedLayer(o As CAMObject) As Integer
        ' The result is used as the upper bound of the layer scans in this class.
        Return CInt(o.CAM.GetHighestLoadedLayer)
    End Function


    ''' <summary>
    '''  Gets the list of visible layers
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <param name="ReferenceLayer"></param>
    ''' <returns> Visible Layers </returns>
    Public Shared Function GetVisibleLayerList(o As CAMObject, Optional ReferenceLayer As Integer = 0) As List(Of LayerModel)

        Dim layersInfo As List(Of LayerModel) = New List(Of LayerModel)
        ' Layers are scanned from 1 up to the highest loaded layer. If nothing is loaded and
        ' ReferenceLayer is 0, the list comes back empty.
        Dim total As Integer = CInt(o.CAM.GetHighestLoadedLayer)

        ' ReferenceLayer can only widen the scan past the highest loaded layer, never narrow it.
        ' With highest 4 and ReferenceLayer 7, layers 1 to 7 are checked.
        If ReferenceLayer > total Then total = ReferenceLayer

        For i As Integer = 1 To total
            If Layer.IsVisible(o, i) Then
                Dim layerInfo As New LayerModel
                layerInfo.Number = i
                layerInfo.Color = Layer.GetColor(o, i)
                ' GetHexColor takes the layer's colour index, not the layer number, so layers that
                ' share a colour index get the same hex string.
                layerInfo.ColorHex = Layer.GetHexColor(o, layerInfo.Color)
                layerInfo.Extension = Layer.GetExtension(o, i)
                layerInfo.Name = Layer.GetName(o, i)
                layerInfo.Type = Layer.GetTypeName(o, i)
                ' Visible is set to True without another CAM call, because only layers that passed
                ' IsVisible get here.
                layerInfo.Visible = True
                layerInfo.Polarity = Layer.GetPolarity(o, i)
                layersInfo.Add(layerInfo)
            End If

        Next

        Return layersInfo

    End Function


    ''' <summary>
    ''' Get list of Layers
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <returns></returns>
    Public Shared Function GetLayerList(o As CAMObject) As List(Of LayerModel)

        Dim layersInfo As List(Of LayerModel) = New List(Of LayerModel)
        Dim total As Integer = CInt(o.CAM.GetHighestLoadedLayer)
        Dim ReferenceLayer As Integer = 0


        If ReferenceLayer > total Then total = ReferenceLayer

        For i As Integer = 1 To total

            Dim layerInfo As New LayerModel
            layerInfo.Number = i
            layerInfo.Color = Layer.GetColor(o, i)
            layerInfo.ColorHex = Layer.GetHexColor(o, layerInfo.Color)
            layerInfo.Extension = Layer.GetExtension(o, i)
            layerInfo.Name = Layer.GetName(o, i)
            layerInfo.Type = Layer.GetTypeName(o, i)
            layerInfo.Visible = Layer.IsVisible(o, i)
            layerInfo.Polarity = Layer.GetPolarity(o, i)
            layersInfo.Add(layerInfo)

        Next

        Return layersInfo

    End Function

    ''' <summary>
    ''' Get Layer Palette, this function is used to add and/or replace FR4CamEx.vb/SetupColorList
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <returns></returns>
    Public Shared Function GetColorLayerPalette(o As CAMObject) As Dictionary(Of Integer, String)
        ' Palette entries 1 to 15 match the values of the Color enum.
        Dim layerPalette As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)(15)

        For layerNumber As Integer = 1 To 15
            ' Each key is a colour index. The value is read from the CAM palette through
            ' GetRGBColor.
            layerPalette(layerNumber) = Layer.GetHexColor(o, layerNumber)
        Next
        Return layerPalette
    End Function


    ''' <summary>
    ''' Get the polarity
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <param name="layerNumber"></param>
    ''' <returns> the actual polarity, 1=positive, 0=undefined, -1=negative</returns>
    Public Shared Function GetPolarity(o As CAMObject, layerNumber As Integer) As Integer
        ' CInt converts the late-bound result, so the return is whatever integer the CAM reports
        ' for the layer.
        Return CInt(o.CAM.LayerNegative(layerNumber))
    End Function

    ''' <summary>
    ''' Set Polarity
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <param name="layerNumber"></param>
    ''' <param name="Polarity"></param>        
    Public Shared Sub SetPolarity(o As CAMObject, layerNumber As Integer, Polarity As Integer)
        ' The value is passed through unchecked. GetPolarity documents 1, 0 and -1 as the
        ' meaningful values.
        o.CAM.LayerNegative(layerNumber) = Polarity
    End Sub


    ''' <summary>
    ''' Gets the string of visible layers.
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <param name="ReferenceLayer">Reference layer is used to similar function GetVisibleLayerList in LayerMGR</param>
    ''' <returns></returns>
    Public Shared Function GetVisibleLayers(o As CAMObject, Optional ReferenceLayer As Integer = 0) As String

        ' This returns the visible layer numbers in ascending order, such as "2, 4, 7". It returns
        ' an empty string when none are visible.
        Return String.Join(", ", Layer.GetVisibleLayerList(o, ReferenceLayer).Select(Function(x) x.Number.ToString).ToArray)

    End Function


    ''' <summary>
    ''' returns Gets the count (integer)
    ''' </summary>        
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <param name="layerNumber"></param>
    ''' <returns></returns>    
    Public Shared Function GetElementCount(o As CAMObject, layerNumber As Integer) As Integer
        Dim tmp = o.CAM.GetLayerElementCounts(layerNumber)
        ' The CAM call returns text. An empty or Nothing result is replaced with "0" before the
        ' implicit conversion to Integer at the return, so only non-numeric text would fail that
        ' conversion.
        If String.IsNullOrEmpty(tmp) Then tmp = "0"
        Return tmp
    End Function

    ''' <summary>
    ''' gets the count in a different way'
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <param name="layerNumber"></param>    
    ''' <returns></returns>
    Public Shared Function GetElementCountsEx(o As CAMObject, layerNumber As Integer) As Integer
        Dim tmp = o.CAM.GetLayerElementCountsEx(layerNumber)
        ' The same empty-to-"0" guard as GetElementCount, so a layer with no reported count
        ' returns 0.
        If String.IsNullOrEmpty(tmp) Then tmp = "0"
        Return tmp
    End Function


    ''' <summary>
    ''' Extrat statistics ( Note the execution is a miliseconds)
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <returns>count of all Elements in all layers </returns>
    Public Shared Function CountActive(o As CAMObject) As Integer
        Dim tmp = o.CAM.CountActive
        ' An empty or Nothing result from CountActive becomes 0 instead of failing the Integer
        ' conversion.
        If String.IsNullOrEmpty(tmp) Then tmp = "0"
        Return tmp
    End Function

    ''' <summary>
    ''' Compact the active layers so there is no empty space between them
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    Public Shared Sub CompactLayers(o As CAMObject)
        'This method compacts the layers occupied, similarly to the CleanSemiFile option does. 
        'This is done by placing them on the first available locations, which fills the gaps in between. 
        'This method should not be used after Identify or remove Sub-Panels ,you should run identify again.
        o.CAM.CompactLayers()
    End Sub

    ''' <summary>
    ''' Gets layers number by its name.
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <param name="layerName">The name of searching layer</param>
    ''' <returns>Number of the layer or 0 if not found</returns>
    Public Shared Function GetLayerNumberByName(o As CAMObject, layerName As String) As Integer
        ' This returns the first layer in ascending order whose name equals layerName. Later
        ' layers with the same name are never reached, and 0 means no match.
        Dim layerNumber = 0, highest As Integer = CInt(o.CAM.GetHighestLoadedLayer)
        For i As Integer = 1 To highest
            If Layer.GetName(o, i) = layerName Then
                layerNumber = i
                Exit For
            End If
        Next

        Return layerNumber
    End Function

    ''' <summary>
    ''' Gets layers numbers by its type.
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <param name="strLayerType">The type of searching layer</param>
    ''' <param name="onlyFirstOcurrence">if true returns the first layer founded else returns all layers with same type </param>
    ''' <returns>Collection of layers numbers</returns>
    Public Shared Function FindLayerNumbersByType(o As CAMObject, strLayerType As String, onlyFirstOcurrence As Boolean) As Collection(Of Integer)
        Dim layerNumbers = New Collection(Of Integer)()
        Dim highestLayer As Integer = CInt(o.CAM.GetHighestLoadedLayer)

        With o.CAM
            For i As Integer = 1 To highestLayer

                ' Each layer type is read once through the CAM object held by With.
                If CStr(.LayerType(i)) = strLayerType Then
                    layerNumbers.Add(i)
                    ' With onlyFirstOcurrence set to True, the collection holds at most one
                    ' number, the lowest match. An empty collection means no layer has that type.
                    If onlyFirstOcurrence Then
                        Return layerNumbers
                    End If
                End If
            Next
        End With

        Return layerNumbers
    End Function

    ''' <summary>
    ''' gets the top Comp Layer number or undefined
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <returns></returns>
    Public Shared Function GetTopComponentLayerNumber(o As CAMObject, Optional onlyFirstOcurrence As Boolean = True) As Integer
        Dim layersTop = Layer.FindLayerNumbersByType(o, "CMU", onlyFirstOcurrence)

        ' Only the first element is returned even when onlyFirstOcurrence is False, so the result
        ' is always the lowest matching layer, or 0 when there is none.
        Return If(layersTop.Count > 0, layersTop(0), 0)

    End Function

    ''' <summary>
    ''' gets the Bottom Comp Layer number or undefined
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <returns></returns>
    Public Shared Function GetBottomComponentLayerNumber(o As CAMObject, Optional onlyFirstOcurrence As Boolean = True) As Integer
        Dim layersBottom = Layer.FindLayerNumbersByType(o, "CML", onlyFirstOcurrence)

        ' This returns the lowest layer typed "CML", or 0 when there is none. Any further matches
        ' in the collection are dropped.
        Return If(layersBottom.Count > 0, layersBottom(0), 0)

    End Function

    ''' <summary>
    ''' gets the Silkscreen layer number of the top side in your file
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <returns></returns>
    Public Shared Function GetTopSKLayerNumber(o As CAMObject) As Integer
        Dim layerNumber As Integer = 0, highest As Integer = CInt(o.CAM.GetHighestLoadedLayer)

        For i As Integer = 1 To highest
            If Layer.GetTypeName(o, i) = "SKU" Then
                layerNumber = i
                Exit For
            End If
        Next

        ' The extension fallback runs only when no layer has the type, so a type match always
        ' wins. It scans the fixed range 1 to 255, not up to the highest loaded layer.
        If layerNumber = 0 Then
            For i As Integer = 1 To 255
                If Layer.GetExtension(o, i) = "GTO" Then
                    layerNumber = i
                    Exit For
                End If
            Next
        End If

        Return layerNumber
    End Function

    ''' <summary>
    ''' gets the Silkscreen layer number of the Bottom side in your file
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <returns></returns>
    Public Shared Function GetBottomSKLayerNumber(o As CAMObject) As Integer
        Dim layerNumber As Integer = 0, highest As Integer = CInt(o.CAM.GetHighestLoadedLayer)

        'FIRST, FIND AMONG EXISTING LAYERS (FOR V3 AND EARLIER)
        For i As Integer = 1 To highest
            If Layer.GetTypeName(o, i) = "SKL" Then
                layerNumber = i
                Exit For
            End If
        Next

        'IF NOTHING WAS FOUND, TRY FINDING BY FILE EXTENSION (FOR OLDER VERSIONS)
        If layerNumber = 0 Then
            For i As Integer = 1 To 255
                If Layer.GetExtension(o, i) = "GBO" Then
                    layerNumber = i
                    Exit For
                End If
            Next
        End If

        Return layerNumber
    End Function

    ''' <summary>
    ''' gets the Paste layer number of the top side in your file
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <returns></returns>
    Public Shared Function GetTopSPLayerNumber(o As CAMObject) As Integer
        Dim layerNumber As Integer = 0, highest As Integer = CInt(o.CAM.GetHighestLoadedLayer)

        'FIRST, FIND AMONG EXISTING LAYERS (FOR V3.8 AND EARLIER)
        For i As Integer = 1 To highest
            If Layer.GetTypeName(o, i) = "SPU" Then
                layerNumber = i
                Exit For
            End If
        Next

        'IF NOTHING WAS FOUND, TRY FINDING BY FILE EXTENSION (FOR OLDER VERSIONS)
        If layerNumber = 0 Then
            For i As Integer = 1 To 255
                If Layer.GetExtension(o, i) = "GTP" Then
                    layerNumber = i
                    Exit For
                End If
            Next
        End If

        Return layerNumber
    End Function

    ''' <summary>
    ''' Find the bottom Solder paste layer number
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <returns></returns>
    Public Shared Function GetBottomSPLayerNumber(o As CAMObject) As Integer
        Dim layerNumber As Integer = 0, highest As Integer = CInt(o.CAM.GetHighestLoadedLayer)

        'FIRST, FIND AMONG EXISTING LAYERS (FOR V3.8 AND EARLIER)
        For i As Integer = 1 To highest
            If Layer.GetTypeName(o, i) = "SPL" Then
                layerNumber = i
                Exit For
            End If
        Next

        'IF NOTHING WAS FOUND, TRY FINDING BY FILE EXTENSION (FOR OLDER VERSIONS)
        If layerNumber = 0 Then
            For i As Integer = 1 To 255
                If Layer.GetExtension(o, i) = "GBP" Then
                    layerNumber = i
                    Exit For
                End If
            Next
        End If

        Return layerNumber
    End Function

    ''' <summary>
    ''' Find the top Solder Mask layer number
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <returns> Top Solder Mask layer number</returns>
    Public Shared Function GetTopSMLayerNumber(o As CAMObject) As Integer
        Dim layerNumber As Integer = 0, highest As Integer = CInt(o.CAM.GetHighestLoadedLayer)

        'FIRST, FIND AMONG EXISTING LAYERS (FOR V3.8 AND EARLIER)
        For i As Integer = 1 To highest
            If Layer.GetTypeName(o, i) = "MSU" Then
                layerNumber = i
                Exit For
            End If
        Next

        'IF NOTHING WAS FOUND, TRY FINDING BY FILE EXTENSION (FOR OLDER VERSIONS)
        If layerNumber = 0 Then
            For i As Integer = 1 To 255
                If Layer.GetExtension(o, i) = "GTS" Then
                    layerNumber = i
                    Exit For
                End If
            Next
        End If

        Return layerNumber
    End Function

    ''' <summary>
    ''' Find the bottom Solder Mask layer number
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <returns>Bottom Solder Mask layer number</returns>
    Public Shared Function GetBottomSMLayerNumber(o As CAMObject) As Integer
        Dim layerNumber As Integer = 0, highest As Integer = CInt(o.CAM.GetHighestLoadedLayer)

        'FIRST, FIND AMONG EXISTING LAYERS (FOR V3.8 AND EARLIER)
        For i As Integer = 1 To highest
            If Layer.GetTypeName(o, i) = "MSL" Then
                layerNumber = i
                Exit For
            End If
        Next

        'IF NOTHING WAS FOUND, TRY FINDING BY FILE EXTENSION (FOR OLDER VERSIONS)
        If layerNumber = 0 Then
            For i As Integer = 1 To 255
                If Layer.GetExtension(o, i) = "GBS" Then
                    layerNumber = i
                    Exit For
                End If
            Next
        End If

        Return layerNumber
    End Function


    ''' <summary>
    ''' gets the Stencil layer number of the top side in your file
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <returns>top stencil layer number </returns>
    Public Shared Function GetTopSTLayerNumber(o As CAMObject) As Integer
        Dim layerNumber As Integer = 0, highest As Integer = CInt(o.CAM.GetHighestLoadedLayer)


        ' This finder has no extension fallback, so a file without an "STU" layer type returns 0.
        For i As Integer = 1 To highest
            If Layer.GetTypeName(o, i) = "STU" Then
                layerNumber = i
                Exit For
            End If
        Next


        Return layerNumber
    End Function

    ''' <summary>
    ''' gets the Stencil layer number of the bottom side in your file
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <returns></returns>
    Public Shared Function GetBottomSTLayerNumber(o As CAMObject) As Integer
        Dim layerNumber As Integer = 0, highest As Integer = CInt(o.CAM.GetHighestLoadedLayer)


        ' This finder has no extension fallback, so a file without an "STL" layer type returns 0.
        For i As Integer = 1 To highest
            If Layer.GetTypeName(o, i) = "STL" Then
                layerNumber = i
                Exit For
            End If
        Next


        Return layerNumber
    End Function

    ''' <summary>
    ''' Get Component Top Layer number
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <returns>Component Top Layer number</returns>
    Public Shared Function GetTopCPLayerNumber(o As CAMObject) As Integer
        Dim layerNumber As Integer = 0, highest As Integer = CInt(o.CAM.GetHighestLoadedLayer)

        'FIRST, FIND AMONG EXISTING LAYERS (FOR V3.8 AND EARLIER)
        For i As Integer = 1 To highest
            If Layer.GetTypeName(o, i) = "CPU" Then
                layerNumber = i
                Exit For
            End If
        Next

        'IF NOTHING WAS FOUND, TRY FINDING BY FILE EXTENSION (FOR OLDER VERSIONS)
        If layerNumber = 0 Then
            For i As Integer = 1 To 255
                If Layer.GetExtension(o, i) = "GTL" Then
                    layerNumber = i
                    Exit For
                End If
            Next
        End If

        Return layerNumber
    End Function

    ''' <summary>
    ''' Get Component Bottom Layer number
    ''' </summary>
    ''' <param name="o">The  object in CAMObject.vb</param>
    ''' <returns>Component bottom Layer number</returns>
    Public Shared Function GetBottomCPLayerNumber(o As CAMObject) As Integer
        Dim layerNumber As Integer = 0, highest As Integer = CInt(o.CAM.GetHighestLoadedLayer)

        'FIRST, FIND AMONG EXISTING LAYERS (FOR V3.8 AND EARLIER)
        For i As Integer = 1 To highest
            If Layer.GetTypeName(o, i) = "CPL" Then
                layerNumber = i
                Exit For
            End If
        Next

        'IF NOTHING WAS FOUND, TRY FINDING BY FILE EXTENSION (FOR OLDER VERSIONS)
        If layerNumber = 0 Then
            For i As Integer = 1 To 255
                If Layer.GetExtension(o, i) = "GBL" Then
                    layerNumber = i
                    Exit For
                End If
            Next
        End If

        Return layerNumber
    End Function

    ''' <summary>
    ''' Find the layer number of Board Outline type
    ''' </summary>
    ''' <param name="o">The  object in CAMObject.vb</param>
    ''' <returns>Layer number of Board Outline type</returns>
    Public Shared Function GetBorderOutlineLayerNumber(o As CAMObject) As Integer
        Dim layerNumber As Integer = 0, highest As Integer = CInt(o.CAM.GetHighestLoadedLayer)


        For i As Integer = 1 To highest
            If Layer.GetTypeName(o, i) = "BOL" Then
                layerNumber = i
                Exit For
            End If
        Next


        'IF NOTHING WAS FOUND, TRY FINDING BY FILE EXTENSION (FOR OLDER VERSIONS)
        If layerNumber = 0 Then
            For i As Integer = 1 To 255
                If Layer.GetExtension(o, i) = "GM1" Then
                    layerNumber = i
                    Exit For
                End If
            Next
        End If

        Return layerNumber
    End Function

    ''' <summary>
    ''' gets the layer that is marked as Plated Drill
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <returns> Plated Drill layer number or -1 if not found </returns>
    Public Shared Function GetPlatedDrillLayerNumber(o As CAMObject) As Integer
        ' When no layer is found this returns -1, while the solder mask, paste, silkscreen,
        ' stencil, component and outline finders return 0. Callers must test for the right value.
        Dim layerNumber As Integer = -1, highest As Integer = CInt(o.CAM.GetHighestLoadedLayer)


        For i As Integer = 1 To highest
            If Layer.GetTypeName(o, i) = "PTH" Then
                layerNumber = i
                Exit For
            End If
        Next


        Return layerNumber
    End Function

    ''' <summary>
    ''' gets the layer that is marked as Non-Plated Drill 
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <returns> Non-Plated Drill layer number or -1 if not found </returns>
    Public Shared Function GetNonPlatedDrillLayerNumber(o As CAMObject) As Integer
        ' When nothing is found this returns -1, the same as GetPlatedDrillLayerNumber.
        Dim layerNumber As Integer = -1, highest As Integer = CInt(o.CAM.GetHighestLoadedLayer)


        For i As Integer = 1 To highest
            If Layer.GetTypeName(o, i) = "NTH" Then
                layerNumber = i
                Exit For
            End If
        Next


        Return layerNumber
    End Function


    ''' <summary>
    ''' gets the layer that is marked as Plated Internal Route
    ''' </summary>
    ''' <param name="o">The  object in CAMObject.vb</param>
    ''' <returns> Plated Internal Route layer number or -1 if not found </returns>
    Public Shared Function GetPlatedInternalRouteLayerNumber(o As CAMObject) As Integer
        ' When nothing is found this returns -1, the same as the other drill and route finders.
        Dim layerNumber As Integer = -1, highest As Integer = CInt(o.CAM.GetHighestLoadedLayer)


        For i As Integer = 1 To highest
            If Layer.GetTypeName(o, i) = "RPI" Then
                layerNumber = i
                Exit For
            End If
        Next


        Return layerNumber
    End Function

    ''' <summary>
    ''' gets the layer that is marked as Non-Plated Internal Route
    ''' </summary>
    ''' <param name="o">The  object in CAMObject.vb</param>
    ''' <returns> Non-Plated Internal Route layer number or -1 if not found </returns>
    Public Shared Function GetNonPlatedInternalRouteLayerNumber(o As CAMObject) As Integer
        ' When nothing is found this returns -1, the same as the other drill and route finders.
        Dim layerNumber As Integer = -1, highest As Integer = CInt(o.CAM.GetHighestLoadedLayer)


        For i As Integer = 1 To highest
            If Layer.GetTypeName(o, i) = "RNI" Then
                layerNumber = i
                Exit For
            End If
        Next


        Return layerNumber
    End Function


    ''' <summary>
    ''' MAKES VISIBLE + DELETES ALL DATA ON LAYER ++ RESTORES LAYER MARKING (IMPT: ONLY THE MARK, NOT ITS DATA!!!)
    ''' make the "layer" visible:
    ''' delete all data on layer excluding marking
    ''' Set "Type Name" for layer to SIG (visible layer by default)
    ''' make the "layer" invisible
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <param name="layerNumber"></param>
    Public Shared Sub RestoreLayer(o As CAMObject, layerNumber As Integer)

        ' The order matters here: the layer is made visible before Delete runs.
        SetVisibility(o, layerNumber, True) ' layer must first be visible, 
        Delete(o, layerNumber, True) ' delete all elements 
        SetTypeName(o, layerNumber, "SIG") ' set layer to a visible layer
        ' The layer always ends hidden, whatever its visibility was on entry. The type set just
        ' before stays at "SIG".
        SetVisibility(o, layerNumber, False) ' set to its initial status


    End Sub


    ''' <summary>
    ''' Converts the color code stored in the specified ColorIndex into an array containing the RGB values.
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <param name="ColorIndex">Color code in hex</param>
    ''' <returns>Array containing the RGB values for the specified ColorIndex.</returns>
    Public Shared Function GetRGBColor(o As CAMObject, ColorIndex As Integer) As Integer()
        ' The CAM colour value packs red in the low byte, then green, then blue. For example,
        ' &H804020 gives Red = &H20 (32), Green = &H40 (64) and Blue = &H80 (128).
        Dim RGBColor As Long = o.CAM.Color(ColorIndex)
        Dim Red As Integer = CInt((RGBColor And &HFF&))
        ' Integer division by &H100 drops the red byte, and the mask keeps only the next 8 bits.
        ' The division by &H10000 on the next line does the same for blue.
        Dim Green As Integer = CInt(((RGBColor \ &H100&)) And &HFF&)
        Dim Blue As Integer = CInt(((RGBColor \ &H10000&) And &HFF&))
        Return {Red, Green, Blue}
    End Function

    ''' <summary>
    ''' Sets the RGB color value to the specified color index.
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <param name="ColorIndex">The color code.</param>
    ''' <param name="Red">The red value of the color.</param>
    ''' <param name="Green">The green value of the color.</param>
    ''' <param name="Blue">The blue value of the color.</param>
    Public Shared Sub SetRGBColor(o As CAMObject, ColorIndex As Integer, Red As Integer, Green As Integer, Blue As Integer)
        ' This packing is the inverse of GetRGBColor. For example, (32, 64, 128) gives &H804020.
        ' Each channel is masked to 0 to 255 before shifting, so out-of-range input wraps instead
        ' of spilling into the next channel: Red 300 is stored as 44.
        Dim clr As Long = ((Blue And &HFF) << 16) Or ((Green And &HFF) << 8) Or (Red And &HFF)
        o.CAM.Color(ColorIndex) = clr
    End Sub


    ''' <summary>
    ''' Gets the HexaColor by its index rank
    ''' </summary>
    '''<param name="o">The  object in CAMObject.vb</param>
    ''' <param name="ColorIndex">The index rank.</param>
    ''' <returns></returns>
    Public Shared Function GetHexColor(o As CAMObject, ColorIndex As Integer) As String
        Dim rgbColor = Layer.GetRGBColor(o, ColorIndex)
        Dim red As Integer = rgbColor(0)
        Dim green As Integer = rgbColor(1)
        Dim blue As Integer = rgbColor(2)
        ' X2 pads each channel to two upper-case hex digits, so (32, 64, 128) gives "#204080" and
        ' (0, 5, 255) gives "#0005FF".
        Return String.Format("#{0:X2}{1:X2}{2:X2}", red, green, blue)
    End Function


    ''' <summary>
    ''' Sets the hexa color value to the specified color index.
    ''' </summary>
    ''' <param name="o">The  object in CAMObject.vb</param>
    ''' <param name="ColorIndex">The color code.</param>
    ''' <param name="hexColor">The red value of the color.</param>
    Public Shared Sub SetHexColor(o As CAMObject, ColorIndex As Integer, hexColor As String)
        ' A Nothing argument fails here with a NullReferenceException, before any of the format
        ' checks run.
        hexColor = hexColor.Trim()

        ' Only one leading "#" is removed. "##204080" still has 7 characters after this and is
        ' rejected by the length check.
        If hexColor.StartsWith("#") Then
            hexColor = hexColor.Substring(1)
        End If

        ' The length is checked after the "#" is stripped, so "#204080" and "204080" are both
        ' accepted and "#FFF" is rejected.
        If hexColor.Length <> 6 Then
            Throw New ArgumentException("Hex color must be in format RRGGBB.", "hexColor")
        End If

        Try
            ' Each two-character pair is read as base 16, so "204080" gives red 32, green 64 and
            ' blue 128.
            Dim red = Convert.ToInt32(hexColor.Substring(0, 2), 16)
            Dim green = Convert.ToInt32(hexColor.Substring(2, 2), 16)
            Dim blue = Convert.ToInt32(hexColor.Substring(4, 2), 16)

            SetRGBColor(o, ColorIndex, red, green, blue)
        Catch ex As Exception
            ' Parse errors from Convert, such as "GG0000", come back as an ArgumentException on
            ' hexColor, with the original error kept as the inner exception.
            Throw New ArgumentException("Invalid hex color format.", "hexColor", ex)
        End Try
    End Sub

End Class
