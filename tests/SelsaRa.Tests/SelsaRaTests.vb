Imports System.ComponentModel
Imports System.Windows.Input
Imports CAMIntegration
Imports SelsaRa
Imports Xunit

' Only what runs without WPF: units, layer identification, validation, display names, and the
' rearrangement's width check. The controls, converters, window, paginator and the rearrangement
' itself need WPF or the Windows API and are followed in the code.
Public Class SelsaRaTests

    Private Shared Function Layer(number As Integer, type As String, ext As String, Optional polarity As LayerPolarity = LayerPolarity.Positive) As LayerModel
        Return New LayerModel With {.Number = number, .Name = "board." & ext, .Type = type, .Extension = ext, .Polarity = polarity}
    End Function

    Private Shared Function Wrapper(name As String, layers As List(Of LayerModel), Optional changed As List(Of LayerModel) = Nothing) As IdentifyLayerWrapper
        Dim w As New IdentifyLayerWrapper(name, layers)
        w.SelectedLayerChanged = Sub(l) changed?.Add(l)
        Return w
    End Function

    ' J45: unit names parse and values convert between units, one pair per branch.
    <Theory>
    <InlineData("inch", "mil", 0.1, 100.0)>
    <InlineData("inch", "mm", 2.0, 50.8)>
    <InlineData("mil", "cm", 1000.0, 2.54)>
    <InlineData("mm", "mil", 25.4, 1000.0)>
    <InlineData("cm", "inch", 5.08, 2.0)>
    <InlineData("mm", "mm", 3.0, 3.0)>
    Public Sub UnitsParseAndConvert(fromName As String, toName As String, value As Double, expected As Double)
        Dim u As Units = Units.cm
        Assert.True(MeasurementUnit.TryParseToUnits(fromName, u))
        Assert.Equal(fromName, u.ToString())
        Assert.Equal(expected, MeasurementUnit.ConvertMeasurementValue(u, toName, value), 9)
    End Sub

    ' J45 error path: unknown unit names are refused and leave values unchanged.
    <Fact>
    Public Sub UnknownUnitIsRefused()
        Dim u As Units = Units.mil
        Assert.False(MeasurementUnit.TryParseToUnits("MM", u))
        Assert.Equal(Units.mil, u)
        Assert.Equal(3.0, MeasurementUnit.ConvertMeasurementValue(Units.cm, "ft", 3.0))
        Assert.Equal(3.0, MeasurementUnit.ConvertMeasurementValue("ft", "mm", 3.0))
    End Sub

    ' J48 error path: a CAM window width ratio outside (0, 1] is refused before any window is moved.
    <Fact>
    Public Sub RearrangeRefusesWidthRatioAboveOne()
        Dim ex = Assert.Throws(Of Exception)(Sub() WindowsRearrangeUtil.RearrangeCAMProduct(Process.GetCurrentProcess().Id, 1.5, 1))
        Assert.Equal("Invalid width ratio. Must be between 0 and 1.", ex.Message)
    End Sub

    ' J46, J49: every layer name is a key of the 006 catalogue, with its type code and friendly name.
    <Fact>
    Public Sub LayerNamesFollowTheCatalogue()
        For Each value As LayerNames In [Enum].GetValues(GetType(LayerNames))
            Dim definition = LayerCatalog.FindByKeyName(value.ToString())
            Assert.NotNull(definition)
            Assert.Equal(definition.LayerType, IdentifyLayerModule.GetLayerType(value))
            Assert.Equal(definition.FriendlyName, EnumExtensions.GetDisplayName(value))
            Dim parsed As LayerNames = LayerNames.BoardOutline
            Assert.True(IdentifyLayerModule.TryParseToLayerNames(value.ToString(), parsed))
            Assert.Equal(value, parsed)
        Next
        Assert.Equal({"MSL", "GBS"}, IdentifyLayerModule.GetLayerKeys(LayerNames.BottomSolderMask))
    End Sub

    ' J46, J49 error paths: names parse only exactly; undefined values have no keys and show their number.
    <Fact>
    Public Sub UnknownLayerNamesAndValues()
        Dim parsed As LayerNames = LayerNames.TopStencil
        Assert.False(IdentifyLayerModule.TryParseToLayerNames("topcopper", parsed))
        Assert.Equal(LayerNames.TopStencil, parsed)
        Assert.Empty(IdentifyLayerModule.GetLayerKeys(CType(99, LayerNames)))
        Assert.Throws(Of IndexOutOfRangeException)(Function() IdentifyLayerModule.GetLayerType(CType(99, LayerNames)))
        Assert.Equal("99", EnumExtensions.GetDisplayName(CType(99, LayerNames)))
        Assert.Equal("mm", EnumExtensions.GetDisplayName(Units.mm))

        Dim w = Wrapper("Inner1", New List(Of LayerModel) From {Layer(1, "CPU", "GTL")})
        Assert.Equal(-1, CInt(w.LayerType))
        Assert.Equal("Inner1", w.DisplayName)
        w.AutoIdentify()
        Assert.Null(w.SelectedLayerModel)
    End Sub

    ' J46: a file layer is assigned to the expected layer by its extension or its type code, once.
    <Fact>
    Public Sub AutoIdentifyAssignsMatchingLayer()
        Dim silk = Layer(1, "", "GTO")
        Dim copper = Layer(2, "CPU", "art", LayerPolarity.Negative)
        Dim layers As New List(Of LayerModel) From {silk, copper}
        Dim changed As New List(Of LayerModel)
        Dim top = Wrapper(LayerNames.TopCopper.ToString(), layers, changed)
        Dim legend = Wrapper(LayerNames.TopSilkScreen.ToString(), layers, changed)

        Assert.Equal("Top Copper", top.DisplayName)
        Assert.Equal(LayerNames.TopCopper, top.LayerType)

        top.AutoIdentify()
        legend.AutoIdentify()
        Assert.Same(copper, top.SelectedLayerModel)
        Assert.Equal(LayerPolarity.Negative, top.Polarity)
        Assert.Same(silk, legend.SelectedLayerModel)
        Assert.Equal({copper, silk}, changed)

        ' A layer another wrapper holds is not taken again.
        Dim second = Wrapper(LayerNames.TopCopper.ToString(), layers)
        second.SetSelectedLayers({copper, silk})
        second.AutoIdentify()
        Assert.Null(second.SelectedLayerModel)

        top.Validate()
        Assert.False(top.HasErrors)
        top.RemoveSelectedLayer()
        Assert.Null(top.SelectedLayerModel)
        Assert.Same(IdentifyLayerWrapper.Empty, changed.Last())
        Assert.Equal(LayerPolarity.None, top.Polarity)
    End Sub

    ' J46, J49 error path: a layer of the wrong type is not assigned and validation reports it.
    <Fact>
    Public Sub WrongLayerTypeFailsValidation()
        Dim w = Wrapper(LayerNames.BottomCopper.ToString(), New List(Of LayerModel) From {Layer(1, "SKL", "GBO"), Layer(2, "CPU", "GTL")})
        Dim reported As New List(Of String)
        AddHandler w.ErrorsChanged, Sub(s, e) reported.Add(e.PropertyName)
        w.AutoIdentify()
        Assert.Null(w.SelectedLayerModel)

        w.Validate()
        Assert.True(w.HasErrors)
        Dim message = Assert.IsType(Of ResultMessage)(Assert.Single(w.GetErrors("SelectedLayerModel")))
        Assert.Equal(Severity.errors, message.Type)
        Assert.Equal("Layer must be assigned", message.Message)
        Assert.Null(w.GetErrors("Polarity"))
        Assert.Equal({"SelectedLayerModel"}, reported)

        ' Validating again replaces the message: cleared, then reported anew.
        w.Validate()
        Assert.Equal({"SelectedLayerModel", "SelectedLayerModel", "SelectedLayerModel"}, reported)
        Assert.Single(w.GetErrors("SelectedLayerModel"))

        w.SelectedLayerModel = w.Layers.Last()
        w.Validate()
        Assert.False(w.HasErrors)
        Assert.Null(w.GetErrors("SelectedLayerModel"))
    End Sub

    ' J46: the previous/next commands step through the free layers, "None" between the ends;
    ' a replaced layer reports its own polarity.
    <Fact>
    Public Sub CommandsStepThroughFreeLayers()
        Dim a = Layer(1, "", "GTL"), b = Layer(2, "", "GBL", LayerPolarity.Negative), c = Layer(3, "", "GTO")
        Dim w = Wrapper(LayerNames.TopCopper.ToString(), New List(Of LayerModel) From {a, b, c})
        Dim polarities As New List(Of Tuple(Of Integer, LayerPolarity))
        w.PolarityChanged = Sub(n, p) polarities.Add(Tuple.Create(n, p))
        w.SetSelectedLayers({b})
        Dim nextCmd As ICommand = w.NextLayerCommand, previous As ICommand = w.PreviousLayerCommand

        Assert.True(nextCmd.CanExecute(Nothing))
        nextCmd.Execute(Nothing)
        Assert.Same(a, w.SelectedLayerModel)
        nextCmd.Execute(Nothing)
        Assert.Same(c, w.SelectedLayerModel)
        nextCmd.Execute(Nothing)
        Assert.Null(w.SelectedLayerModel)
        previous.Execute(Nothing)
        Assert.Same(c, w.SelectedLayerModel)
        previous.Execute(Nothing)
        previous.Execute(Nothing)
        Assert.Null(w.SelectedLayerModel)
        Assert.Equal({1, 3, 3, 1}, polarities.Select(Function(t) t.Item1))

        w.SelectedLayerModel = a
        w.Polarity = LayerPolarity.Negative
        Assert.Equal(Tuple.Create(1, LayerPolarity.Negative), polarities.Last())
        Assert.Equal(LayerPolarity.Positive, a.Polarity)
    End Sub

End Class
