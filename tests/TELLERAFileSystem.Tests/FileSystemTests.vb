Imports System.Collections.ObjectModel
Imports TELLERAFileSystem
Imports Xunit

Public Class FileSystemTests

    ''' <summary>
    ''' Invariant culture keeps "0.5" from becoming "0,5" on machines with a comma decimal
    ''' separator.
    ''' </summary>
    Private Shared Function Loc(x As Decimal, y As Decimal, Optional layer As Integer = 1) As PCBElementLocation
        Return New PCBElementLocation With {.X = x.ToString(Globalization.CultureInfo.InvariantCulture), .Y = y.ToString(Globalization.CultureInfo.InvariantCulture), .LayerNumber = layer}
    End Function

    ''' <summary>
    ''' The side is passed as given, so the tests can feed the forms T, Top, Bottom and Both.
    ''' </summary>
    Private Shared Function Part(refDes As String, x As String, y As String, side As String) As SmartComponent
        Dim pnp As New PnPData With {.ReferenceDesignator = refDes, .LocationX = x, .LocationY = y, .Side = side, .Orientation = "0"}
        Return New SmartComponent With {.ReferenceDesignator = refDes, .PnpElement = pnp}
    End Function

    ' J11: values read from BOM and PnP files are cleaned as they are set.
    <Fact>
    Public Sub BomAndPnPValuesAreCleaned()
        ' " 12,5 " is trimmed and its comma becomes a dot, "abc" falls to "0", and "90,123456789"
        ' is rounded to 8 decimals as "90.12345679".
        Dim pnp As New PnPData With {.LocationX = " 12,5 ", .LocationY = "abc", .Orientation = "90,123456789", .Side = "t"}
        Assert.Equal("12.5", pnp.LocationX)
        Assert.Equal(12.5, pnp.D_LocationX)
        Assert.Equal("0", pnp.LocationY)
        Assert.Equal("90.12345679", pnp.Orientation)
        Assert.Equal(PCBLayer.Side.Top, CType(pnp.ISide, PCBLayer.Side))
        ' "BOTTOM side" and "B" both normalise to "Bottom".
        pnp.Side = "BOTTOM side"
        Assert.Equal("Bottom", pnp.Side)
        Assert.Equal(PCBLayer.Side.Bottom, CType(pnp.ISide, PCBLayer.Side))
        pnp.Side = "B"
        Assert.Equal("Bottom", pnp.Side)

        ' " 3 " gives 3 and "1,5" gives 1.5; the text "many" later gives a quantity of 0.
        Dim bom As New BOMData With {.Quantity = " 3 ", .Width = "1,5"}
        Assert.Equal(3, bom.Quantity_Number)
        Assert.Equal(1.5, bom.D_Width)
        bom.Quantity = "many"
        Assert.Equal(0, bom.Quantity_Number)

        Dim copy As New PnPData With {.ReferenceDesignator = "R9"}
        ' Everything but the reference designator is taken from pnp, so R9 keeps its name and
        ' gains the location "12.5".
        copy.CopyDataButRefDes(pnp)
        Assert.Equal("R9", copy.ReferenceDesignator)
        Assert.Equal("12.5", copy.LocationX)
    End Sub

    ' J12: a three-pad board repeated as a panel of 2 rows and 3 columns, pitch 10 x 20.
    <Fact>
    Public Sub PanelGridIsDetected()
        ' The pattern is copied at x offsets 0, 10 and 20 and y offsets 0 and 20, giving 18 points
        ' in 2 rows and 3 columns.
        Dim pattern = {Loc(0, 0), Loc(1, 0), Loc(0.5D, 1)}
        Dim points As New List(Of PCBElementLocation)
        For r = 0 To 1
            For c = 0 To 2
                points.AddRange(pattern.Select(Function(p) Loc(p.Decimal_X + c * 10, p.Decimal_Y + r * 20)))
            Next
        Next
        Dim grid = PCBGrid.AnalyzeGridAuto(points)
        Assert.Equal(2, grid.Rows)
        Assert.Equal(3, grid.Cols)
        Assert.Equal(10.0, grid.OffsetX)
        Assert.Equal(20.0, grid.OffsetY)
        Assert.Equal(3, grid.MasterCell.Centers.Count)
        ' Cell row 1, column 2 starts at 2 × 10 = 20 in x and 1 × 20 = 20 in y, since the
        ' pattern's lowest corner is (0, 0).
        Assert.Equal(20D, grid.Cells(1, 2).BoundingBox.X)
        Assert.Equal(20D, grid.Cells(1, 2).BoundingBox.Y)
    End Sub

    <Fact>
    Public Sub PanelGridNeedsARepeatedPattern()
        ' A single copy of the pattern and an empty list both give Nothing.
        Assert.Null(PCBGrid.AnalyzeGridAuto(New List(Of PCBElementLocation) From {Loc(0, 0), Loc(1, 0), Loc(0.5D, 1)}))
        Assert.Null(PCBGrid.AnalyzeGridAuto(New List(Of PCBElementLocation)))
    End Sub

    ' J13: the placements of two-pad parts, shifted by (2, 1) from their pads, are calibrated.
    <Fact>
    Public Sub PnPIsCalibratedOntoPads()
        Dim pnp As New List(Of PnPData)
        Dim pads As New List(Of PCBElementLocation)
        Dim centres = {(0D, 0D), (3D, 0D), (0D, 4D), (3D, 4D)}
        For i = 0 To centres.Length - 1
            Dim c = centres(i)
            pnp.Add(New PnPData With {.ReferenceDesignator = "R" & (i + 1), .LocationX = c.Item1.ToString(), .LocationY = c.Item2.ToString(), .Orientation = "0"})
            ' Each part's two pads sit 0.5 either side of its centre plus (2, 1), so the midpoint
            ' of the pads is off the placement by exactly (2, 1).
            pads.Add(Loc(c.Item1 + 2 - 0.5D, c.Item2 + 1))
            pads.Add(Loc(c.Item1 + 2 + 0.5D, c.Item2 + 1))
        Next
        Dim match = PCBGrid.CalibratePnPLocations(pads, pnp)
        Assert.Equal(2D, match.Offset.OffsetX)
        Assert.Equal(1D, match.Offset.OffsetY)
        ' With only one pad there is nothing to calibrate against, and Nothing comes back.
        Assert.Null(PCBGrid.CalibratePnPLocations(pads.Take(1).ToList(), pnp))
    End Sub

    ' J14: a selected pad that two parts claim is found, and the closer part keeps it.
    <Fact>
    Public Sub PadConflictsAreFoundAndResolved()
        ' shared1 at (1, 0) is a pad of R1, and R2 has its own pad object at the same point.
        Dim shared1 As New PCBElement With {.centerX = "1", .centerY = "0", .layer = 1, .dCode = "D10"}
        Dim a = Part("R1", "0", "0", "T")
        Dim b = Part("R2", "3", "0", "T")
        a.Locations.Add(Loc(0, 0))
        b.Locations.Add(Loc(3, 0))
        a.Pads.Add(New List(Of PCBElement) From {New PCBElement With {.centerX = "-1", .centerY = "0", .layer = 1}, shared1})
        b.Pads.Add(New List(Of PCBElement) From {New PCBElement With {.centerX = "1", .centerY = "0", .layer = 1}, New PCBElement With {.centerX = "4", .centerY = "0", .layer = 1}})
        Dim parts As New Dictionary(Of String, SmartComponent) From {{"R1", a}, {"R2", b}}

        ' (1, 0) is claimed by both parts and (9, 9) by neither. The owners are sorted because the
        ' test fixes no order.
        Dim conflicts = Utility.FindPadConflicts(New List(Of PCBElementLocation) From {Loc(1, 0), Loc(9, 9)}, parts)
        Assert.Equal({"R1", "R2"}, conflicts.Select(Function(m) m.OwnerComponent.ReferenceDesignator).OrderBy(Function(s) s))
        ' R1 at (0, 0) is 1 away from the pad and R2 at (3, 0) is 2 away, so R1 keeps it.
        Assert.Same(a, Utility.FindBestMatch(a, b, Loc(1, 0), 0.5, 0.5))

        ' R2's pad at (1, 0) is removed although it is a different object from shared1, leaving
        ' only the pad at 4. Only R2 is reported changed.
        Dim changed = Utility.RemovePadConflictsByIndex(New Dictionary(Of String, SmartComponent) From {{"R2", b}}, shared1)
        Assert.Equal({b}, changed)
        Assert.Equal({"4"}, b.Pads(0).Select(Function(p) p.centerX))
    End Sub

    ' J15: reference-designator ranges, centre text, units and hash.
    <Fact>
    Public Sub TextHelpers()
        ' "R1-R3" expands to R1, R2 and R3, while a range with no end ("U7-") is kept as written.
        Assert.Equal({"R1", "R2", "R3", "C5", "U7-"}, Utility.GetIndividualRefDes("R1-R3, C5, U7-"))
        ' A descending range is not expanded.
        Assert.Equal({"X9-X2"}, Utility.GetIndividualRefDes("X9-X2"))
        Assert.Empty(Utility.GetIndividualRefDes(Nothing))

        ' Each line reads as layer, x, y. "junk" is skipped, but three fields with a bad number
        ' throw FormatException.
        Dim centres = Utility.ParseCenterElementLocation("3 1.23456 -2" & vbCrLf & "junk" & vbCrLf & "4 0.5 7.25")
        Assert.Equal(2, centres.Count)
        ' 1.23456 is rounded to four places (1.2346) and then written with 8 decimals.
        Assert.Equal("1.23460000", centres(0).X)
        Assert.Equal(-2D, centres(0).Decimal_Y)
        Assert.Equal(4, centres(1).LayerNumber)
        Assert.Throws(Of FormatException)(Function() Utility.ParseCenterElementLocation("1 abc 2"))

        Assert.Equal(50.8, Utility.MeasurementUnit_ConvertValue(2, "inch", "mm"), 6)
        Assert.Equal(2.0, Utility.MeasurementUnit_ConvertValue(2000, "mil", "inch"), 6)
        ' An unknown unit gives the value back unchanged.
        Assert.Equal(7.0, Utility.MeasurementUnit_ConvertValue(7, "inch", "furlong"))
        ' The hash is the SHA-256 of "abc" as upper-case hex.
        Assert.Equal("BA7816BF8F01CFEA414140DE5DAE2223B00361A396177A9CB410FF61F20015AD", Utility.ComputeSha256Hash("abc"))
    End Sub

    ' J16: smart-view filters build the visible rows; a 3D block merges its parts' states.
    <Fact>
    Public Sub SmartViewFiltersBuildTheRows()
        Dim r1 = Part("R1", "0", "0", "Top")
        r1.BomElement.ManufacturerPartNo = "RC0603"
        r1.BomElement.Description = "10k resistor"
        Dim r2 = Part("R2", "1", "0", "Bottom")
        r2.PlaceComponent = False
        Dim c1 = Part("C1", "2", "0", "Top")
        c1.IsCAMComponent = True
        Dim parts As New Dictionary(Of String, SmartComponent) From {{"R1", r1}, {"R2", r2}, {"C1", c1}}
        Dim area As New WorkingAreaState
        ' The "R1-R2" row is one block whose parts sit on Top and Bottom, so it shows as "R1, R2"
        ' on side "Both" with a count of 2.
        area.ListComponents.Add(New PCBDataItem With {.ReferenceDesignator = "R1-R2"})
        area.ListComponents.Add(New PCBDataItem With {.ReferenceDesignator = "C1"})

        SmartView.ApplySmartViewFilters(New Dictionary(Of String, String), area, parts)
        Assert.Equal({"R1, R2", "C1"}, area.VisibleComponents.Select(Function(i) i.ReferenceDesignator))
        Dim block = area.VisibleComponents(0)
        Assert.Equal(("Both", "All", 2), (block.PCBSide, block.DoPopulate, block.ComponentCount))
        Assert.Equal("NO PART NUMBER", area.VisibleComponents(1).ManufacturerPartNumber)

        ' "10K" matches R1's "10k resistor" whatever the case. Only R1 is shown, not its block.
        SmartView.ApplySmartViewFilters(New Dictionary(Of String, String) From {{"searchText", "10K"}}, area, parts)
        Assert.Equal({"R1"}, area.VisibleComponents.Select(Function(i) i.ReferenceDesignator))
        SmartView.ApplySmartViewFilters(New Dictionary(Of String, String) From {{"dnp", "DNP"}}, area, parts)
        Assert.Equal({"R2"}, area.VisibleComponents.Select(Function(i) i.ReferenceDesignator))
        ' C1 is the only CAM component and has no part number, so it alone passes both filters.
        SmartView.ApplySmartViewFilters(New Dictionary(Of String, String) From {{"identified", "Yes"}, {"op_partno", "Unknown"}}, area, parts)
        Assert.Equal({"C1"}, area.VisibleComponents.Select(Function(i) i.ReferenceDesignator))
        SmartView.ApplySmartViewFilters(New Dictionary(Of String, String) From {{"side", "-1"}}, area, parts)
        Assert.Equal({"R2"}, area.VisibleComponents.Select(Function(i) i.ReferenceDesignator))
        r1.BomElement.Specs = {New BOMPartSpecs With {.name = "Package", .value = "0603"}}
        r2.BomElement.Specs = {New BOMPartSpecs With {.name = "Package", .value = "0805"}}
        c1.BomElement.Specs = {}
        ' The leading space in " 0603" still matches R1's package.
        SmartView.ApplySmartViewFilters(New Dictionary(Of String, String) From {{"package", " 0603"}}, area, parts)
        Assert.Equal({"R1"}, area.VisibleComponents.Select(Function(i) i.ReferenceDesignator))
        ' A part with no BOM data is left out by a spec filter and counts as unknown soldering.
        c1.BomElement = Nothing
        SmartView.ApplySmartViewFilters(New Dictionary(Of String, String) From {{"package", "0603"}}, area, parts)
        Assert.Equal({"R1"}, area.VisibleComponents.Select(Function(i) i.ReferenceDesignator))
        SmartView.ApplySmartViewFilters(New Dictionary(Of String, String) From {{"soldering", "SMD, Unknown"}}, area, parts)
        Assert.Equal({"R1, R2", "C1"}, area.VisibleComponents.Select(Function(i) i.ReferenceDesignator))
        ' A single part after a 3D block keeps its own side rules.
        parts.Add("D1", Part("D1", "3", "0", "Both"))
        area.ListComponents.Add(New PCBDataItem With {.ReferenceDesignator = "D1"})
        ' With side 3 the R1-R2 block is left out, while C1 (Top) and D1 (Both) are shown.
        SmartView.ApplySmartViewFilters(New Dictionary(Of String, String) From {{"side", "3"}}, area, parts)
        Assert.Equal({"C1", "D1"}, area.VisibleComponents.Select(Function(i) i.ReferenceDesignator))

        ' The sort key orders the numbers by value, so R2 comes before R10, and C1 sorts before
        ' both.
        Dim rows = {"R10", "R2", "C1"}.Select(Function(s) New PCBDataItem With {.ReferenceDesignator = s}).OrderBy(Function(i) i.ReferenceDesignatorSortKey)
        Assert.Equal({"C1", "R2", "R10"}, rows.Select(Function(i) i.ReferenceDesignator))
    End Sub

    ' J16: a view's layer template sets colour and visibility on the working area's layers.
    <Fact>
    Public Sub LayerTemplateIsApplied()
        Dim area As New WorkingAreaState
        area.LayerList.Add(New LayerStruct With {.TypeName = "Top", .Number = 1, .Color = 1, .Visibility = True})
        ' The template's colour 5 and hidden state replace those of the area's "Top" layer 1.
        SmartView.LoadLayerState(area, New List(Of LayerStruct) From {New LayerStruct With {.TypeName = "Top", .Number = 1, .Color = 5, .Visibility = False}})
        Assert.Equal((5, False), (area.LayerList(0).Color, area.LayerList(0).Visibility))
    End Sub

    ' J17: a working-area clone is deep: changing it leaves the source as it was.
    <Fact>
    Public Sub WorkingAreaCloneIsDeep()
        Dim area As New WorkingAreaState With {.Center = "1, 2", .ZoomLevel = 0.12345678}
        area.LayerList.Add(New LayerStruct With {.Name = "TOP", .Color = 3})
        area.VisibleComponents.Add(New PCBDataItem With {.ReferenceDesignator = "R1", .ComponentCount = 1})
        Dim copy = area.Clone()
        copy.LayerList(0).Color = 9
        copy.VisibleComponents(0).ReferenceDesignator = "R2"
        ' The zoom level is rounded to six decimals in the copy: 0.12345678 becomes 0.123457.
        Assert.Equal(("1, 2", 0.123457), (copy.Center, copy.ZoomLevel))
        Assert.Equal(3, area.LayerList(0).Color)
        Assert.Equal("R1", area.VisibleComponents(0).ReferenceDesignator)
        ' ComponentCount is carried into the copy along with the rest of the row.
        Assert.Equal(1, copy.VisibleComponents(0).ComponentCount)
    End Sub
End Class
