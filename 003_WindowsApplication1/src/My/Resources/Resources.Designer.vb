Option Strict On
Option Explicit On


Namespace My.Resources
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '<summary>
        '  Returns the cached ResourceManager instance used by this class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("WindowsApplication1.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '<summary>
        '  Overrides the current thread's CurrentUICulture property for all
        '  resource lookups using this strongly typed resource class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property
        
        Friend ReadOnly Property Available_Update() As String
            Get
                Return ResourceManager.GetString("Available_Update", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Check_conn() As String
            Get
                Return ResourceManager.GetString("Check_conn", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Close() As String
            Get
                Return ResourceManager.GetString("Close", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Complete() As String
            Get
                Return ResourceManager.GetString("Complete", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Current_version() As String
            Get
                Return ResourceManager.GetString("Current_version", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property DLL_Version() As String
            Get
                Return ResourceManager.GetString("DLL_Version", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Fail() As String
            Get
                Return ResourceManager.GetString("Fail", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Like_to_reinstall() As String
            Get
                Return ResourceManager.GetString("Like_to_reinstall", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Like_to_update() As String
            Get
                Return ResourceManager.GetString("Like_to_update", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property No() As String
            Get
                Return ResourceManager.GetString("No", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property No_Comm() As String
            Get
                Return ResourceManager.GetString("No_Comm", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property No_Files() As String
            Get
                Return ResourceManager.GetString("No_Files", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updating() As String
            Get
                Return ResourceManager.GetString("Updating", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Updating_to() As String
            Get
                Return ResourceManager.GetString("Updating_to", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Yes() As String
            Get
                Return ResourceManager.GetString("Yes", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
