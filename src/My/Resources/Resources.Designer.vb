Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"),  _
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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("VelreRio.Resources", GetType(Resources).Assembly)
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
        
        Friend ReadOnly Property carikart() As String
            Get
                Return ResourceManager.GetString("carikart", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CLRNUMS() As String
            Get
                Return ResourceManager.GetString("CLRNUMS", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property databasetablo2() As String
            Get
                Return ResourceManager.GetString("databasetablo2", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property gunsonutablo() As String
            Get
                Return ResourceManager.GetString("gunsonutablo", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property kampanya() As String
            Get
                Return ResourceManager.GetString("kampanya", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property logsql() As String
            Get
                Return ResourceManager.GetString("logsql", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property malzemefiyat() As String
            Get
                Return ResourceManager.GetString("malzemefiyat", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property okctablo() As String
            Get
                Return ResourceManager.GetString("okctablo", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property puantablo() As String
            Get
                Return ResourceManager.GetString("puantablo", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property sonfiyattablo() As String
            Get
                Return ResourceManager.GetString("sonfiyattablo", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property usertable() As String
            Get
                Return ResourceManager.GetString("usertable", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property vadesql() As String
            Get
                Return ResourceManager.GetString("vadesql", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
