' Holds the choice of one available layer for a single named layer slot and reports it through the
' SelectedLayerChanged and PolarityChanged callbacks. The layer list is copied with the shared
' Empty entry placed first, and selecting Empty is stored as no selection, which Validate reports
' as an error. Layers in LayersAlreadySelected are skipped by the previous and next commands and
' refused by AutoIdentify, so SetSelectedLayers should run before either is used.
Imports CAMIntegration

Public Class IdentifyLayerWrapper
    Inherits NotifyValidator

    Public Property PreviousLayerCommand As RelayCommand
    Public Property NextLayerCommand As RelayCommand

    ''' <summary>
    ''' SelectedLayerChanged is invoked on every assignment of SelectedLayerModel, including the
    ''' Empty entry, while PolarityChanged is invoked only when it has been set.
    ''' </summary>
    Public SelectedLayerChanged As Action(Of LayerModel)
    Public PolarityChanged As Action(Of Integer, LayerPolarity)

    'Constructor
    Public Sub New(layerName As String, layers As List(Of LayerModel))
        _LayerName = layerName

        ' The list is copied, so inserting the Empty placeholder at index 0 leaves the caller's
        ' list untouched.
        _PCBLayers = layers.ToList()
        _PCBLayers.Insert(0, Empty)
        _LayersAlreadySelected = New List(Of LayerModel)

        PreviousLayerCommand = New RelayCommand(AddressOf Execute_PreviousLayerCommand)
        NextLayerCommand = New RelayCommand(AddressOf Execute_NextLayerCommand)
    End Sub

    'Properties
    Private Shared _Empty As LayerModel = New LayerModel With {
    .Number = -1,
    .Name = "None",
    .Polarity = LayerPolarity.None
    }

    ''' <summary>
    ''' Shared "None" entry with Number -1; it is compared by reference, so only this instance
    ''' counts as empty.
    ''' </summary>
    Public Shared ReadOnly Property Empty As LayerModel
        Get
            Return _Empty
        End Get
    End Property

    Private _LayerName As String
    Public ReadOnly Property LayerName As String
        Get
            Return _LayerName
        End Get
    End Property

    Public ReadOnly Property LayerType As LayerNames
        Get
            Dim layer As LayerNames = LayerNames.BoardOutline
            If IdentifyLayerModule.TryParseToLayerNames(_LayerName, layer) Then
                Return layer
            End If
            ' Reached when the name does not parse; -1 is returned as a LayerNames value that need
            ' not match any named member.
            Return -1
        End Get
    End Property

    Public ReadOnly Property DisplayName As String
        Get
            Dim layer As LayerNames = LayerNames.BoardOutline
            If IdentifyLayerModule.TryParseToLayerNames(_LayerName, layer) Then
                Return EnumExtensions.GetDisplayName(layer)
            Else
                Return _LayerName
            End If
        End Get
    End Property

    Private _Polarity As LayerPolarity
    Public Property Polarity As LayerPolarity
        Get
            ' With nothing selected the stored value is hidden, since assigning Empty leaves
            ' _Polarity at the previous layer's polarity.
            If _SelectedLayerModel Is Nothing OrElse _SelectedLayerModel Is Empty Then Return LayerPolarity.None
            Return _Polarity
        End Get
        Set(value As LayerPolarity)
            Dim oldValue As LayerPolarity = _Polarity
            _Polarity = value

            ' Listeners hear only real changes made while a layer is selected, but PropertyChanged
            ' is raised in every case.
            If oldValue <> value AndAlso SelectedLayerModel IsNot Nothing Then
                PolarityChanged?.Invoke(SelectedLayerModel.Number, _Polarity)

            End If

            RaisePropertyChanged("Polarity")
        End Set
    End Property

    Private _SelectedLayerModel As LayerModel
    Public Property SelectedLayerModel As LayerModel
        Get
            Return _SelectedLayerModel
        End Get
        Set(value As LayerModel)
            Dim oldValue As LayerModel = _SelectedLayerModel

            ' Empty is stored as Nothing and keeps the previous _Polarity; a real layer loads its
            ' own polarity.
            If value Is Empty Then
                _SelectedLayerModel = Nothing
            Else
                _SelectedLayerModel = value
                _Polarity = value.Polarity
            End If

            ' Reports the layer being left with the polarity stored on its model, not the value
            ' last set through Polarity.
            If oldValue IsNot Nothing Then
                PolarityChanged?.Invoke(oldValue.Number, oldValue.Polarity)
            End If

            SelectedLayerChanged.Invoke(value)
            RaisePropertyChanged("SelectedLayerModel")
            RaisePropertyChanged("Polarity")
        End Set
    End Property

    Private _PCBLayers As List(Of LayerModel)
    Public ReadOnly Property Layers As IEnumerable(Of LayerModel)
        Get
            Return _PCBLayers
        End Get
    End Property

    Private _LayersAlreadySelected As List(Of LayerModel)
    Public Property LayersAlreadySelected As IEnumerable(Of LayerModel)
        Get
            Return _LayersAlreadySelected
        End Get
        Private Set(value As IEnumerable(Of LayerModel))
            _LayersAlreadySelected = value
            RaisePropertyChanged("LayersAlreadySelected")
        End Set
    End Property

    'Methods
    Public Sub SetSelectedLayers(selectedLayers As IEnumerable(Of LayerModel))
        Dim layerList As List(Of LayerModel) = selectedLayers.ToList()
        ' The current selection is removed so this instance's own layer does not filter itself out
        ' of navigation or AutoIdentify.
        If SelectedLayerModel IsNot Nothing Then layerList.Remove(SelectedLayerModel)

        LayersAlreadySelected = layerList

        RaisePropertyChanged("SelectedLayerModel")
    End Sub

    ''' <summary>
    ''' Sets the <see cref="LayerModel"/> of this instance that matches the keys.
    ''' </summary>
    Public Sub AutoIdentify()
        CleanErrors()

        Dim layer As LayerNames = LayerNames.BoardOutline
        ' If the name has no LayerNames match nothing is selected, but PropertyChanged still fires
        ' so bound views refresh.
        If Not IdentifyLayerModule.TryParseToLayerNames(LayerName, layer) Then
            RaisePropertyChanged("SelectedLayerModel")
            Return
        End If

        'Determine if LayerModel is possible match
        Dim keys As String() = IdentifyLayerModule.GetLayerKeys(layer)
        ' The first layer in list order whose Extension or Type equals one of the slot's keys
        ' wins; later matches are ignored.
        Dim matchedLayer As LayerModel = Layers.Where(Function(item) keys.Contains(item.Extension) OrElse
         keys.Contains(item.Type)).FirstOrDefault

        'select the match if it has not been selected yet
        If matchedLayer IsNot Nothing And Not LayersAlreadySelected.Contains(matchedLayer) Then
            ' A match already in LayersAlreadySelected is not chosen, and the current selection
            ' stays as it was.
            SelectedLayerModel = matchedLayer
        Else
            RaisePropertyChanged("SelectedLayerModel")
        End If

    End Sub

    Public Sub RemoveSelectedLayer()
        Me.SelectedLayerModel = Empty
    End Sub

    Public Sub Validate()
        CleanErrors()

        ' Covers both a fresh instance and one where Empty was chosen, since the setter stores
        ' Empty as Nothing.
        If SelectedLayerModel Is Nothing Then
            Me.AddError("SelectedLayerModel", New ResultMessage(Severity.errors, "Layer must be assigned"))
            ReportErrorsChanged("SelectedLayerModel")
        End If

    End Sub

    Private Sub Execute_NextLayerCommand(obj As Object)


        Dim lst As List(Of LayerModel) = Layers.Where(Function(ly) Not LayersAlreadySelected.Contains(ly)).ToList

        If SelectedLayerModel Is Nothing Then
            ' Index 1 skips the leading Empty entry; with [Empty, A, B] the first Next selects A.
            If lst.Count > 1 Then
                SelectedLayerModel = lst(1)
            Else
                SelectedLayerModel = lst.FirstOrDefault
            End If
            Exit Sub
        End If

        Dim index As Integer = lst.IndexOf(SelectedLayerModel)
        ' From the last candidate Next wraps to Empty and clears the selection; from B in [Empty,
        ' A, B] it gives none.
        If index = lst.Count - 1 Then
            SelectedLayerModel = Empty
        Else
            SelectedLayerModel = lst(index + 1)
        End If


    End Sub

    Private Sub Execute_PreviousLayerCommand(obj As Object)


        Dim lst As List(Of LayerModel) = Layers.Where(Function(ly) Not LayersAlreadySelected.Contains(ly)).ToList

        If SelectedLayerModel Is Nothing Then
            ' With nothing selected Previous starts at the end, so [Empty, A, B] gives B.
            SelectedLayerModel = lst.Last
            Exit Sub
        End If

        Dim index As Integer = lst.IndexOf(SelectedLayerModel)
        ' From A in [Empty, A, B] the index is 1, so Previous selects Empty and clears the
        ' selection; index 0 clears it too.
        If index = 0 Then
            SelectedLayerModel = Empty
        Else
            SelectedLayerModel = lst(index - 1)
        End If


    End Sub

End Class
