' Holds the display state of a board working area: view center, zoom, the full component list, its
' visible and highlighted subsets and the layers. SmartView.ApplySmartViewFilters reads
' ListComponents and replaces VisibleComponents, while LoadLayerState walks LayerList. Clone
' builds a copy whose collections are new instances filled with each item's own Clone.
Imports System.Collections.ObjectModel

<Serializable>
Public Class WorkingAreaState

    ''' <summary>
    ''' The center is kept as text, defaulting to "0, 0", and is not parsed here.
    ''' </summary>
    Private _Center As String = "0, 0"

    ''' <summary>
    ''' Stored as Decimal although the property exposes Double; the setter rounds to six decimals,
    ''' so 0.12345678 is kept as 0.123457.
    ''' </summary>
    Private _ZoomLevel As Decimal = 0.5
    'New property to handle saving (precision assured up to 6th digit after the comma)

    Private _ListComponents As List(Of PCBDataItem) = New List(Of PCBDataItem)

    Private _VisibleComponents As ObservableCollection(Of PCBDataItem) = New ObservableCollection(Of PCBDataItem)

    Private _HighlightedComponents As ObservableCollection(Of PCBDataItem) = New ObservableCollection(Of PCBDataItem)

    Private _LayerList As List(Of LayerStruct) = New List(Of LayerStruct)
    ''' <summary>
    ''' Stores the reduced data for generating the PnP
    ''' </summary>
    Public Property ListComponents() As List(Of PCBDataItem)
        Get
            Return _ListComponents
        End Get
        Set(value As List(Of PCBDataItem))
            _ListComponents = value
        End Set
    End Property

    ''' <summary>
    ''' ApplySmartViewFilters assigns a new collection here instead of editing this one, so callers
    ''' holding the old instance do not see new filter results.
    ''' </summary>
    Public Property VisibleComponents() As ObservableCollection(Of PCBDataItem)
        Get
            Return _VisibleComponents
        End Get
        Set
            _VisibleComponents = Value
        End Set
    End Property

    Public Property HighlightedComponents() As ObservableCollection(Of PCBDataItem)
        Get
            Return _HighlightedComponents
        End Get
        Set
            _HighlightedComponents = Value
        End Set
    End Property

    Public Property LayerList() As List(Of LayerStruct)
        Get
            Return _LayerList
        End Get
        Set
            _LayerList = Value
        End Set
    End Property

    Public Property Center() As String
        Get
            Return _Center
        End Get
        Set
            _Center = Value
        End Set
    End Property

    Public Property ZoomLevel() As Double
        Get
            Return _ZoomLevel
        End Get
        Set
            ' CDec throws OverflowException for a Double outside Decimal's range.
            _ZoomLevel = Math.Round(CDec(Value), 6)
        End Set
    End Property

    Public Function Clone() As WorkingAreaState
        ' Empty collections are set first so the loops below fill lists that the original does not
        ' share; ZoomLevel passes through the setter again, which leaves an already rounded value
        ' unchanged.
        Dim clonedObject As WorkingAreaState = New WorkingAreaState With {
          .Center = _Center,
          .LayerList = New List(Of LayerStruct),
          .ListComponents = New List(Of PCBDataItem),
          .HighlightedComponents = New ObservableCollection(Of PCBDataItem),
          .VisibleComponents = New ObservableCollection(Of PCBDataItem),
          .ZoomLevel = _ZoomLevel
        }

        _LayerList.ForEach(Sub(l As LayerStruct)
                               clonedObject.LayerList.Add(l.Clone())
                           End Sub)

        _ListComponents.ForEach(Sub(l)
                                    clonedObject.ListComponents.Add(l.Clone())
                                End Sub)

        ' ToList turns the observable collection into a List only so ForEach can be used; the
        ' copies keep the original order.
        _VisibleComponents.ToList().ForEach(Sub(l)
                                                clonedObject.VisibleComponents.Add(l.Clone())
                                            End Sub)

        _HighlightedComponents.ToList().ForEach(Sub(l)
                                                    clonedObject.HighlightedComponents.Add(l.Clone())
                                                End Sub)

        Return clonedObject
    End Function
End Class
