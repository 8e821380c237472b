''' <summary>
''' Links to the ViewMatePro COM tool, first trying to bring its process forward and otherwise
''' replacing that process with a fresh launch of the same executable. StartCAM gets the process ID
''' from the tool and hands it to LinkUp on another instance of this class. If LinkUp returns any
''' other ID, StartCAM discards its AccessCAM and tool objects and creates new ones. Failures never
''' surface to the caller.
''' </summary>
Friend Class LinkToViewMatePRO
    Private AC As New TeldeVan.COMConnect.AccessCAM
    Private CAM As New ViewMatePro.ToolClass
    Private IsTrue As Integer = 1
    Private IsFalse As Integer = 0
    Private intCAMProcessID As Integer = 0
    Private encoding As System.Text.Encoding = System.Text.Encoding.UTF8


    Public ReadOnly Property ProcessID As Integer
        Get
            Return intCAMProcessID
        End Get
    End Property

    Friend Function StartCAM() As ViewMatePro.ToolClass
        CAM.Minimize(IsFalse)
        intCAMProcessID = CAM.GetProcessID()
        Try

            Dim link As New LinkToViewMatePRO
            Dim intLinkedProcessId As Integer = link.LinkUp(intCAMProcessID)
            If intLinkedProcessId <> intCAMProcessID Then
                AC = New TeldeVan.COMConnect.AccessCAM
                CAM = New ViewMatePro.ToolClass
            End If
        Catch ex As Exception

        End Try
        Return CAM
    End Function

    Friend Function LinkUp(intDesiredViewMatePROID As Integer) As Integer
        Dim intProcessID As Integer = -1
        Try
            AppActivate(intDesiredViewMatePROID)
            Return intDesiredViewMatePROID
        Catch ex As Exception
            intProcessID = KillViewMatePROAndStartNew(intDesiredViewMatePROID)
        End Try
        Try
            AppActivate(intProcessID)
        Catch ex As Exception

        End Try

        ' Gives the relaunched ID even when activating it failed, or -1 when the relaunch failed.
        Return intProcessID
    End Function
    Private Function KillViewMatePROAndStartNew(intCAMID As Integer) As Integer
        Dim intProcessID As Integer = -1
        Try
            Dim p As Process = Process.GetProcessById(intCAMID)
            ' The executable path is read before Kill, while the process still exists.
            Dim cp As String = p.MainModule.FileName
            p.Kill()
            Dim pStart As System.Diagnostics.Process = Process.Start(cp)
            intProcessID = pStart.Id

        Catch ex As Exception

        End Try
        ' Stays -1 when the old process is missing, its path can't be read, or the start fails.
        Return intProcessID
    End Function
End Class
