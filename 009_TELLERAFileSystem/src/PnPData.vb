' Holds one PnP record and normalizes each value as it is assigned. Text setters trim their input,
' so assigning Nothing throws and the fields never hold Nothing. The coordinate and orientation
' setters parse text with the invariant culture and keep both a normalized string and a rounded
' Decimal view. The side setter maps free text to "Top" or "Bottom" and derives an Integer
' PCBLayer.Side from it. CopyDataButRefDes replays those setters to copy every field except the
' reference designator and the row index.
Imports System.Globalization

<Serializable()> Public Class PnPData
    Private DECIMAL_SEPARATOR As String = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator

    Private m_RefDes As String = ""
    Private m_MFG As String = ""
    Private m_MFG_PN As String = ""
    Private m_Description As String = ""
    Private m_ORIENTATION As String = ""
    ''' <summary>
    ''' Each numeric string field has a Decimal twin set by the same setter, so the string and its
    ''' D_ property always change together.
    ''' </summary>
    Private m_D_ORIENTATION As Decimal = Decimal.Zero
    Private m_LOCATIONX As String = ""
    Private m_LOCATIONY As String = ""
    Private m_D_LOCATIONX As Decimal = Decimal.Zero
    Private m_D_LOCATIONY As Decimal = Decimal.Zero
    Private m_FOOTPRINT As String = ""
    Private m_SIDE As String = ""
    ''' <summary>
    ''' Stays NotDefined (-2) until Side is assigned.
    ''' </summary>
    Private m_I_SIDE As Integer = PCBLayer.Side.NotDefined
    Private m_DoNotPlace As String = ""
    ''' <summary>
    ''' Only callers set this; CopyDataButRefDes leaves it untouched.
    ''' </summary>
    Private m_OriginalRowIndex As Integer = 0

    Public Property ReferenceDesignator As String
        Get
            Return m_RefDes
        End Get
        Set(ByVal value As String)
            m_RefDes = value.Trim
        End Set
    End Property

    Public Property Manufacturer As String
        Get
            Return m_MFG
        End Get
        Set(value As String)
            m_MFG = value.Trim
        End Set
    End Property

    Public Property ManufacturerPartNo As String
        Get
            Return m_MFG_PN
        End Get
        Set(value As String)
            m_MFG_PN = value.Trim
        End Set
    End Property

    Public Property Description As String
        Get
            Return m_Description
        End Get
        Set(value As String)
            m_Description = value.Trim
        End Set
    End Property

    Public Property Orientation As String
        Get
            Return m_ORIENTATION
        End Get
        Set(ByVal value As String)
            ' result stays 0 when parsing fails, so the Decimal twin becomes 0 to match the "0"
            ' string. Commas are turned into dots first: "12,5" gives "12.5" and 12.5, but
            ' "1,234.5" becomes "1.234.5", fails to parse and yields "0".
            Dim result As Double = 0
            If Double.TryParse(value.Trim.Replace(",", ".").Trim, NumberStyles.Any, CultureInfo.InvariantCulture, result) Then
                ' Rounding the Double and the Decimal to 8 places keeps both views equal; "
                ' 90.123456789" is trimmed, parsed and stored as "90.12345679".
                m_ORIENTATION = Math.Round(result, 8).ToString(CultureInfo.InvariantCulture)
            Else
                m_ORIENTATION = "0"
            End If
            ' CDec throws OverflowException if the parsed value is NaN, infinity or beyond
            ' Decimal's range, such as "1e30", which NumberStyles.Any accepts.
            m_D_ORIENTATION = Math.Round(CDec(result), 8)
        End Set
    End Property
    Public ReadOnly Property D_Orientation As Double
        Get
            Return m_D_ORIENTATION
        End Get
    End Property

    Public Property LocationX As String
        Get
            Return m_LOCATIONX
        End Get
        Set(ByVal value As String)
            Dim result As Double = 0
            ' Same parsing, fallback and rounding rules as Orientation.
            If Double.TryParse(value.Trim.Replace(",", ".").Trim, NumberStyles.Any, CultureInfo.InvariantCulture, result) Then
                m_LOCATIONX = Math.Round(result, 8).ToString(CultureInfo.InvariantCulture)
            Else
                m_LOCATIONX = "0"
            End If
            m_D_LOCATIONX = Math.Round(CDec(result), 8)
        End Set
    End Property

    Public ReadOnly Property D_LocationX As Double
        Get
            Return m_D_LOCATIONX
        End Get
    End Property

    Public Property LocationY As String
        Get
            Return m_LOCATIONY
        End Get
        Set(ByVal value As String)
            Dim result As Double = 0
            If Double.TryParse(value.Trim.Replace(",", ".").Trim, NumberStyles.Any, CultureInfo.InvariantCulture, result) Then
                m_LOCATIONY = Math.Round(result, 8).ToString(CultureInfo.InvariantCulture)
            Else
                m_LOCATIONY = "0"
            End If
            m_D_LOCATIONY = Math.Round(CDec(result), 8)
        End Set
    End Property

    Public ReadOnly Property D_LocationY As Double
        Get
            Return m_D_LOCATIONY
        End Get
    End Property

    Public Property Footprint As String
        Get
            Return m_FOOTPRINT
        End Get
        Set(ByVal value As String)
            m_FOOTPRINT = value.Trim
        End Set
    End Property

    Public Property Side As String
        Get
            Return m_SIDE
        End Get
        Set(ByVal value As String)
            ' The single letters T and B, in any case, map to Top and Bottom. Otherwise text
            ' containing TOP wins over BOTTOM, so "Top/Bottom" becomes "Top", and unmatched text
            ' such as "both sides" is kept as typed.
            Dim oSide As String = value.Trim
            If oSide.ToUpper() = "T" Then
                m_SIDE = "Top"
            ElseIf oSide.ToUpper = "B" Then
                m_SIDE = "Bottom"
            Else
                m_SIDE = IIf(oSide.ToUpper.Contains("TOP"), "Top", IIf(oSide.ToUpper.Contains("BOTTOM"), "Bottom", oSide))
            End If

            ' Derived from the normalized text: Top gives 1, Bottom gives -1, text containing BOTH
            ' gives 0, and anything else, including "", gives NotDefined (-2). IIf evaluates every
            ' branch, which does no harm here because each branch is a constant.
            m_I_SIDE = IIf(m_SIDE.ToUpper.Contains("TOP"), PCBLayer.Side.Top, IIf(m_SIDE.ToUpper.Contains("BOTTOM"), PCBLayer.Side.Bottom, IIf(m_SIDE.ToUpper.Contains("BOTH"), PCBLayer.Side.Both, PCBLayer.Side.NotDefined)))
        End Set
    End Property
    Public ReadOnly Property ISide As Integer
        Get
            Return m_I_SIDE
        End Get
    End Property

    Public Property DoNotPlace As String
        Get
            Return m_DoNotPlace
        End Get
        Set(ByVal value As String)
            m_DoNotPlace = value.Trim
        End Set
    End Property

    Public Property OriginalRowIndex As Integer
        Get
            Return m_OriginalRowIndex
        End Get
        Set(value As Integer)
            m_OriginalRowIndex = value
        End Set
    End Property

    ''' <summary>
    ''' Goes through the setters, so the values are trimmed and parsed again; since the source
    ''' strings are already normalized, numbers and sides come out unchanged, e.g. "90.12345679"
    ''' stays "90.12345679".
    ''' </summary>
    Public Sub CopyDataButRefDes(element As PnPData)
        Description = element.Description
        DoNotPlace = element.DoNotPlace
        Footprint = element.Footprint
        Manufacturer = element.Manufacturer
        ManufacturerPartNo = element.ManufacturerPartNo
        Orientation = element.Orientation
        LocationX = element.LocationX
        LocationY = element.LocationY
        Side = element.Side
    End Sub

    ''' <summary>
    ''' Prints only the reference designator, the orientation, the location strings and the side.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "{m_RefDes: """ & m_RefDes & """, m_ORIENTATION: """ & m_ORIENTATION & """, m_LOCATIONX: """ & m_LOCATIONX & """, m_LOCATIONY: """ & m_LOCATIONY & """, m_SIDE: """ & m_SIDE & """}"
    End Function
End Class
