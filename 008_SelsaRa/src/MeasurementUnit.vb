''' <summary>
''' Converts lengths between inch, mil, cm and mm, which are identified by their lowercase names,
''' and parses those names into the Units enum. TryParseToUnits matches a name against the enum
''' member strings. ConvertMeasurementValue multiplies or divides by a fixed factor for each pair of
''' units. DFMUnitFormats gives each unit name a .NET numeric format string for display.
''' </summary>
Public Module MeasurementUnit

    ''' <summary>
    ''' The keys match the unit names the converter uses. "F2" and "F4" are fixed-point formats with
    ''' two and four decimals, so mil values show two decimals and the other units show four.
    ''' </summary>
    Public DFMUnitFormats As New Dictionary(Of String, String) From {
        {"inch", "F4"},
        {"mil", "F2"},
        {"cm", "F4"},
        {"mm", "F4"}
    }

#Region " Parse "

    Public Function TryParseToUnits(ByVal name As String,
                                        ByRef enumValue As Units) As Boolean


        ' Matching is exact and case-sensitive, so "MM" or " mm" returns False. On False,
        ' enumValue keeps whatever value the caller passed in.
        Select Case name
            Case Units.mm.ToString
                enumValue = Units.mm
                Return True
            Case Units.mil.ToString
                enumValue = Units.mil
                Return True
            Case Units.inch.ToString
                enumValue = Units.inch
                Return True
            Case Units.cm.ToString
                enumValue = Units.cm
                Return True
            Case Else
                Return False
        End Select

    End Function

#End Region


#Region " Convert "

    Function ConvertMeasurementValue(originUnits As Units, ByVal strNewUnits As String, dblValueToConvert As Double) As Double
        Return ConvertMeasurementValue(originUnits.ToString, strNewUnits, dblValueToConvert)
    End Function

    ''' <summary>
    ''' An unknown origin or target name falls through every case, as does a target equal to the
    ''' origin, and the input comes back unchanged. Example: origin "inch", target "mm" and value 2
    ''' give 2 * 25.4 = 50.8.
    ''' </summary>
    Function ConvertMeasurementValue(originUnits As String, ByVal strNewUnits As String, dblValueToConvert As Double) As Double

        ' Variables
        Dim dblValueConvert As Double = dblValueToConvert


        ' Conversion
        Select Case originUnits.ToString
            Case "inch"
                Select Case strNewUnits
                    Case "inch"
                    Case "mil"
                        dblValueConvert = dblValueConvert * 1000
                    Case "mm"
                        dblValueConvert = dblValueConvert * 25.4
                    Case "cm"
                        dblValueConvert = dblValueConvert * 2.54
                End Select

            Case "mil"
                Select Case strNewUnits
                    Case "inch"
                        dblValueConvert = dblValueConvert / 1000
                    Case "mil"
                    Case "mm"
                        dblValueConvert = dblValueConvert * 0.0254
                    Case "cm"
                        dblValueConvert = dblValueConvert * 0.00254
                End Select

            Case "mm"
                Select Case strNewUnits
                    Case "inch"
                        dblValueConvert = dblValueConvert / 25.4
                    Case "mil"
                        ' This divides by 0.0254 mm per mil, so 1 mm gives about 39.37 mil.
                        dblValueConvert = dblValueConvert / 0.0254
                    Case "mm"
                    Case "cm"
                        dblValueConvert = dblValueConvert / 10
                End Select
            Case "cm"
                Select Case strNewUnits
                    Case "inch"
                        dblValueConvert = dblValueConvert / 2.54
                    Case "mil"
                        dblValueConvert = dblValueConvert / 0.00254
                    Case "mm"
                        dblValueConvert = dblValueConvert * 10
                    Case "cm"
                End Select
        End Select

        Return dblValueConvert

    End Function

#End Region

End Module
