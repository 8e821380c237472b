' Strongly typed access to Resources.resx: the icons as SVG bytes.
Namespace My.Resources
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("CustomWidgets.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Icons_Edit As Byte()
            Get
                Return CType(ResourceManager.GetObject("Icons_Edit"), Byte())
            End Get
        End Property

        Friend ReadOnly Property Icons_Delete As Byte()
            Get
                Return CType(ResourceManager.GetObject("Icons_Delete"), Byte())
            End Get
        End Property

        Friend ReadOnly Property Icons_Import_View As Byte()
            Get
                Return CType(ResourceManager.GetObject("Icons_Import_View"), Byte())
            End Get
        End Property

        Friend ReadOnly Property Icons_New_View As Byte()
            Get
                Return CType(ResourceManager.GetObject("Icons_New_View"), Byte())
            End Get
        End Property

        Friend ReadOnly Property Icons_Share_Export As Byte()
            Get
                Return CType(ResourceManager.GetObject("Icons_Share_Export"), Byte())
            End Get
        End Property
    End Module
End Namespace
