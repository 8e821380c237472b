''' <summary>
''' Gathers board-level state in one serializable object: SmartComponent entries under string keys,
''' the layer list, smart views, the ExcludedThtPads locations, layer numbers and grid layout (rows,
''' columns, offsets, single-board area). Numeric settings are kept as Decimal and rounded on every
''' set, then returned as Double, so a value read back is always the rounded one. Rows and Cols
''' start at 1 and Panelized starts at False, which describes a single unpanelized layout until a
''' caller changes them.
''' </summary>
<Serializable()> Public Class PCBModel
    Public Property SmartComponents As Dictionary(Of String, SmartComponent) = New Dictionary(Of String, SmartComponent)
    Public Property OriginalLayerList As New List(Of LayerStruct)
    Public Property ProjectSmartViews As New List(Of SmartView)
    ''' <summary>
    ''' Being a HashSet, it drops a location equal to one already present, using
    ''' PCBElementLocation's own equality.
    ''' </summary>
    Public Property ExcludedThtPads As New HashSet(Of PCBElementLocation)
    Private _singlePcbArea As New FloatRectangle
    Private _LayerNumbers As New PCBLayer
    Private _BOMAdminQuoteID As Integer = 0
    Private _GetNewQuoteBody As String = ""
    Private _GetComponentResponse As String = ""
    ''' <summary>
    ''' Spot heights and offsets are held as Decimal so that the rounding in the setters is exact in
    ''' base ten; the getters convert back to Double.
    ''' </summary>
    Private _UNDISCOVERED_SPOT_HEIGHT As Decimal = Decimal.Zero
    Private _HIGHLIGHTED_SPOT_HEIGHT As Decimal = Decimal.Zero
    ''' <summary>
    ''' Units is free text defaulting to "mil"; nothing in this class converts coordinates when it
    ''' changes.
    ''' </summary>
    Private _units As String = "mil"
    Private _rows As Integer = 1
    Private _cols As Integer = 1
    Private _offsetX As Decimal = Decimal.Zero
    Private _offsetY As Decimal = Decimal.Zero
    Private _panelized As Boolean = False
    Private _odbpp As Boolean = False

    Public Property LayerNumbers As PCBLayer
        Get
            Return _LayerNumbers
        End Get
        Set(ByVal value As PCBLayer)
            _LayerNumbers = value
        End Set
    End Property

    Public Property SinglePcbArea As FloatRectangle
        Get
            Return _singlePcbArea
        End Get
        Set(ByVal value As FloatRectangle)
            _singlePcbArea = value
        End Set
    End Property

    Public Property BOMAdminQuoteID As Integer
        Get
            Return _BOMAdminQuoteID
        End Get
        Set(ByVal value As Integer)
            _BOMAdminQuoteID = value
        End Set
    End Property

    Public Property GetNewQuoteBody As String
        Get
            Return _GetNewQuoteBody
        End Get
        Set(ByVal value As String)
            _GetNewQuoteBody = value
        End Set
    End Property

    Public Property GetComponentResponse As String
        Get
            Return _GetComponentResponse
        End Get
        Set(ByVal value As String)
            _GetComponentResponse = value
        End Set
    End Property

    ''' <summary>
    ''' The setter rounds to 6 decimals with Math.Round's default banker's rounding, so 0.0000125
    ''' stores 0.000012 and 0.1234567 stores 0.123457. CDec throws OverflowException for NaN,
    ''' infinity or magnitudes beyond Decimal's range.
    ''' </summary>
    Public Property UNDISCOVERED_SPOT_HEIGHT As Double
        Get
            Return _UNDISCOVERED_SPOT_HEIGHT
        End Get
        Set(ByVal value As Double)
            _UNDISCOVERED_SPOT_HEIGHT = Math.Round(CDec(value), 6)
        End Set
    End Property

    Public Property HIGHLIGHTED_SPOT_HEIGHT As Double
        Get
            Return _HIGHLIGHTED_SPOT_HEIGHT
        End Get
        Set(ByVal value As Double)
            _HIGHLIGHTED_SPOT_HEIGHT = Math.Round(CDec(value), 6)
        End Set
    End Property

    ''' <summary>
    ''' Offsets keep 8 decimals instead of 6, so 1.123456789 is stored as 1.12345679.
    ''' </summary>
    Public Property OffsetX As Double
        Get
            Return _offsetX
        End Get
        Set(value As Double)
            _offsetX = Math.Round(CDec(value), 8)
        End Set
    End Property

    Public Property OffsetY As Double
        Get
            Return _offsetY
        End Get
        Set(value As Double)
            _offsetY = Math.Round(CDec(value), 8)
        End Set
    End Property

    ''' <summary>
    ''' Rows and Cols are not checked; zero or negative values are stored as given.
    ''' </summary>
    Public Property Rows As Integer
        Get
            Return _rows
        End Get
        Set(value As Integer)
            _rows = value
        End Set
    End Property

    Public Property Cols As Integer
        Get
            Return _cols
        End Get
        Set(value As Integer)
            _cols = value
        End Set
    End Property

    Public Property Panelized As Boolean
        Get
            Return _panelized
        End Get
        Set(value As Boolean)
            _panelized = value
        End Set
    End Property

    Public Property OdbPP As Boolean
        Get
            Return _odbpp
        End Get
        Set(value As Boolean)
            _odbpp = value
        End Set
    End Property

    Public Property Units As String
        Get
            Return _units
        End Get
        Set(value As String)
            _units = value
        End Set
    End Property

    ''' <summary>
    ''' Prints only SmartComponents, as key=value pairs using each SmartComponent's ToString, and
    ''' ProjectSmartViews; layers, grid settings and quote strings are left out.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "{SmartComponents: " & String.Join(", ", SmartComponents.Select(Function(kvp) $"{kvp.Key}={kvp.Value}").ToArray) & ", " &
                "ProjectSmartViews:" & String.Join(", ", ProjectSmartViews.Select(Function(x) x.ToString()).ToArray) & "}"
    End Function

End Class
