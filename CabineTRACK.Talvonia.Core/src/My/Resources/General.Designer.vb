Option Strict On
Option Explicit On

Namespace My.Resources

    '''<summary>General texts.</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module General

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("General", GetType(General).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property SYSTEM_NAME() As String
            Get
                Return ResourceManager.GetString("SYSTEM_NAME")
            End Get
        End Property

    End Module
End Namespace
