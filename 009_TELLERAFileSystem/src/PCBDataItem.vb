' Holds one component row for a parts list, built from a SmartComponent by mapping its BOM and
' pick-and-place data to display strings. Derived properties add a side label that flags multiple
' components. They also add a sort key that zero-pads the numeric suffix of the first reference
' designator, so designators sort in numeric order. Clone copies every stored property into a new
' instance.
Imports System.Text.RegularExpressions

<Serializable>
Public Class PCBDataItem
  Public Const NoMPNLabel As String = "NO PART NUMBER"
  ''' <summary>
  ''' Matches an optional run of non-digits followed only by digits, e.g. "R12" gives p="R" and
  ''' n="12", while "U1A" does not match.
  ''' </summary>
  Private Shared ReadOnly Rx As Regex =
New Regex("^(?<p>\D+)?(?<n>\d+)$", RegexOptions.Compiled)

  Public Property ReferenceDesignator As String
  Public Property ManufacturerPartNumber As String
  Public Property Internal_PN As String
  Public Property PCBSide As String
  Public Property DoPopulate As String
  Public Property Identified As String
  Public Property SolderingTech As String
  Public Property DatasheetUrl As String
  Public Property WebUrl As String
  Public Property CAMRefDes As String
  Public Property Description As String
  Public Property ComponentCount As Integer

  Public ReadOnly Property PCBSideCount As String
    Get
      ' With ComponentCount 2 and PCBSide "Top" this yields "Top_Multiple"; a count of 0 or 1
      ' returns the side unchanged.
      Return IIf(Me.ComponentCount > 1, PCBSide & "_Multiple", PCBSide)
    End Get
  End Property
  Public ReadOnly Property ReferenceDesignatorSortKey As String
    Get
      Dim refDesText = ReferenceDesignator
      If String.IsNullOrWhiteSpace(refDesText) Then Return ""

      ' Only the first non-empty comma-separated designator is used, so "R12, R3" sorts by "R12".
      Dim first = refDesText.
              Split({","c}, StringSplitOptions.RemoveEmptyEntries).
              Select(Function(t) t.Trim()).
              FirstOrDefault()

      If String.IsNullOrEmpty(first) Then Return ""

      Dim m = Rx.Match(first)
      Dim number As Integer

      ' Example: "r12" becomes "R000000012", so it orders after "R000000003". Digit runs too long
      ' for Integer fail TryParse and fall back to the upper-cased text.
      If m.Success AndAlso Integer.TryParse(m.Groups("n").Value, number) Then
        ' normalize the numeric part
        Return m.Groups("p").Value.ToUpperInvariant() & number.ToString("D9")
      Else
        Return first.ToUpperInvariant()
      End If
    End Get
  End Property

  Public Function ToKeywordSearch() As String
    Return $"{ReferenceDesignator}, {ManufacturerPartNumber}, {PCBSide}, {Description}"
  End Function

  Public Function Clone() As PCBDataItem
    Return New PCBDataItem With {
      .CAMRefDes = Me.CAMRefDes,
      .ComponentCount = Me.ComponentCount,
      .DatasheetUrl = Me.DatasheetUrl,
      .Description = Me.Description,
      .DoPopulate = Me.DoPopulate,
      .Identified = Me.Identified,
      .ManufacturerPartNumber = Me.ManufacturerPartNumber,
      .Internal_PN = Me.Internal_PN,
      .PCBSide = Me.PCBSide,
      .ReferenceDesignator = Me.ReferenceDesignator,
      .SolderingTech = Me.SolderingTech,
      .WebUrl = Me.WebUrl
    }
  End Function

  Public Shared Function BuildFromSmartComponent(sComponent As SmartComponent) As PCBDataItem
    Dim item As New PCBDataItem
    item.CAMRefDes = IIf(sComponent.IsCAMComponent = False, "", "None")
    item.ComponentCount = 1
    item.DatasheetUrl = sComponent.BomElement?.DataSheetUrl
    item.Description = sComponent.BomElement?.Description
    item.Identified = IIf(sComponent.IsCAMComponent = False, "Not Identified", "Identified")
    ' A missing, empty or whitespace-only part number is replaced by NoMPNLabel; otherwise the
    ' trimmed value is kept.
    item.ManufacturerPartNumber = IIf(If(sComponent.BomElement?.ManufacturerPartNo?.Trim()?.Length, 0) = 0, NoMPNLabel, sComponent.BomElement?.ManufacturerPartNo?.Trim())
    item.Internal_PN = sComponent.BomElement?.Internal_PN
    item.PCBSide = If(sComponent.PnpElement Is Nothing, "Not Available", CStr(IIf(sComponent.PnpElement.ISide = PCBLayer.Side.Both, "Both", IIf(sComponent.PnpElement.ISide = PCBLayer.Side.Top, "Top", IIf(sComponent.PnpElement.ISide = PCBLayer.Side.Bottom, "Bottom", "Not Available")))))
    ' Soldering technology is left blank whenever the part number is blank.
    item.SolderingTech = IIf(If(sComponent.BomElement?.ManufacturerPartNo?.Trim()?.Length, 0) = 0, "", sComponent.BomElement?.SolderingTech)
    item.WebUrl = sComponent.BomElement?.WebUrl
    item.ReferenceDesignator = sComponent.ReferenceDesignator
    With item
      ' An explicit PlaceComponent value decides placement. Without it, a pick-and-place entry
      ' with a non-empty reference designator means Place, and anything else means DNP.
      If sComponent.PlaceComponent Is Nothing Then
        If sComponent.PnpElement Is Nothing Then
          .DoPopulate = "DNP"
        Else
          .DoPopulate = IIf(sComponent.PnpElement?.ReferenceDesignator?.Length > 0, "Place", "DNP")
        End If
      Else
        .DoPopulate = IIf(sComponent.PlaceComponent, "Place", "DNP")
      End If
    End With
    Return item
  End Function

End Class
