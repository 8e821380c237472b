''' <summary>
''' Stores one Integer per board role and declares the Color, Visibility and Side enums that other
''' classes use for such numbers. The roles come as top/bottom pairs for solder mask, copper paste,
''' solder paste, silk screen, stencil, component, visible and highlight, plus a few view settings;
''' every value starts at 0. Every property reads and writes its backing field directly, with no
''' range check, so any Integer is accepted, including values outside the enums. PCBModel keeps one
''' instance as its LayerNumbers. PnPData and the navigator model store Side values as plain
''' Integers taken from the enum here.
''' </summary>
<Serializable()> Public Class PCBLayer
#Region "Properties"
    ''' <summary>
    ''' Each backing field starts at 0, which no Color member uses, so a 0 here never equals an
    ''' assigned color; what a 0 means otherwise is left to callers.
    ''' </summary>
    Private _BorderOutline As Integer = 0
    Private _TopSolderMask As Integer = 0
    Private _BottomSolderMask As Integer = 0
    Private _TopCopperPaste As Integer = 0
    Private _BottomCopperPaste As Integer = 0
    Private _TopSolderPaste As Integer = 0
    Private _BottomSolderPaste As Integer = 0
    Private _TopSilkScreen As Integer = 0
    Private _BottomSilkScreen As Integer = 0
    Private _TopStencil As Integer = 0
    Private _BottomStencil As Integer = 0
    Private _TopComponent As Integer = 0
    Private _BottomComponent As Integer = 0
    Private _TopVisible As Integer = 0
    Private _BottomVisible As Integer = 0
    Private _TopHighlight As Integer = 0
    Private _BottomHighlight As Integer = 0
    Private _ViewDescriptionBg As Integer = 0
    Private _ViewDescriptionText As Integer = 0
    Private _HighlightedPad As Integer = 0

    ''' <summary>
    ''' Members run from 1 to 15 with no 0 member; storing a color in the Integer properties below
    ''' keeps the numeric value of the member.
    ''' </summary>
    Public Enum Color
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
    ''' NotVisible is 0, the same value TopVisible and BottomVisible start with, so a new PCBLayer
    ''' reads as not visible on both sides when those fields hold Visibility values.
    ''' </summary>
    Public Enum Visibility
        NotVisible = 0
        Visible = 1
    End Enum

    ''' <summary>
    ''' Side values are compared as plain Integers elsewhere. PnPData starts at NotDefined (-2) and
    ''' maps parsed text to Top (1), Bottom (-1) or Both (0), and the navigator model defaults its
    ''' selection to All (2). Because Both is 0, an Integer side left at a default 0 reads as Both,
    ''' not NotDefined.
    ''' </summary>
    Public Enum Side
        NotDefined = -2
        Bottom = -1
        Both = 0
        Top = 1
        All = 2
        Empty = 3
        Mask = 4
        Unknown = 5
    End Enum

    ''' <summary>
    ''' This property and each one after it store whatever Integer they are given, with no
    ''' validation and no change notification, so callers must keep the values consistent with the
    ''' enums.
    ''' </summary>
    Public Property BorderOutline As Integer
        Get
            Return _BorderOutline
        End Get
        Set(ByVal value As Integer)
            _BorderOutline = value
        End Set
    End Property

    Public Property TopSolderMask As Integer
        Get
            Return _TopSolderMask
        End Get
        Set(ByVal value As Integer)
            _TopSolderMask = value
        End Set
    End Property

    Public Property BottomSolderMask As Integer
        Get
            Return _BottomSolderMask
        End Get
        Set(ByVal value As Integer)
            _BottomSolderMask = value
        End Set
    End Property

    Public Property TopCopperPaste As Integer
        Get
            Return _TopCopperPaste
        End Get
        Set(ByVal value As Integer)
            _TopCopperPaste = value
        End Set
    End Property

    Public Property BottomCopperPaste As Integer
        Get
            Return _BottomCopperPaste
        End Get
        Set(ByVal value As Integer)
            _BottomCopperPaste = value
        End Set
    End Property

    Public Property TopSilkScreen As Integer
        Get
            Return _TopSilkScreen
        End Get
        Set(ByVal value As Integer)
            _TopSilkScreen = value
        End Set
    End Property

    Public Property BottomSilkScreen As Integer
        Get
            Return _BottomSilkScreen
        End Get
        Set(ByVal value As Integer)
            _BottomSilkScreen = value
        End Set
    End Property

    Public Property TopStencil As Integer
        Get
            Return _TopStencil
        End Get
        Set(ByVal value As Integer)
            _TopStencil = value
        End Set
    End Property

    Public Property BottomStencil As Integer
        Get
            Return _BottomStencil
        End Get
        Set(ByVal value As Integer)
            _BottomStencil = value
        End Set
    End Property

    Public Property TopSolderPaste As Integer
        Get
            Return _TopSolderPaste
        End Get
        Set(ByVal value As Integer)
            _TopSolderPaste = value
        End Set
    End Property

    Public Property BottomSolderPaste As Integer
        Get
            Return _BottomSolderPaste
        End Get
        Set(ByVal value As Integer)
            _BottomSolderPaste = value
        End Set
    End Property

    Public Property TopComponent As Integer
        Get
            Return _TopComponent
        End Get
        Set(ByVal value As Integer)
            _TopComponent = value
        End Set
    End Property

    Public Property BottomComponent As Integer
        Get
            Return _BottomComponent
        End Get
        Set(ByVal value As Integer)
            _BottomComponent = value
        End Set
    End Property

    Public Property TopVisible As Integer
        Get
            Return _TopVisible
        End Get
        Set(ByVal value As Integer)
            _TopVisible = value
        End Set
    End Property

    Public Property BottomVisible As Integer
        Get
            Return _BottomVisible
        End Get
        Set(ByVal value As Integer)
            _BottomVisible = value
        End Set
    End Property

    Public Property TopHighlight As Integer
        Get
            Return _TopHighlight
        End Get
        Set(ByVal value As Integer)
            _TopHighlight = value
        End Set
    End Property

    Public Property BottomHighlight As Integer
        Get
            Return _BottomHighlight
        End Get
        Set(ByVal value As Integer)
            _BottomHighlight = value
        End Set
    End Property

    ''' <summary>
    ''' The view description pair and HighlightedPad also default to 0 and follow the same unchecked
    ''' get/set pattern as the side-specific properties.
    ''' </summary>
    Public Property ViewDescriptionBg As Integer
        Get
            Return _ViewDescriptionBg
        End Get
        Set(ByVal value As Integer)
            _ViewDescriptionBg = value
        End Set
    End Property

    Public Property ViewDescriptionText As Integer
        Get
            Return _ViewDescriptionText
        End Get
        Set(ByVal value As Integer)
            _ViewDescriptionText = value
        End Set
    End Property

    Public Property HighlightedPad As Integer
        Get
            Return _HighlightedPad
        End Get
        Set(ByVal value As Integer)
            _HighlightedPad = value
        End Set
    End Property
#End Region
End Class
