Public Class CAMFile
    ''' <summary>
    ''' Retrieve current directory path from CAM tool
    ''' </summary>
    Public Shared Function GetCurrentDirectory(o As CAMObject) As String
        Return o.CAM.CurrentDirectory.ToString()
    End Function

    ''' <summary>
    ''' Retrieve current job name.
    ''' </summary>
    Public Shared Function GetJobName(o As CAMObject) As String
        Return o.CAM.JobName.ToString()
    End Function

    ''' <summary>
    ''' Save current job to file.
    ''' </summary>
    Public Shared Sub SaveJob(ByVal o As CAMObject, ByVal fileName As String, ByVal updateCurrentDirectory As Boolean)
        If updateCurrentDirectory Then
            o.CAM.SaveJob(fileName)
        Else
            o.CAM.SaveJobData(fileName)
        End If
    End Sub

    ''' <summary>
    ''' Load existing archive into the CAM tool.
    ''' </summary>
    Public Shared Sub LoadJob(o As CAMObject, ByVal fileName As String)
        o.CAM.LoadJob(fileName)
    End Sub

    ''' <summary>
    ''' Export all layers to ODB file.
    ''' </summary>
    Public Shared Function ExportPackagesODB(ByVal o As CAMObject, ByVal fileName As String) As Boolean
        ' CBool turns any nonzero return code into True and zero into False.
        Return CBool(o.CAM.ExportOnODB(fileName))
    End Function

    ''' <summary>
    ''' Export a layer as a file.
    ''' </summary>
    Public Shared Sub ExportLayer(ByVal o As CAMObject, ByVal sourceLayer As Integer, ByVal fileName As String, ByVal fileType As String)
        ' A hidden layer is shown for the export and hidden again afterwards, so a layer that was
        ' already visible stays visible.
        Dim isVisible = Layer.IsVisible(o, sourceLayer)
        If Not isVisible Then Layer.SetVisibility(o, sourceLayer, True)

        o.CAM.Export(fileName, fileType, sourceLayer.ToString())

        If Not isVisible Then Layer.SetVisibility(o, sourceLayer, False)
    End Sub

    ''' <summary>
    ''' Save the layer(s) as archive file.
    ''' </summary>
    Public Shared Sub SaveLayer(o As CAMObject, ByVal fileName As String, ByVal layers As String)
        o.CAM.SaveLayers(fileName, layers)
    End Sub

    ''' <summary>
    ''' Append or import layer to another layer.
    ''' </summary>
    Public Shared Sub ImportLayer(ByVal o As CAMObject, ByVal destinationLayer As Integer, ByVal fileName As String, ByVal fileType As String, ByVal removeCurrentData As Boolean)
        ' The running mode is saved so it can be restored once the import finishes in background
        ' mode.
        Dim runMode = Display.GetRunningMode(o)
        Display.RunBackground(o)

        If removeCurrentData Then Layer.Delete(o, destinationLayer, False)
        Layer.SetCurrent(o, destinationLayer)

        o.CAM.AddToFileList("")

        o.CAM.AddToFileList(fileName)
        o.CAM.Import(fileType)

        Display.SetRunningMode(o, runMode)
    End Sub

    ''' <summary>
    ''' Import odb package into a work layer.
    ''' </summary>
    Public Shared Sub ImportJob(ByVal o As CAMObject, ByVal destinationLayer As Integer, ByVal fileName As String, ByVal removeCurrentData As Boolean)
        Dim runMode = Display.GetRunningMode(o)
        Display.RunBackground(o)

        If removeCurrentData Then Layer.Delete(o, destinationLayer, False)
        Layer.SetCurrent(o, destinationLayer)

        ' The CAM call receives destinationLayer minus one, so work layer 3 is passed as 2, while
        ' the other layer helpers take the number unchanged.
        o.CAM.ImportJob(fileName, destinationLayer - 1, 0, 0)

        Display.SetRunningMode(o, runMode)
    End Sub

    ''' <summary>
    ''' Import gerber file to the given work layer.
    ''' </summary>
    Public Shared Sub ImportGerberFile(o As CAMObject, filePath As String, workingLayer As Integer)
        ' Passes False for removeCurrentData, so the Gerber data is added to whatever the working
        ' layer already holds.
        ImportLayer(o, workingLayer, filePath, "Gerber", False)
    End Sub
End Class
