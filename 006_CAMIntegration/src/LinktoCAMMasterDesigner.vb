''' <summary>
''' Starts a CAMMasterDesigner tool over COM and relaunches its executable when the window can no
''' longer be activated.
''' </summary>
Public Class LinkToCAMMasterDesigner
    Dim AC As New TeldeVan.COMConnect.AccessCAM
    Dim CAM As CAMMasterDesigner.ToolClass = Nothing
    Dim IsTrue As Integer = 1
    Dim IsFalse As Integer = 0
    Dim intCAMProcessID As Integer = 0

    Dim encoding As System.Text.Encoding = System.Text.Encoding.UTF8

    ''' <summary>
    ''' Holds 0 until StartCAM runs, then the process ID the tool reported at start.
    ''' </summary>
    Public ReadOnly Property ProcessID() As Integer
        Get
            Return intCAMProcessID
        End Get
    End Property

    ' Method used to start CAM
    Friend Function StartCAM() As CAMMasterDesigner.ToolClass
        CAM = New CAMMasterDesigner.ToolClass()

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

        ' Exceptions from linking are swallowed so a tool object is always returned.
        Try
            ' Try to link it up ...
            Dim LinkToCAMMaster As New LinkToCAMMaster
            ' Linking goes through LinkToCAMMaster.LinkUp, which activates, kills or relaunches by
            ' process ID. Any result other than the original ID creates a fresh tool object.
            If Not LinkToCAMMaster.LinkUp(intCAMProcessID) = intCAMProcessID Then
                ' We weren't able to link up so just return the CAM object
                AC = New TeldeVan.COMConnect.AccessCAM
                CAM = New CAMMasterDesigner.ToolClass
            End If

            ' Even if we link up above we still want to return the CAM object
        Catch ex As Exception

        End Try

        Return CAM

    End Function

    ''' <summary>
    ''' Returns the input ID if its window activates. Otherwise it returns the ID of the relaunched
    ''' executable, or -1 if that failed.
    ''' </summary>
    Friend Function LinkUp(ByVal intDesiredCAMMasterID As Integer) As Integer

        Dim intSaveCAMMasterID As Integer = -1

        Try
            ' Try to link to the previous instance of CAMMasterDesigner ...
            AppActivate(intDesiredCAMMasterID)
            Return intDesiredCAMMasterID
        Catch ex As Exception
            ' The CAMMasterDesigner window no longer exists so lets create a new one and kill the old one.
            intSaveCAMMasterID = KillCAMMasterDesignerAndStartNew(intDesiredCAMMasterID)
        End Try

        ' A freshly started process may lack a window, so this error is ignored and the new ID is
        ' still returned.
        Try
            ' Try to re-link to the new instance of CAMMasterDesigner ...
            AppActivate(intSaveCAMMasterID)
        Catch ex As Exception

        End Try

        Return intSaveCAMMasterID

    End Function

    Private Function KillCAMMasterDesignerAndStartNew(ByVal intCAMID As Integer) As Integer

        Dim intSaveCAMMasterProcessID As Integer = -1

        Try

            ' Kill the instance of CAMMasterDesigner that was opened because it blew the darn doors off
            Dim MyProcess As Process = Process.GetProcessById(intCAMID)

            ' Must be read before Kill, because MainModule is unavailable after the process exits.
            Dim sPath As String = MyProcess.MainModule.FileName
            MyProcess.Kill()

            'Start a new process using the name we just killed...
            intSaveCAMMasterProcessID = System.Diagnostics.Process.Start(sPath).Id

        Catch ex As Exception

        End Try

        ' Remains -1 when any step of reading, killing or starting threw.
        Return intSaveCAMMasterProcessID

    End Function


End Class
