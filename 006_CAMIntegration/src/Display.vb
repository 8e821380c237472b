' Host members called here (late-bound on o.CAM, as in Layer and Selection): Units (get/set String),
' RunningMode (get/set String), SetFrameWithUnits(String "x1, y1, x2, y2", String) / SetFrame(String),
' FrameVisible (get/set Boolean), PolygonsVisible and TracesVisible (set Boolean),
' ZoomOnRegionWithUnits(Double x4, String) / ZoomOnRegion(Double x4), ZoomAll(Boolean), Zoom (get/set
' String), GetViewCenterWithUnits(String) / ViewCenter (get/set String "x, y"),
' SetViewCenterWithUnits(String "x, y", String).

''' <summary>
''' Shared wrappers over the host's view: units, running mode, frame, polygon and trace visibility,
''' zoom and view centre. Each *WithUnits call falls back to the older variant, which works in the
''' display units.
''' </summary>
Public Class Display

    ''' <summary>
    ''' The display units: "inch", "mil", "mm" or "cm".
    ''' </summary>
    Public Shared Function Units(o As CAMObject) As String
        Return o.CAM.Units
    End Function

    Public Shared Sub SetUnits(o As CAMObject, Units As String)
        o.CAM.Units = Units
    End Sub

    Public Shared Function GetRunningMode(o As CAMObject) As String
        Return o.CAM.RunningMode
    End Function

    Public Shared Sub SetRunningMode(o As CAMObject, mode As String)
        o.CAM.RunningMode = mode
    End Sub

    ''' <summary>
    ''' Runs the following commands in background, with no progress dialogs.
    ''' </summary>
    Public Shared Sub RunBackground(o As CAMObject)
        SetRunningMode(o, "Background")
    End Sub

    ''' <summary>
    ''' Draws the frame with corners (x1, y1) and (x2, y2); the frame becomes visible.
    ''' </summary>
    Public Shared Sub DrawFrame(o As CAMObject, x1 As Double, y1 As Double, x2 As Double, y2 As Double, Units As String)
        Dim corners As String = String.Join(", ", {x1, y1, x2, y2}.Select(Function(v) v.ToString(System.Globalization.CultureInfo.InvariantCulture)))
        Try
            o.CAM.SetFrameWithUnits(corners, Units)
        Catch ex As Exception
            o.CAM.SetFrame(corners)
        End Try
    End Sub

    Public Shared Function IsFrameVisible(o As CAMObject) As Boolean
        Return o.CAM.FrameVisible
    End Function

    Public Shared Sub SetFrameVisibility(o As CAMObject, visible As Boolean)
        o.CAM.FrameVisible = visible
    End Sub

    Public Shared Sub SetPolygonsVisibility(o As CAMObject, visible As Boolean)
        o.CAM.PolygonsVisible = visible
    End Sub

    Public Shared Sub SetTracesVisibility(o As CAMObject, visible As Boolean)
        o.CAM.TracesVisible = visible
    End Sub

    Public Shared Sub ZoomOnRegion(o As CAMObject, x1 As Double, y1 As Double, x2 As Double, y2 As Double, Units As String)
        Try
            o.CAM.ZoomOnRegionWithUnits(x1, y1, x2, y2, Units)
        Catch ex As Exception
            o.CAM.ZoomOnRegion(x1, y1, x2, y2)
        End Try
    End Sub

    ''' <summary>
    ''' Zooms to the data of all layers, or of the visible ones only.
    ''' </summary>
    Public Shared Sub ZoomAll(o As CAMObject, onlyVisibleLayers As Boolean)
        o.CAM.ZoomAll(onlyVisibleLayers)
    End Sub

    ''' <summary>
    ''' The zoom factor as the host writes it (invariant).
    ''' </summary>
    Public Shared Function GetZoom(o As CAMObject) As String
        Return CStr(o.CAM.Zoom)
    End Function

    Public Shared Sub SetZoom(o As CAMObject, zoom As String)
        o.CAM.Zoom = zoom
    End Sub

    ''' <summary>
    ''' The view centre as {x, y}.
    ''' </summary>
    Public Shared Function GetViewCenter(o As CAMObject, Units As String) As String()
        Dim center As String
        Try
            center = o.CAM.GetViewCenterWithUnits(Units)
        Catch ex As Exception
            center = o.CAM.ViewCenter
        End Try
        Return center.Split(","c).Select(Function(s) s.Trim()).ToArray()
    End Function

    Public Shared Sub SetViewCenter(o As CAMObject, x As String, y As String, Units As String)
        SetViewCenter(o, x & ", " & y, Units)
    End Sub

    ''' <summary>
    ''' Centres the view on "x, y".
    ''' </summary>
    Public Shared Sub SetViewCenter(o As CAMObject, center As String, Units As String)
        Try
            o.CAM.SetViewCenterWithUnits(center, Units)
        Catch ex As Exception
            o.CAM.ViewCenter = center
        End Try
    End Sub
End Class
