Option Strict On
Option Explicit On

Namespace Resources

    '''<summary>Texts of the station manager's log.</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Res

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("Res", GetType(Res).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Manager_Station_came_online() As String
            Get
                Return ResourceManager.GetString("Manager_Station_came_online")
            End Get
        End Property

        Friend ReadOnly Property Manager_Station_went_OFFLINE() As String
            Get
                Return ResourceManager.GetString("Manager_Station_went_OFFLINE")
            End Get
        End Property

        Friend ReadOnly Property Manager_Station_enabled() As String
            Get
                Return ResourceManager.GetString("Manager_Station_enabled")
            End Get
        End Property

        Friend ReadOnly Property Manager_Station_disabled() As String
            Get
                Return ResourceManager.GetString("Manager_Station_disabled")
            End Get
        End Property

        Friend ReadOnly Property Manager_Station_Running() As String
            Get
                Return ResourceManager.GetString("Manager_Station_Running")
            End Get
        End Property

        Friend ReadOnly Property Manager_Station_NOT_Running() As String
            Get
                Return ResourceManager.GetString("Manager_Station_NOT_Running")
            End Get
        End Property

        Friend ReadOnly Property Manager_Station_Reader_online() As String
            Get
                Return ResourceManager.GetString("Manager_Station_Reader_online")
            End Get
        End Property

        Friend ReadOnly Property Manager_Station_Reader_offline() As String
            Get
                Return ResourceManager.GetString("Manager_Station_Reader_offline")
            End Get
        End Property

    End Module
End Namespace
