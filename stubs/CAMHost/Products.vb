' STAND-IN for the host products' interop types: for each product an interface Tool whose
' coclass is ToolClass (so that New X.Tool gives a ToolClass), all over one HostTool model.
Imports System.Runtime.InteropServices

Namespace ViewMate
    <ComImport, Guid("AEB9EF94-5897-485B-B00F-70A119D79977"), CoClass(GetType(ToolClass))>
    Public Interface Tool : Inherits CAMHost.ITool : End Interface
    ''' <summary>
    ''' Unlike an interop coclass, this ToolClass carries no ComImport, so New Tool builds a managed
    ''' HostTool in process instead of activating a registered COM server; the same holds in every
    ''' product namespace below.
    ''' </summary>
    Public Class ToolClass : Inherits CAMHost.HostTool : Implements Tool : End Class
End Namespace

Namespace ViewMatePro
    <ComImport, Guid("843BEE33-BC74-45C7-8672-AFE648ECB597"), CoClass(GetType(ToolClass))>
    Public Interface Tool : Inherits CAMHost.ITool : End Interface
    Public Class ToolClass : Inherits CAMHost.HostTool : Implements Tool : End Class
End Namespace

Namespace ViewMateDeluxe
    <ComImport, Guid("537460EF-FE5C-4C5D-9EB2-942DD2D65A0D"), CoClass(GetType(ToolClass))>
    Public Interface Tool : Inherits CAMHost.ITool : End Interface
    Public Class ToolClass : Inherits CAMHost.HostTool : Implements Tool : End Class
End Namespace

Namespace ViewMateProfessional
    <ComImport, Guid("BA9BF7AF-0365-43CC-9F28-20D360170D5A"), CoClass(GetType(ToolClass))>
    Public Interface Tool : Inherits CAMHost.ITool : End Interface
    Public Class ToolClass : Inherits CAMHost.HostTool : Implements Tool : End Class
End Namespace

Namespace ViewMateProfessional64
    <ComImport, Guid("95A6DDF7-A5D6-43E0-86A0-0376F9CFAAFD"), CoClass(GetType(ToolClass))>
    Public Interface Tool : Inherits CAMHost.ITool : End Interface
    Public Class ToolClass : Inherits CAMHost.HostTool : Implements Tool : End Class
End Namespace

Namespace CAMMasterDesigner
    <ComImport, Guid("86C89928-80B2-462B-822B-4F51C215076A"), CoClass(GetType(ToolClass))>
    Public Interface Tool : Inherits CAMHost.ITool : End Interface
    Public Class ToolClass : Inherits CAMHost.HostTool : Implements Tool : End Class
End Namespace

Namespace CAMMaster
    <ComImport, Guid("0D429290-AAC8-457F-9344-5E296D5FBE25"), CoClass(GetType(ToolClass))>
    Public Interface Tool : Inherits CAMHost.ITool : End Interface
    Public Class ToolClass : Inherits CAMHost.HostTool : Implements Tool : End Class
End Namespace

Namespace CAMMaster64
    <ComImport, Guid("4FA28172-7B11-4626-865A-673434C08F3F"), CoClass(GetType(ToolClass))>
    Public Interface Tool : Inherits CAMHost.ITool : End Interface
    Public Class ToolClass : Inherits CAMHost.HostTool : Implements Tool : End Class
End Namespace

Namespace TeldeVan.COMConnect
    ''' <summary>Stand-in for the host's COM connector; the add-ons only construct it.</summary>
    Public Class AccessCAM
    End Class
End Namespace
