Imports TeldeVan.COMConnect

''' <summary>
''' Shared wrappers over the COM tool in CAMObject.CAM. Each call acts on the application's current
''' document, selection, layer and dCode.
''' </summary>
Public Class Tool
    ' ************************************************************************************************************************************
    ' GET current dCode, not a single user in our system uses layer specific dCodes...

    Public Shared Function GetDCode(ByVal o As CAMObject) As Integer
        Return o.CAM.CurrentDCode()
    End Function

    ' ************************************************************************************************************************************
    ' SET current dCode, not a single user in our system uses layer specific dCodes...

    Public Shared Sub SetDCode(ByVal o As CAMObject, ByVal dCode As Integer)
        ' Changes the single global current dCode that later insert commands use. Nothing here
        ' restores the previous value.
        o.CAM.CurrentDCode = dCode
    End Sub

    ' ************************************************************************************************************************************
    ' Insert Pad

    'void InsertPadWithUnits([in, default("False")] long Mirrored, 
    'double X, double Y, [in, default("Inch")] BSTR Units);
    'Insert a pad with a CAMMaster currently available dCode at X, Y

    Public Shared Sub InsertPad(ByVal o As CAMObject, ByVal dCode As Integer, ByVal X As Double, ByVal Y As Double, ByVal OffsetX As Double, ByVal OffsetY As Double, ByVal Units As String)
        ' Trying something new, explicitly setting the dCode then using default units parameter...
        ' Done to get Data Type 4, Insert Generic Pad from Padmaster working. The instance of generic pads
        ' Originally passed "Units" as Mils instead of Inch. It may be wise to change everything to default to
        ' inches. Otherwise, if departments decide to compile or use Padmaster with Mils defined, this will 
        ' reproduce the same bug.
        Tool.SetDCode(o, dCode)
        ' Try to use the InsertPadWithUnit command to honor units else just use InsertPad command ...
        Try
            ' X subtracts its offset while Y adds it. For example, X=1.0, Y=1.0 with offsets 0.2
            ' and 0.2 places the pad at 0.8, 1.2. Any exception here, not only a missing method,
            ' falls back to InsertPad, which takes no Units.
            o.CAM.InsertPadWithUnits(False, X - OffsetX, Y + OffsetY, Units)
        Catch ex As Exception
            ' Ok we assume that WithUnits variant is not available so use the original without Units ...
            o.CAM.InsertPad(False, X - OffsetX, Y + OffsetY)
        End Try

    End Sub

    ' ************************************************************************************************************************************
    ' Insert Text
    Public Shared Sub InsertText(ByVal o As CAMObject, ByVal text As String, ByVal dCode As Integer, ByVal textHeight As Double, ByVal mirrored As Boolean)
        ' Several special startup settings to deal with ...
        Selection.Clear(o)

        ' Set the current dCode so we get the right font
        o.CAM.DCodeShapeAndAngle(dCode) = "F, ID=10000, Polarity=Auto"

        ' Set text properties - this seems bizarre but it's important we always call this so the 
        ' subsequent InsertText operation uses the dCode we pass to it...
        Dim strSettings As String = String.Format("Height={0}, Font=DMPL, AspectRatio=1, Angle=0, Mirrored={1}, CharSpacing=0, LineSpacing=0", textHeight.ToString(System.Globalization.CultureInfo.InvariantCulture), IIf(mirrored, "True", "False"))
        ' Height is formatted with InvariantCulture, so 0.05 is sent as "0.05" and not "0,05" on
        ' comma-decimal locales.
        o.CAM.SetTextParameters(strSettings)

        ' Perform the InsertText
        o.CAM.InsertText(text, dCode, True)
    End Sub

    ' ************************************************************************************************************************************
    ' Copy Select Items, Polygon, pad, text, etc

    Public Shared Sub CopySelected(ByVal o As CAMObject, ByVal deltaX As Double, ByVal deltaY As Double, ByVal Units As String)
        ' This guys sends the data to CopySelectedWithUnits() in COMConnect.AccessCAM.vb
        Try
            ' The fallback passes the same deltas without Units, so they are read in the tool's
            ' default units. Only a missing method triggers it; any other error is raised.
            o.CAM.CopySelectedWithUnits(deltaX, deltaY, Units)
        Catch ex As MissingMemberException
            'If o.CAM.CopySelected() pass with Default Units as Inch...
            o.CAM.CopySelected(deltaX, deltaY)
        End Try
    End Sub

    ' ************************************************************************************************************************************
    ' Move Select Items, Polygon, pad, text, etc

    Public Shared Sub MoveSelected(ByVal o As CAMObject, ByVal deltaX As Double, ByVal deltaY As Double, ByVal Units As String)
        ' This guys sends the data to MoveSelectedWithUnits() in COMConnect.AccessCAM.vb
        Try
            ' As in CopySelected, only a missing method falls back; it drops Units and applies the
            ' same numbers in the tool's default units.
            o.CAM.MoveSelectedWithUnits(deltaX, deltaY, Units)
        Catch ex As MissingMemberException
            'If o.CAM.MoveSelected() pass with Default Units as Inch...
            o.CAM.MoveSelected(deltaX, deltaY)
        End Try
    End Sub

    ' ************************************************************************************************************************************
    ' Remove Unused Packages

    'void RemoveUnusedPackages();
    'Remove all unused footprints

    Public Shared Sub RemoveUnusedPackages(ByVal o As CAMObject)
        o.CAM.RemoveUnusedPackages()
    End Sub

    ' ************************************************************************************************************************************
    ' Get One Footprint Convert to Component

    'long ConvertOneFootprintToComponent([in] BSTR refdes);
    'Convert one footprint to a CAMMaster component footprint with refdes

    Public Shared Function ConvertOneFootprintToComponent(ByVal o As CAMObject, ByVal refdes As String) As Boolean
        ' The COM result is a long converted to Boolean: zero gives False, any other value gives
        ' True.
        Return o.CAM.ConvertOneFootprintToComponent(refdes)
    End Function

    ' ************************************************************************************************************************************
    ' Hide Marker

    Public Shared Sub HideMarker(ByVal o As CAMObject)
        ' IsMarkerVisible compares against this exact "Off" string, so both must keep the same
        ' spelling.
        o.CAM.Marker = "Off"
    End Sub

    ' ************************************************************************************************************************************
    ' Show Marker

    'void SetMarkerWithUnits(BSTR XandY, [in, default("Inch")] BSTR Units);
    'Set the Marker to specific location where XandY is "x, y", 
    'Units is none or "Inch" / "CM" / "Micron" / "Mil"

    Public Shared Sub ShowMarker(ByVal o As CAMObject, ByVal x As String, ByVal y As String, ByVal Units As String)
        ' This guys sends the data to SetMarkerWithUnits() in COMConnect.AccessCAM.vb
        Try
            ' The tool takes both coordinates as one "x, y" string. x and y are joined as given,
            ' with no parsing or formatting.
            o.CAM.SetMarkerWithUnits(x & ", " & y, Units)
        Catch ex As Exception
            'If o.CAM.SetMarkerWithUnits() passed with Default Units as Inch...
            o.CAM.Marker = x & ", " & y
        End Try
    End Sub

    ' ************************************************************************************************************************************
    ' Get Marker

    'BSTR GetMarkerWithUnits([in, default("Inch")] BSTR Units);
    'Get the Marker location, "x, y", depending on Units none or "Inch" / "CM" / "Micron" / "Mil"

    Public Shared Function GetMarker(ByVal o As CAMObject, ByVal Units As String) As String
        ' This guys sends the data to GetMarkerWithUnits() in COMConnect.AccessCAM.vb
        Try
            ' The fallback answers in the tool's default units and ignores Units, and the caller
            ' cannot tell which path answered.
            Return o.CAM.GetMarkerWithUnits(Units)
        Catch ex As Exception
            ' Get the marker without Units from the current document
            Return o.CAM.Marker
        End Try
    End Function

    ' ************************************************************************************************************************************
    ' Determine if marker is visible / has been set

    Public Shared Function IsMarkerVisible(ByVal o As CAMObject) As Boolean
        ' Determine if the marker is visible / has been set at all in our current document
        Return If(o.CAM.Marker = "Off", False, True)
    End Function

    ' ************************************************************************************************************************************
    ' Replicate Select

    'void ReplicateSelected(long destinationLayer)
    'In "Layer Edit Mode", copy selected items to a layer x,y where the selected items are also kept on their original layer
    'Before executing this command it is expected that the  user has selected one or more items 
    'using the SelectFilter() command for example
    'User specifies the target layer

    Public Shared Sub ReplicateSelected(ByVal o As CAMObject, ByVal destinationLayer As Integer)
        o.CAM.ReplicateSelected(destinationLayer)
    End Sub

    ' ************************************************************************************************************************************
    ' Transfer Select

    'void TransferSelected(long destinationLayer)
    'In "Layer Edit Mode", this command will move  selected items from the current lower number to the user 
    'specified  higher layer number
    'It is expected that the  user has selected one or more items using the SelectFilter() command for example
    'Once this command is executed the selected item is automatically deselected. If replication is needed instead of a 
    'transfer use the ReplicateSelected() command instead
    'Important:
    'If a filter was added using the AddFilterSet() command it will AUTOMATICALLY be removed from the current term set.
    'User specifies the higher layer number as the target layer

    Public Shared Sub TransferSelected(ByVal o As CAMObject, ByVal destinationLayer As Integer)
        o.CAM.TransferSelected(destinationLayer)
    End Sub

    ' ************************************************************************************************************************************
    ' Insert poligon on Frame

    'void InsertFrameSizedPolygon()
    'Insert a Feature Chracter polygon in the size of the Frame extents to the active layer.
    'The polygon dCode is taken from the current DCode as specified by the current feature character.

    Public Shared Sub InsertPoligonOnFrame(ByVal o As CAMObject)
        o.CAM.InsertFrameSizedPolygon()
    End Sub

    ' ************************************************************************************************************************************
    ' Drag Crosshair

    'void CrosshairDragged(BOOL Drag)') [propput]

    'When set to True, the crosshair will be dragged instead of stopped on grids when the crosshair is moved in repsonse
    'to arrow key presses (or SHIFT with arrow keys for 10x speed)
    'The axis is determined by the initial movement.
    'If set to False, the crosshair is stopped when it encounters a grid as it scrolls to track the crosshair.

    Public Shared Sub DragCrosshair(ByVal o As CAMObject, ByVal drag As Boolean)
        o.CAM.CrosshairDragged = drag
    End Sub

    'long CountActive()

    'Returns the number of active elements in a layer after a selection has been made. This command works exactly like the menu item
    'Action-> Info -> Count All Elements but returns the data to the host
    'Note:  This command relies on the do only selected logic. If automatic or No Action has been selected, setting this
    '       value will be ignored and the menu setting will be used. (See Do Only Selected).'

    Public Shared Function CountActiveElements(ByVal o As CAMObject) As Integer
        Return o.CAM.CountActive()
    End Function

    'long BuildCustomFromFrame (BSTR ReplaceDCode?)
    'Available when working with footprints
    'Builds a custom pad from the current frame on the footprint layer
    'Custom pad has as origin the center of the frame
    'If ReplaceDCode is True, the custom pad replaces the currently active dCode (if standardized), 
    'saves the footprint, and calls CancelUserOperation to get out of the footprint builder and 
    'deletes the drawn frame. User undo steps available unless this step is the first one in the build. 
    'If ReplaceDCode is False, a new custom pad is created with a new dCode at the end of the dCode table, 
    'saves the footprint, and calls CancelUserOperation to get out of the footprint builder and 
    'deletes the drawn frame. User undo steps are available unless this step is the first one in the build. 
    'Note: If ReplaceDCode is False and a new custom pad is being created, it is recommended that 
    'BeginUndoGroup and EndUndoGroup 0(zero) arguments be used by the script
    'to group the build into one undo command. Set the current dCode before calling this function if 
    'ReplaceDCode is False. New custom pad will be inserted in the same polarity as the current dCode. 

    Public Shared Function BuildCustomPadFromFrame(ByVal o As CAMObject, ByVal dCode As Integer) As Boolean
        ' dCode becomes the current dCode and ReplaceDCode is False, so a new custom pad is made.
        ' The long result becomes Boolean, with nonzero meaning True.
        Tool.SetDCode(o, dCode)
        Return o.CAM.BuildCustomFromFrame(False)
    End Function

    ' ************************************************************************************************************************************
    ' Cancel User Operations

    'void CancelUserOperation();
    'Call this with the do in background option and when no progress dialogs are up to
    'immediately stop the current command or operator button click.

    Public Shared Sub CancelUserOperation(ByVal o As CAMObject)
        o.CAM.CancelUserOperation()
    End Sub

    ' ************************************************************************************************************************************
    ' Convert Selected to One Pad

    'void ConvertSelectedToOnePad();
    'Convert the selected element to one pad at each location

    Public Shared Sub ConvertSelectedToOnePad(ByVal o As CAMObject)
        o.CAM.ConvertSelectedToOnePad()
    End Sub

    ' ************************************************************************************************************************************
    'Insert Trace

    Public Shared Sub InsertTrace(ByVal o As CAMObject, ByVal fromCursor As Boolean, ByVal x1 As String, ByVal y1 As String, ByVal dx As String, ByVal dy As String)
        ' Coordinates are forwarded as strings, so number formatting and units are left to the
        ' caller.
        o.CAM.InsertTrace(fromCursor, x1, y1, dx, dy)
    End Sub

End Class
