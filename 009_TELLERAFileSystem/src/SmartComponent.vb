' Joins a component's BOM and PnP records with its pads, its locations and its placement flags.
' The fields start with new BOMData and PnPData objects, an empty pad list and an empty location
' collection, and PlaceComponent starts as True. The derived read-only properties SearchKeyword,
' AllPads and FirstLocation rebuild their values from the current fields on every read; none of
' them is cached.
Imports System.Collections.ObjectModel

<Serializable()> Public Class SmartComponent
    Private m_RefDes As String = ""
    Private m_BomElement As New BOMData
    Private m_PnPElement As New PnPData
    Private m_IsCAMComponent As Boolean = False
    Private m_Pads As New List(Of List(Of PCBElement))
    Private m_DeltaXPin1 As Decimal = Decimal.Zero
    Private m_DeltaYPin1 As Decimal = Decimal.Zero
    Private m_PadsConflict As Boolean = False
    ''' <summary>
    ''' Nullable, so Nothing can be stored as a third state besides True and False.
    ''' </summary>
    Private m_PlaceComponent As Boolean? = True
    Private m_Locations As Collection(Of PCBElementLocation) = New Collection(Of PCBElementLocation)

    Public Property ReferenceDesignator As String
        Get
            Return m_RefDes
        End Get
        Set(value As String)
            m_RefDes = value
        End Set
    End Property

    Public ReadOnly Property SearchKeyword As String
        Get
            ' ?. gives Nothing when BomElement is Nothing, and & treats that as an empty string,
            ' so the separating spaces remain; with no BOM data the result is "R1" followed by
            ' three spaces.
            Return m_RefDes & " " & BomElement?.Description & " " & BomElement?.ManufacturerPartNo & " " & BomElement?.SolderingTech
        End Get
    End Property

    Public Property DeltaXPin1 As Double
        Get
            Return m_DeltaXPin1
        End Get
        Set(value As Double)
            ' Pin 1 deltas are rounded to 8 decimals when set; NaN or out-of-range input makes
            ' CDec throw.
            m_DeltaXPin1 = Math.Round(CDec(value), 8)
        End Set
    End Property
    Public Property DeltaYPin1 As Double
        Get
            Return m_DeltaYPin1
        End Get
        Set(value As Double)
            m_DeltaYPin1 = Math.Round(CDec(value), 8)
        End Set
    End Property

    Public Property BomElement As BOMData
        Get
            Return m_BomElement
        End Get
        Set(value As BOMData)
            m_BomElement = value
        End Set
    End Property

    Public Property PnpElement As PnPData
        Get
            Return m_PnPElement
        End Get
        Set(value As PnPData)
            m_PnPElement = value
        End Set
    End Property

    Public Property Pads As List(Of List(Of PCBElement))
        Get
            Return m_Pads
        End Get
        Set(value As List(Of List(Of PCBElement)))
            m_Pads = value
        End Set
    End Property

    Public ReadOnly Property AllPads As List(Of PCBElement)
        Get
            ' A Nothing outer list yields an empty list. Otherwise the inner lists are joined in
            ' order, so [[p1,p2],[p3]] gives [p1,p2,p3], and a Nothing inner list would still make
            ' the flattening throw.
            If m_Pads Is Nothing Then
                Return New List(Of PCBElement)
            End If
            Return m_Pads.SelectMany(Function(innerList) innerList).ToList()
        End Get
    End Property

    Public Property Locations As Collection(Of PCBElementLocation)
        Get
            Return m_Locations
        End Get
        Set(value As Collection(Of PCBElementLocation))
            m_Locations = value
        End Set
    End Property

    Public ReadOnly Property FirstLocation As PCBElementLocation
        Get
            ' An empty collection returns a new location at X "0", Y "0", layer 0 instead of
            ' Nothing. IIf evaluates both branches, so this default object is built on every call,
            ' and a Nothing Locations collection would throw.
            Return IIf(m_Locations.Count = 0, New PCBElementLocation With {.X = "0", .Y = "0", .LayerNumber = 0}, m_Locations.FirstOrDefault())
        End Get
    End Property

    Public Property Conflict As Boolean
        Get
            Return m_PadsConflict
        End Get
        Set(value As Boolean)
            m_PadsConflict = value
        End Set
    End Property

    Public Property IsCAMComponent As Boolean
        Get
            Return m_IsCAMComponent
        End Get
        Set(value As Boolean)
            m_IsCAMComponent = value
        End Set
    End Property

    Public Property PlaceComponent As Boolean?
        Get
            Return m_PlaceComponent
        End Get
        Set(value As Boolean?)
            m_PlaceComponent = value
        End Set
    End Property

    ''' <summary>
    ''' Pads is printed with List's ToString, which gives the type name rather than the pads; a
    ''' Nothing BomElement, PnpElement or Pads makes this method throw.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "{ReferenceDesignator: """ & m_RefDes & """, " &
            "BomElement: " & m_BomElement.ToString & ", " &
            "PnpElement: " & m_PnPElement.ToString & ", " &
            "Pads: " & m_Pads.ToString & ", " &
            "IsCAMComponent: " & m_IsCAMComponent.ToString & ", " &
            "DeltaXPin1:" & m_DeltaXPin1.ToString & ", " &
            "DeltaYPin1:" & m_DeltaYPin1.ToString & "}"
    End Function
End Class
