' STAND-IN for the host CAM program's automation object: the job, saved layers, exports and
' imports, all in the stand-in's own plain text format (HostModel.WriteFile / ReadFile).
Imports System.IO

Namespace CAMHost
    Partial Public Class HostTool

        Public ReadOnly Property CurrentDirectory As Object
            Get
                Return HostModel.CurrentDirectory
            End Get
        End Property

        Public ReadOnly Property JobName As Object
            Get
                Return HostModel.JobName
            End Get
        End Property

        Private Shared Function LoadedLayers() As List(Of Integer)
            Return Enumerable.Range(1, HostModel.HighestLoadedLayer()).Where(AddressOf HostModel.IsLoaded).ToList()
        End Function

        ''' <summary>Saves the job; it becomes the current job and its folder the current directory.</summary>
        Public Sub SaveJob(fileName As String)
            SaveJobData(fileName)
            SetJob(fileName)
        End Sub

        Public Sub SaveJobData(fileName As String)
            HostModel.WriteFile(fileName, "Job", LoadedLayers(), True)
        End Sub

        Private Shared Sub SetJob(fileName As String)
            HostModel.CurrentDirectory = Path.GetDirectoryName(Path.GetFullPath(fileName))
            HostModel.JobName = Path.GetFileNameWithoutExtension(fileName)
        End Sub

        ''' <summary>Replaces the job in the host with the one in the file.</summary>
        Public Sub LoadJob(fileName As String)
            Dim layers As Dictionary(Of Integer, HostLayer) = Nothing
            Dim elements = HostModel.ReadFile(fileName, "Job", layers)
            HostModel.Layers = layers
            HostModel.Elements = elements
            HostModel.Selected.Clear()
            HostModel.Marker = Nothing
            HostModel.Frame = Nothing
            HostModel.FrameVisible = False
            HostModel.CurrentLayer = 1
            SetJob(fileName)
        End Sub

        ''' <summary>Saves the listed layers ("20, 21") as layers 1, 2... of a job file.</summary>
        Public Sub SaveLayers(fileName As String, layerNumbers As String)
            Dim wanted = HostModel.ParseLayers(layerNumbers)
            wanted.ForEach(AddressOf HostModel.CheckLayer)
            HostModel.WriteFile(fileName, "Job", wanted)
        End Sub

        ''' <summary>Adds the layers of a job file as layers layerOffset + 1, + 2..., shifted by
        ''' (offsetX, offsetY) in display units.</summary>
        Public Sub ImportJob(fileName As String, layerOffset As Integer, offsetX As Integer, offsetY As Integer)
            Dim layers As Dictionary(Of Integer, HostLayer) = Nothing
            Dim elements = HostModel.ReadFile(fileName, "Job", layers)
            For Each kv In layers
                HostModel.Layers(layerOffset + kv.Key) = kv.Value
            Next
            For Each e In elements
                e.Layer += layerOffset
                e.Offset(HostModel.ToInch(offsetX, Nothing), HostModel.ToInch(offsetY, Nothing))
                HostModel.Elements.Add(e)
            Next
        End Sub

        ''' <summary>Exports every loaded layer; returns how many were written.</summary>
        Public Function ExportOnODB(fileName As String) As Integer
            Dim layers = LoadedLayers()
            If layers.Count = 0 Then Return 0
            HostModel.WriteFile(fileName, "ODB", layers)
            Return layers.Count
        End Function

        ''' <summary>Exports the visible ones of the listed layers as a file of the given type.</summary>
        Public Sub Export(fileName As String, fileType As String, layerNumbers As String)
            HostModel.WriteFile(fileName, fileType, HostModel.ParseLayers(layerNumbers).Where(AddressOf HostModel.IsVisible).ToList())
        End Sub

        ''' <summary>Adds a file to the import list; "" empties the list.</summary>
        Public Sub AddToFileList(fileName As String)
            If fileName = "" Then
                HostModel.FileList.Clear()
            Else
                HostModel.FileList.Add(fileName)
            End If
        End Sub

        ''' <summary>Reads every file of the import list, which must be of the given type, onto the
        ''' current layer; a layer without a name or extension takes the file's.</summary>
        Public Sub Import(fileType As String)
            Dim target = HostModel.GetLayer(HostModel.CurrentLayer)
            For Each f In HostModel.FileList
                Dim layers As Dictionary(Of Integer, HostLayer) = Nothing
                Dim elements = HostModel.ReadFile(f, fileType, layers)
                If target.Name = "" Then target.Name = Path.GetFileName(f)
                If target.Extension = "" Then target.Extension = Path.GetExtension(f).TrimStart("."c).ToUpperInvariant()
                For Each e In elements
                    e.Layer = HostModel.CurrentLayer
                    HostModel.Elements.Add(e)
                Next
            Next
        End Sub
    End Class
End Namespace
