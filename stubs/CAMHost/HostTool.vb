' STAND-IN for the host CAM program's automation object (the real one is a COM server of the
' host program, not available here). Every product's ToolClass derives from HostTool, and all of
' them share one in-memory host model: one running host per process.
Namespace CAMHost
    ''' <summary>The early-bound members of every product's Tool interface.</summary>
    Public Interface ITool
        Sub Minimize(state As Integer)
        Function GetProcessID() As Integer
    End Interface

    Public Class HostTool
        Implements ITool

        ''' <summary>Minimizes (1) or restores (0) the host's window; the stand-in has none.</summary>
        Public Sub Minimize(state As Integer) Implements ITool.Minimize
        End Sub

        ''' <summary>The host's process id: the add-on runs as the host's child.</summary>
        Public Function GetProcessID() As Integer Implements ITool.GetProcessID
            Return getppid()
        End Function

        Private Declare Function getppid Lib "libc" () As Integer
    End Class
End Namespace
