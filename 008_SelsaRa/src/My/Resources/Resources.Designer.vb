Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "18.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("SelsaRa.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend ReadOnly Property Footer_1() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Footer_1", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        Friend ReadOnly Property Icon_Edit() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Icon_Edit", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        Friend ReadOnly Property Icon_Interactive_Reporter() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Icon_Interactive_Reporter", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        Friend ReadOnly Property Icon_Lock() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Icon_Lock", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        Friend ReadOnly Property Icon_Report() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Icon_Report", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        Friend ReadOnly Property Icon_Resaturer_30_70() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Icon_Resaturer_30_70", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        Friend ReadOnly Property Icon_Resaturer_70_30() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Icon_Resaturer_70_30", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        Friend ReadOnly Property Icons_Back() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Icons_Back", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        Friend ReadOnly Property Icons_Configuration() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Icons_Configuration", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        Friend ReadOnly Property Icons_Export_PDF() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Icons_Export_PDF", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        Friend ReadOnly Property Icons_Export_XML() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Icons_Export_XML", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        Friend ReadOnly Property Icons_Recenter() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Icons_Recenter", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        Friend ReadOnly Property Icons_Reset() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Icons_Reset", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        Friend ReadOnly Property Icons_Restaurer() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Icons_Restaurer", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        Friend ReadOnly Property Icons_Save() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Icons_Save", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        Friend ReadOnly Property Icons_Save_As() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Icons_Save As", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        Friend ReadOnly Property Icons_Trash() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Icons_Trash", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        Friend ReadOnly Property Icons_Zoom_In() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Icons_Zoom_In", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        Friend ReadOnly Property Icons_Zoom_Out() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Icons_Zoom_Out", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        Friend ReadOnly Property Open_Interactive_Report() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Open_Interactive_Report", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
    End Module
End Namespace
