''' <summary>
''' Holds serializable records for bill-of-materials data. BOMAdminComponent and BOMPartSupplier
''' carry loosely typed part and supplier records whose property names mirror snake_case fields.
''' BOMData is one BOM row: its string setters trim input, and read-only properties give numeric
''' views of width, length and quantity. CopyDataButRefDes copies one row's data into another while
''' leaving the designator alone. ComponentDetail holds looked-up part details and reports through
''' IsEmpty whether anything useful was found.
''' </summary>
<Serializable()>
Public Class BOMAdminComponent
    Property id As Integer
    Property mpn As String
    Property manufacturer As String
    Property created_at As String
    Property updated_at As String
    Property mounting_type As String
    Property package_case As String
    Property supplier_device_package As String
    Property width As String
    Property width_unit As String
    Property length As String
    Property length_unit As String
    ''' <summary>
    ''' extra_parts and selected_part_supplier are typed Object, so any nested shape is held as it
    ''' is and callers must cast or inspect it themselves.
    ''' </summary>
    Property extra_parts As Object
    Property selected_part_supplier As Object
End Class

<Serializable()>
Public Class BOMPartSupplier
    Property id As Integer

    Property partnumber As String

    Property vendor_part_number As String

    Property package_case As String

    Property supplier_device_package As String

    Property description As String

    Property image As String

    Property datasheet As String

    Property url As String

    Property quote_number As String

    Property distributor_part_number As String

    Property stock As Integer

    ''' <summary>
    ''' moq, part_id and supplier_id are nullable, so an absent value stays Nothing, whereas stock
    ''' defaults to 0 and cannot tell a missing value from zero.
    ''' </summary>
    Property moq As Nullable(Of Integer)

    Property leadtime As String

    Property status As String

    Property part_id As Nullable(Of Integer)

    Property supplier_id As Nullable(Of Integer)

    Property created_at As String

    Property updated_at As String

    Property supplier As Object

    ''' <summary>
    ''' Same BOMPartSpecs array type as BOMData.Specs, so a supplier's specs can be assigned to a
    ''' BOM row directly.
    ''' </summary>
    Property specs As BOMPartSpecs()

End Class

<Serializable()>
Public Class BOMData

    ''' <summary>
    ''' Every string field starts as "" and the setters below trim their input, so a stored value is
    ''' never Nothing and carries no leading or trailing whitespace.
    ''' </summary>
    Private m_RefDes As String = ""
    Private m_MFG As String = ""
    Private m_MFG_PN As String = ""
    Private m_Internal_PN As String = ""
    Private m_Description As String = ""
    ''' <summary>
    ''' Quantity is kept as text with a default of "0"; Quantity_Number gives its integer form.
    ''' </summary>
    Private m_Qnty As String = "0"
    Private m_VENDOR As String = ""
    Private m_VENDOR_PN As String = ""
    Private m_FOOTPRINT As String = ""
    Private m_WIDTH As String = ""
    Private m_LENGTH As String = ""

    Private m_DoNotPlace As String = ""

    Private m_ComponentUrl As String = ""
    Private m_DataSheetUrl As String = ""

    Private m_WebUrl As String = ""

    Private m_SolderingTech As String = ""

    Private m_Specs As BOMPartSpecs()

    Private m_OriginalRowIndex As Integer = 0

    Public Property ReferenceDesignator As String
        Get
            Return m_RefDes
        End Get
        Set(value As String)
            ' Each setter calls Trim on the incoming value, so assigning Nothing raises
            ' NullReferenceException; " R12 " is stored as "R12".
            m_RefDes = value.Trim()
        End Set
    End Property

    Public Property Manufacturer As String
        Get
            Return m_MFG
        End Get
        Set(value As String)
            m_MFG = value.Trim()
        End Set
    End Property

    Public Property ManufacturerPartNo As String
        Get
            Return m_MFG_PN
        End Get
        Set(value As String)
            m_MFG_PN = value.Trim()
        End Set
    End Property

    Public Property Internal_PN As String
        Get
            Return m_Internal_PN
        End Get
        Set(value As String)
            m_Internal_PN = value.Trim()
        End Set
    End Property

    Public Property Width As String
        Get
            Return m_WIDTH
        End Get
        Set(value As String)
            m_WIDTH = value.Trim()
        End Set
    End Property

    Public ReadOnly Property D_Width As Double
        Get
            ' The numeric view is recomputed on every read from the stored text through
            ' Utility.ConvertString2Double; D_Lenght does the same for the length.
            Return Utility.ConvertString2Double(m_WIDTH)
        End Get
    End Property

    Public Property Lenght As String
        Get
            Return m_LENGTH
        End Get
        Set(value As String)
            m_LENGTH = value.Trim()
        End Set
    End Property

    Public ReadOnly Property D_Lenght As Double
        Get
            Return Utility.ConvertString2Double(m_LENGTH)
        End Get
    End Property

    Public Property Description As String
        Get
            Return m_Description
        End Get
        Set(value As String)
            m_Description = value.Trim()
        End Set
    End Property

    Public Property Quantity As String
        Get
            Return m_Qnty
        End Get
        Set(value As String)
            m_Qnty = value.Trim()
        End Set
    End Property

    Public ReadOnly Property Quantity_Number As Integer
        Get
            ' Any text CInt cannot convert, such as "" or "10 pcs", falls back to 0 through the
            ' swallowed exception; "12" gives 12, and "2.5" gives 2 because CInt rounds halves to
            ' the nearest even number.
            Dim tmp As Integer = 0
            Try
                tmp = CInt(m_Qnty)
            Catch ex As Exception

            End Try
            Return tmp
        End Get
    End Property

    Public Property Vendor As String
        Get
            Return m_VENDOR
        End Get
        Set(value As String)
            m_VENDOR = value.Trim()
        End Set
    End Property

    Public Property VendorPartNo As String
        Get
            Return m_VENDOR_PN
        End Get
        Set(value As String)
            m_VENDOR_PN = value.Trim()
        End Set
    End Property

    Public Property Footprint As String
        Get
            Return m_FOOTPRINT
        End Get
        Set(value As String)
            m_FOOTPRINT = value.Trim()
        End Set
    End Property

    Public Property DoNotPlace As String
        Get
            Return m_DoNotPlace
        End Get
        Set(value As String)
            m_DoNotPlace = value.Trim()
        End Set
    End Property

    Public Property ComponentUrl As String
        Get
            Return m_ComponentUrl
        End Get
        Set(value As String)
            m_ComponentUrl = value.Trim()
        End Set
    End Property

    Public Property DataSheetUrl As String
        Get
            Return m_DataSheetUrl
        End Get
        Set(value As String)
            m_DataSheetUrl = value.Trim()
        End Set
    End Property

    Public Property WebUrl As String
        Get
            Return m_WebUrl
        End Get
        Set(value As String)
            m_WebUrl = value.Trim()
        End Set
    End Property

    Public Property SolderingTech As String
        Get
            Return m_SolderingTech
        End Get
        Set(value As String)
            m_SolderingTech = value.Trim()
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

    Public Property Specs As BOMPartSpecs()
        Get
            Return m_Specs
        End Get
        Set(value As BOMPartSpecs())
            ' Stores the array reference itself, so a caller that later changes the array's
            ' elements changes this row too.
            m_Specs = value
        End Set
    End Property

    ''' <summary>
    ''' Copies every field except ReferenceDesignator from element through the setters, so strings
    ''' are trimmed again, while Specs ends up sharing element's array. element must not be Nothing.
    ''' </summary>
    Public Sub CopyDataButRefDes(ByVal element As BOMData)
        Description = element.Description
        DoNotPlace = element.DoNotPlace
        Footprint = element.Footprint
        Manufacturer = element.Manufacturer
        ManufacturerPartNo = element.ManufacturerPartNo
        Internal_PN = element.Internal_PN
        Vendor = element.Vendor
        VendorPartNo = element.VendorPartNo
        Quantity = element.Quantity
        OriginalRowIndex = element.OriginalRowIndex
        Width = element.Width
        Lenght = element.Lenght
        Specs = element.Specs
        ComponentUrl = element.ComponentUrl
        DataSheetUrl = element.DataSheetUrl
        WebUrl = element.WebUrl
        SolderingTech = element.SolderingTech
    End Sub

    Public Overrides Function ToString() As String
        ' Builds a brace-and-quote text from only seven fields; manufacturer, vendor, footprint,
        ' URLs and specs are left out.
        Return "{m_RefDes: """ & m_RefDes & """, m_Description: """ & m_Description & """, m_MFG_PN: """ & m_MFG_PN & """, m_Qnty: """ & m_Qnty & """, m_WIDTH: """ & m_WIDTH & """, m_LENGTH: """ & m_LENGTH & """, m_DoNotPlace: """ & m_DoNotPlace & """}"
    End Function
End Class

<Serializable()>
Public Class ComponentDetail
    Public Property ImageURL As String
    Public Property Manufacturer As String
    Public Property ManufacturerPartNumber As String
    Public Property Description As String
    ''' <summary>
    ''' Starts as an empty list rather than Nothing, so IsEmpty can call Any without a null check as
    ''' long as no caller replaces it with Nothing.
    ''' </summary>
    Public Property Specs As New List(Of Tuple(Of String, String))
    ''' <summary>
    ''' Returns True only when there are no specs and both Manufacturer and Description are Nothing
    ''' or ""; ImageURL and ManufacturerPartNumber are not checked. With Manufacturer "" and
    ''' Description Nothing it gives True, but adding one spec tuple makes it False. It is declared
    ''' without a return type, so the Boolean comes back as Object.
    ''' </summary>
    Public Function IsEmpty()
        If Specs.Any = False AndAlso (String.IsNullOrEmpty(Manufacturer) And String.IsNullOrEmpty(Description)) Then
            Return True
        End If
        Return False
    End Function
End Class
