Option Strict On
Option Explicit On

Namespace My.Resources

    '''<summary>
    '''  Classe de ressources fortement typée du projet (My Project\Resources.resx).
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("LorriNo.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property _48px_Crystal_Clear_app_error() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("_48px_Crystal_Clear_app_error"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
