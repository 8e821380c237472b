''' <summary>
''' Attaches to the 64-bit ViewMateProfessional COM tool and keeps its window reachable. StartCAM
''' reads the tool's process ID, and a second instance's LinkUp either activates that process or
''' kills and restarts its executable, returning the old ID, the new one, or -1. Any ID change makes
''' StartCAM build new COM objects before returning the tool.
''' </summary>
Public Class LinkToViewMateProfessional64
    Private AC As New TeldeVan.COMConnect.AccessCAM
    Private CAM As New ViewMateProfessional64.ToolClass
    Private IsFalse As Integer = 0
    Private intCAMProcessID As Integer = 0

    Friend Function StartCAM() As ViewMateProfessional64.ToolClass
        CAM.Minimize(IsFalse)
        intCAMProcessID = CAM.GetProcessID()
        Try
            Dim link As New LinkToViewMateProfessional64
            Dim intLinkedProcessId As Integer = link.LinkUp(intCAMProcessID)
            ' Example: an ID of 4120 that can't be activated and relaunches as 5032 differs, so
            ' both objects are replaced.
            If intLinkedProcessId <> intCAMProcessID Then
                AC = New TeldeVan.COMConnect.AccessCAM
                CAM = New ViewMateProfessional64.ToolClass
            End If
        Catch ex As Exception

        End Try

        Return CAM
    End Function

    Friend Function LinkUp(intDesiredViewMateProfessionalID As Integer) As Integer
        Dim intProcessID As Integer = -1
        Try
            AppActivate(intDesiredViewMateProfessionalID)
            Return intDesiredViewMateProfessionalID
        Catch ex As Exception
            intProcessID = KillViewMateProfessionalAndStartNew(intDesiredViewMateProfessionalID)
        End Try
        Try
            AppActivate(intProcessID)
        Catch ex As Exception

        End Try

        Return intProcessID
    End Function
    Private Function KillViewMateProfessionalAndStartNew(intCAMID As Integer) As Integer
        Dim intProcessID As Integer = -1
        Try
            Dim p As Process = Process.GetProcessById(intCAMID)
            Dim cp As String = p.MainModule.FileName
            p.Kill()
            ' Blocks until the old process has fully exited, so the new launch does not overlap
            ' it.
            p.WaitForExit()
            Dim pStart As System.Diagnostics.Process = Process.Start(cp)
            intProcessID = pStart.Id
        Catch ex As Exception

        End Try
        Return intProcessID
    End Function
End Class
