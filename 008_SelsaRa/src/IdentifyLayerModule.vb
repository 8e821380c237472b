''' <summary>
''' Converts between board-layer enum values and their short text codes, and parses enum member
''' names back into values. GetLayerKeys holds the value-to-codes table, and GetLayerType reads only
''' its first entry. TryParseToLayerNames works on member names, not on those codes. The methods
''' share no state, so they can be called in any order.
''' </summary>
Public Module IdentifyLayerModule


    ''' <summary>
    ''' For values that fall to Case Else, the empty array makes index 0 throw
    ''' IndexOutOfRangeException.
    ''' </summary>
    Public Function GetLayerType(enumValue As LayerNames) As String
        ' Worked example: TopCopper selects {"CPU", "GTL"} in GetLayerKeys, and index 0 yields
        ' "CPU"; the second code is never reachable through this method.
        Return GetLayerKeys(enumValue)(0)
    End Function

    ''' <summary>
    ''' The first entry is the primary code that GetLayerType returns, so order matters. Copper,
    ''' mask, paste and silk layers carry a second code. Unlisted values get an empty array, never
    ''' Nothing.
    ''' </summary>
    Public Function GetLayerKeys(enumValue As LayerNames) As String()

        ' Each Return builds a fresh array literal, so a caller can change the returned array
        ' without changing what later calls return.
        Select Case enumValue

            ' In every two-code pair, the first code ends in "U" for top layers and "L" for bottom
            ' layers. The second code starts with "GT" for top and "GB" for bottom.
            Case LayerNames.TopSilkScreen
                Return {
                     "SKU",
                     "GTO"
                }
            Case LayerNames.TopSolderPaste
                Return {
                    "SPU",
                    "GTP"
            }

            Case LayerNames.TopSolderMask
                Return {
                    "MSU",
                    "GTS"
            }

            Case LayerNames.TopCopper
                Return {
                    "CPU",
                    "GTL"
            }

            Case LayerNames.BottomSilkScreen
                Return {
                    "SKL",
                    "GBO"
            }

            Case LayerNames.BottomSolderPaste
                Return {
                    "SPL",
                    "GBP"
            }

            Case LayerNames.BottomSolderMask
                Return {
                    "MSL",
                    "GBS"
            }

            Case LayerNames.BottomCopper
                Return {
                    "CPL",
                    "GBL"
            }

            ' From here on, each layer has a single code, so index 0 is valid but index 1 would
            ' throw. Callers that expect a second code must check Length first.
            Case LayerNames.BoardOutline
                Return {
                    "BOL"
                }

            Case LayerNames.PlatedDrills
                Return {
                    "PTH"
                }

            Case LayerNames.NonPlatedDrills
                Return {
                    "NTH"
                }

            Case LayerNames.PlatedInternalRouts
                Return {
                     "RPI"
                }

            Case LayerNames.NonPlatedInternalRouts
                Return {
                     "RNI"
                }

            ' The stencil codes follow the same "U"/"L" ending as the top and bottom pairs above.
            Case LayerNames.BottomStencil
                Return {
                     "STL"
                }

            Case LayerNames.TopStencil
                Return {
                     "STU"
                }

            ' This branch is reached by any LayerNames value not listed above, including integers
            ' cast to LayerNames that name no member.
            Case Else
                Return {}
        End Select

    End Function

    ''' <summary>
    ''' Matches only exact, case-sensitive member names; numeric strings are rejected, unlike
    ''' [Enum].TryParse. On False, enumValue is left unchanged. A Nothing name matches no case and
    ''' returns False. Every new layer must be added here and in GetLayerKeys.
    ''' </summary>
    Public Function TryParseToLayerNames(name As String,
                                         ByRef enumValue As LayerNames) As Boolean


        ' The Case expressions are evaluated in order until one matches, calling ToString on each
        ' enum member along the way. A name late in the list, such as "TopStencil", is compared
        ' against every earlier member name first.
        Select Case name
            ' Each Case compares against the enum's own ToString text. Renaming an enum member
            ' therefore renames the string this method accepts, with no other edit here.
            Case LayerNames.TopSilkScreen.ToString
                enumValue = LayerNames.TopSilkScreen
                Return True
            Case LayerNames.TopSolderPaste.ToString
                enumValue = LayerNames.TopSolderPaste
                Return True
            Case LayerNames.TopSolderMask.ToString
                enumValue = LayerNames.TopSolderMask
                Return True
            Case LayerNames.TopCopper.ToString
                enumValue = LayerNames.TopCopper
                Return True
            Case LayerNames.BottomSilkScreen.ToString
                enumValue = LayerNames.BottomSilkScreen
                Return True
            Case LayerNames.BottomSolderPaste.ToString
                enumValue = LayerNames.BottomSolderPaste
                Return True
            Case LayerNames.BottomSolderMask.ToString
                enumValue = LayerNames.BottomSolderMask
                Return True
            Case LayerNames.BottomCopper.ToString
                enumValue = LayerNames.BottomCopper
                Return True
            Case LayerNames.BoardOutline.ToString
                enumValue = LayerNames.BoardOutline
                Return True
            Case LayerNames.PlatedDrills.ToString
                enumValue = LayerNames.PlatedDrills
                Return True
            Case LayerNames.NonPlatedDrills.ToString
                enumValue = LayerNames.NonPlatedDrills
                Return True
            Case LayerNames.PlatedInternalRouts.ToString
                enumValue = LayerNames.PlatedInternalRouts
                Return True
            Case LayerNames.NonPlatedInternalRouts.ToString
                enumValue = LayerNames.NonPlatedInternalRouts
                Return True
            Case LayerNames.BottomStencil.ToString
                enumValue = LayerNames.BottomStencil
                Return True
            Case LayerNames.TopStencil.ToString
                enumValue = LayerNames.TopStencil
                Return True
            ' Layer codes such as "GTL" or "CPU" also land here, because only member names like
            ' "TopCopper" are matched.
            Case Else
                Return False
        End Select
    End Function
End Module
