Option Strict On
Option Explicit On


Namespace My.Resources
    
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("TombRaider8AutoSaver.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property
        
        Friend ReadOnly Property LaraCroft() As Global.System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("LaraCroft"), Global.System.Drawing.Icon)
            End Get
        End Property
    End Module
End Namespace
