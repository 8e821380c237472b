' Backing state for the smart-view form, seeded from an optional existing item and exposed to WPF
' bindings through INotifyPropertyChanged. Commands fill PreviewImage from a primary-screen
' capture or a chosen image file. SaveCommand copies the current fields into a new SmartViewItem,
' stores it in ResultItem and raises SaveCompleted for the hosting view. CancelCommand has no
' effect inside the model.
Imports System.Windows.Media.Imaging
Imports CustomWidgets.SmartViewDropList.Commands
Imports System.Drawing.Imaging
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows

Public Class SmartViewFormModel
    Implements INotifyPropertyChanged
    Public Event SaveCompleted(sender As Object, e As SmartViewItem)

    Public Property ResultItem As SmartViewItem

    Dim _previewImage As BitmapImage
    Public Property PreviewImage As BitmapImage
        Get
            Return _previewImage
        End Get
        Set(value As BitmapImage)
            _previewImage = value
            OnPropertyChanged("PreviewImage")
        End Set
    End Property

    Dim _hash As String
    ''' <summary>
    ''' Only carried from an existing item through to the saved result; unlike the other setters it
    ''' raises no PropertyChanged.
    ''' </summary>
    Public Property Hash As String
        Get
            Return _hash
        End Get
        Set(value As String)
            _hash = value
        End Set
    End Property

    Dim _name As String
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
            OnPropertyChanged("Name")
        End Set
    End Property

    Dim _description As String
    Public Property Description As String
        Get
            Return _description
        End Get
        Set(value As String)
            _description = value
            OnPropertyChanged("Description")
        End Set
    End Property

    Dim _isGlobal As Boolean
    Public Property IsGlobal As Boolean
        Get
            Return _isGlobal
        End Get
        Set(value As Boolean)
            _isGlobal = value
            OnPropertyChanged("IsGlobal")
        End Set
    End Property

    ''' <summary>
    ''' Each command wraps a private handler that ignores its command parameter.
    ''' </summary>
    Public Property TakeScreenshotCommand As ActionCommand = New ActionCommand(AddressOf TakeScreenshot, Nothing)

    Public Property UploadImageCommand As ActionCommand = New ActionCommand(AddressOf UploadImage, Nothing)

    Public Property SaveCommand As ActionCommand = New ActionCommand(AddressOf Save, Nothing)

    Public Property CancelCommand As ActionCommand = New ActionCommand(AddressOf Cancel, Nothing)

    Public Sub New(Optional existingItem As SmartViewItem = Nothing)
        ' With no existing item, every field keeps its default (Nothing, or False for IsGlobal).
        If existingItem IsNot Nothing Then
            Hash = existingItem.Hash
            Name = existingItem.Name
            Description = existingItem.Description
            IsGlobal = existingItem.IsGlobal
            PreviewImage = existingItem.Image
        End If
    End Sub

    Private Sub TakeScreenshot(obj As Object)
        Try
            ' Captures the primary screen only, from its top-left corner, at its size in pixels.
            Using bitmap As New Bitmap(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width, System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height)
                Using g As Graphics = Graphics.FromImage(bitmap)
                    g.CopyFromScreen(0, 0, 0, 0, bitmap.Size)
                End Using

                Using memory As New IO.MemoryStream()
                    bitmap.Save(memory, ImageFormat.Png)
                    ' Saving leaves the stream positioned at its end, so it is rewound or the
                    ' decoder would read nothing.
                    memory.Seek(0, IO.SeekOrigin.Begin)
                    Dim bitmapImage As New BitmapImage()
                    bitmapImage.BeginInit()
                    ' OnLoad decodes the whole stream during EndInit, so the image stays usable
                    ' after the Using block disposes the MemoryStream.
                    bitmapImage.CacheOption = BitmapCacheOption.OnLoad
                    bitmapImage.StreamSource = memory
                    bitmapImage.EndInit()
                    PreviewImage = bitmapImage
                End Using
            End Using
        Catch ex As Exception
            ' On any failure PreviewImage is left unchanged and only a message is shown.
            MessageBox.Show("Error al tomar captura de pantalla: " & ex.Message)
        End Try
    End Sub

    Private Sub UploadImage(obj As Object)
        Dim dlg As New Microsoft.Win32.OpenFileDialog
        dlg.Filter = "Image Files|*.jpg;*.jpeg;*.png;*.bmp"
        dlg.Title = "Seleccionar una imagen"

        ' ShowDialog returns a nullable Boolean; a False or Nothing result leaves the current
        ' preview as it is.
        If dlg.ShowDialog() Then
            PreviewImage = New BitmapImage(New Uri(dlg.FileName))
        End If
    End Sub

    Private Sub Save(obj As Object)
        ' A fresh item is built on every save, so editing after a save does not alter earlier
        ' results; TypeEnabled keeps its default False.
        ResultItem = New SmartViewItem With {
            .Hash = Hash,
            .Name = Name,
            .Description = Description,
            .IsGlobal = IsGlobal,
            .Image = PreviewImage
        }
        RaiseEvent SaveCompleted(Me, ResultItem)
    End Sub

    Private Sub Cancel(obj As Object)
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        ' The name must match the bound property exactly for the view to refresh.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
