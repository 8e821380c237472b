''' <summary>
''' Starts a CAMMaster tool over COM and keeps its process reachable. If its window can no longer be
''' activated, the process is killed and its executable relaunched.
''' </summary>
Public Class LinkToCAMMaster
    Dim AC As New TeldeVan.COMConnect.AccessCAM
    Dim CAM As CAMMaster.ToolClass = Nothing
    Dim IsTrue As Integer = 1
    Dim IsFalse As Integer = 0
    Dim intCAMProcessID As Integer = 0

    Dim encoding As System.Text.Encoding = System.Text.Encoding.UTF8

    ''' <summary>
    ''' Stays 0 until StartCAM runs. After that it holds the ID the tool reported at start, never a
    ''' relaunched ID.
    ''' </summary>
    Public ReadOnly Property ProcessID() As Integer
        Get
            Return intCAMProcessID
        End Get
    End Property

    ' Method used to start CAM
    Friend Function StartCAM() As CAMMaster.ToolClass
        CAM = New CAMMaster.ToolClass()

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

        ' All errors from linking are swallowed, so StartCAM always returns a tool object.
        Try
            ' Try to link it up ...
            Dim LinkToCAMMaster As New LinkToCAMMaster
            ' LinkUp gives back the same ID only when the original window activated. A relaunched
            ' ID or -1 leads to a new tool object.
            If Not LinkToCAMMaster.LinkUp(intCAMProcessID) = intCAMProcessID Then
                ' We weren't able to link up so just return the CAM object
                AC = New TeldeVan.COMConnect.AccessCAM
                CAM = New CAMMaster.Tool
            End If

            ' Even if we link up above we still want to return the CAM object
        Catch ex As Exception

        End Try

        Return CAM

    End Function

    ''' <summary>
    ''' Returns the given ID if its window activates. Otherwise it returns the ID of a new copy of
    ''' the same executable, or -1 when killing or restarting failed.
    ''' </summary>
    Friend Function LinkUp(ByVal intDesiredCAMMasterID As Integer) As Integer

        Dim intSaveCAMMasterID As Integer = -1

        Try
            ' Try to link to the previous instance of CAMMaster ...
            AppActivate(intDesiredCAMMasterID)
            Return intDesiredCAMMasterID
        Catch ex As Exception
            ' The CAMMaster window no longer exists so lets create a new one and kill the old one.
            intSaveCAMMasterID = KillCAMMasterAndStartNew(intDesiredCAMMasterID)
        End Try

        ' A just-started process may not have a window yet, so this failure is ignored and the new
        ' ID is returned anyway.
        Try
            ' Try to re-link to the new instance of CAMMaster ...
            AppActivate(intSaveCAMMasterID)
        Catch ex As Exception

        End Try

        Return intSaveCAMMasterID

    End Function

    Private Function KillCAMMasterAndStartNew(ByVal intCAMID As Integer) As Integer

        Dim intSaveCAMMasterProcessID As Integer = -1

        Try

            ' Kill the instance of CAMMaster that was opened because it blew the darn doors off
            Using MyProcess As Process = Process.GetProcessById(intCAMID)
                ' The path is read before Kill because MainModule cannot be read once the process has
                ' exited.
                Dim sPath As String = MyProcess.MainModule.FileName
                MyProcess.Kill()

                'Start a new process using the name we just killed...
                Using NewProcess As Process = System.Diagnostics.Process.Start(sPath)
                    intSaveCAMMasterProcessID = NewProcess.Id
                End Using
            End Using

        Catch ex As Exception

        End Try

        ' Stays -1 if the lookup, reading the path, killing or starting raised an error.
        Return intSaveCAMMasterProcessID

    End Function


End Class
