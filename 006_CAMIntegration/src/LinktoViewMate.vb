''' <summary>
''' Starts a ViewMate tool over COM and relaunches its executable when its window cannot be
''' activated. Unlike the CAMMaster classes it exposes no ProcessID.
''' </summary>
Friend Class LinkToViewMate
    Dim AC As New TeldeVan.COMConnect.AccessCAM
    Dim CAM As ViewMate.ToolClass = Nothing
    Dim IsTrue As Integer = 1
    Dim IsFalse As Integer = 0
    Dim intCAMProcessID As Integer = 0

    Dim encoding As System.Text.Encoding = System.Text.Encoding.UTF8

    ' Method used to start CAM
    Friend Function StartCAM() As ViewMate.ToolClass
        CAM = New ViewMate.ToolClass()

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

        ' Linking errors are swallowed, so StartCAM always hands back a tool object.
        Try
            ' Try to link it up ...
            Dim LinkToViewMate As New LinkToViewMate
            ' Any ID other than the original, either a relaunch or -1, causes a new tool object to
            ' be created.
            If Not LinkToViewMate.LinkUp(intCAMProcessID) = intCAMProcessID Then
                ' We weren't able to link up so just return the CAM object
                AC = New TeldeVan.COMConnect.AccessCAM
                CAM = New ViewMate.Tool
            End If

            ' Even if we link up above we still want to return the CAM object
        Catch ex As Exception

        End Try

        Return CAM

    End Function

    ''' <summary>
    ''' Returns the input ID if its window activates, else the relaunched process ID, or -1 on
    ''' failure.
    ''' </summary>
    Friend Function LinkUp(ByVal intDesiredViewMateID As Integer) As Integer

        Dim intSaveViewMateID As Integer = -1

        Try
            ' Try to link to the previous instance of ViewMate ...
            AppActivate(intDesiredViewMateID)
            Return intDesiredViewMateID
        Catch ex As Exception
            ' The ViewMate window no longer exists so lets create a new one and kill the old one.
            intSaveViewMateID = KillViewMateAndStartNew(intDesiredViewMateID)
        End Try

        ' The relaunched process may not have a window yet, so this failure is ignored.
        Try
            ' Try to re-link to the new instance of ViewMate ...
            AppActivate(intSaveViewMateID)
        Catch ex As Exception

        End Try

        Return intSaveViewMateID

    End Function

    ''' <summary>
    ''' Returns -1 when the ID has no running process or killing or restarting failed.
    ''' </summary>
    Private Function KillViewMateAndStartNew(ByVal intCAMID As Integer) As Integer

        Dim intSaveViewMateProcessID As Integer = -1

        Try

            ' Kill the instance of ViewMate that was opened because it blew the darn doors off
            Dim MyProcess As Process = Process.GetProcessById(intCAMID)

            ' Taken before Kill, since MainModule cannot be read from an exited process.
            Dim sPath As String = MyProcess.MainModule.FileName
            MyProcess.Kill()

            'Start a new process using the name we just killed...
            intSaveViewMateProcessID = System.Diagnostics.Process.Start(sPath).Id

        Catch ex As Exception

        End Try

        ' Still -1 if any step inside the Try threw.
        Return intSaveViewMateProcessID

    End Function


End Class
