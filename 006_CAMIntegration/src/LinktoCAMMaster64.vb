''' <summary>
''' Same start, relink and relaunch logic as LinkToCAMMaster, but typed for the CAMMaster64 tool.
''' </summary>
Public Class LinkToCAMMaster64
    Dim AC As New TeldeVan.COMConnect.AccessCAM
    Dim CAM As CAMMaster64.ToolClass = Nothing
    Dim IsTrue As Integer = 1
    Dim IsFalse As Integer = 0
    Dim intCAMProcessID As Integer = 0

    Dim encoding As System.Text.Encoding = System.Text.Encoding.UTF8

    ''' <summary>
    ''' Stays 0 until StartCAM runs. After that it holds the first ID reported by the tool, not the
    ''' ID of any relaunched process.
    ''' </summary>
    Public ReadOnly Property ProcessID() As Integer
        Get
            Return intCAMProcessID
        End Get
    End Property

    ' Method used to start CAM
    Friend Function StartCAM() As CAMMaster64.ToolClass
        CAM = New CAMMaster64.ToolClass()

        '    /// --------------------------------------------------------------
        '    /// Minimize(long iBoolean) - Minimize and hide CAM application from user
        '    /// To display the application again set Minimize(IsTrue) = 1
        '    /// To hide the application again set Minimize(IsTrue) = 0
        '    /// The default is Minimize(IsFalse) 
        '    /// --------------------------------------------------------------
        CAM.Minimize(IsFalse)

        '    /// --------------------------------------------------------------
        '    /// GetProcessID() - returns the win32 processID of the CAM window
        '    /// --------------------------------------------------------------
        intCAMProcessID = CAM.GetProcessID()

        ' Any exception from linking is swallowed here, so a tool object is always returned.
        Try
            ' Try to link it up ...
            Dim LinkToCAMMaster64 As New LinkToCAMMaster64
            ' A result different from the original ID, either a relaunched ID or -1, means the
            ' original window was lost.
            If Not LinkToCAMMaster64.LinkUp(intCAMProcessID) = intCAMProcessID Then
                ' We weren't able to link up so just return the CAM object
                AC = New TeldeVan.COMConnect.AccessCAM
                CAM = New CAMMaster64.Tool
            End If

            ' Even if we link up above we still want to return the CAM object
        Catch ex As Exception

        End Try

        Return CAM

    End Function

    ''' <summary>
    ''' Returns the input ID when its window activates, or the ID of a relaunched copy. Returns -1
    ''' if the kill or restart failed.
    ''' </summary>
    Friend Function LinkUp(ByVal intDesiredCAMMaster64ID As Integer) As Integer

        Dim intSaveCAMMaster64ID As Integer = -1

        Try
            ' Try to link to the previous instance of CAMMaster64 ...
            AppActivate(intDesiredCAMMaster64ID)
            Return intDesiredCAMMaster64ID
        Catch ex As Exception
            ' The CAMMaster64 window no longer exists so lets create a new one and kill the old one.
            intSaveCAMMaster64ID = KillCAMMaster64AndStartNew(intDesiredCAMMaster64ID)
        End Try

        ' The new process may not show a window yet, so an activation failure here does not change
        ' the returned ID.
        Try
            ' Try to re-link to the new instance of CAMMaster64 ...
            AppActivate(intSaveCAMMaster64ID)
        Catch ex As Exception

        End Try

        Return intSaveCAMMaster64ID

    End Function

    ''' <summary>
    ''' Returns -1 when the ID has no running process or killing or restarting failed.
    ''' </summary>
    Private Function KillCAMMaster64AndStartNew(ByVal intCAMID As Integer) As Integer

        Dim intSaveCAMMaster64ProcessID As Integer = -1

        Try

            ' Kill the instance of CAMMaster64 that was opened because it blew the darn doors off
            Dim MyProcess As Process = Process.GetProcessById(intCAMID)

            ' Read before Kill, since an exited process no longer exposes MainModule.
            Dim sPath As String = MyProcess.MainModule.FileName
            MyProcess.Kill()

            'Start a new process using the name we just killed...
            intSaveCAMMaster64ProcessID = System.Diagnostics.Process.Start(sPath).Id

        Catch ex As Exception

        End Try

        Return intSaveCAMMaster64ProcessID

    End Function


End Class
