Option Strict On
Option Explicit On


Namespace My.Resources
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class Resource1
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        Friend Sub New()
            MyBase.New()
        End Sub
        
        '<summary>
        '  Returns the cached ResourceManager instance used by this class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("DWM_01_Updater.Resource1", GetType(Resource1).Assembly)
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
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend Shared ReadOnly Property Channel_Plan_CE33_38__V2_100825A() As String
            Get
                Return ResourceManager.GetString("Channel_Plan_CE33_38__V2_100825A", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Channel_Plan_CE42_48__V2_100517A() As String
            Get
                Return ResourceManager.GetString("Channel_Plan_CE42_48__V2_100517A", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Channel_Plan_CE51_57__V2_100825A() As String
            Get
                Return ResourceManager.GetString("Channel_Plan_CE51_57__V2_100825A", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Channel_Plan_CE62_67__V2_091120A() As String
            Get
                Return ResourceManager.GetString("Channel_Plan_CE62_67__V2_091120A", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Channel_Plan_J_1234B__V2_091211A() As String
            Get
                Return ResourceManager.GetString("Channel_Plan_J_1234B__V2_091211A", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Channel_Plan_JB__V2_091120A() As String
            Get
                Return ResourceManager.GetString("Channel_Plan_JB__V2_091120A", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Channel_Plan_U14_25__V2_111103A() As String
            Get
                Return ResourceManager.GetString("Channel_Plan_U14_25__V2_111103A", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Channel_Plan_U30_41__V2_111103A() As String
            Get
                Return ResourceManager.GetString("Channel_Plan_U30_41__V2_111103A", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Channel_Plan_U42_51__V2_110928A() As String
            Get
                Return ResourceManager.GetString("Channel_Plan_U42_51__V2_110928A", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DWM_01_CPU_V1_21_120528B() As String
            Get
                Return ResourceManager.GetString("DWM_01_CPU_V1_21_120528B", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DWT_B01_RM_111130A() As String
            Get
                Return ResourceManager.GetString("DWT_B01_RM_111130A", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
