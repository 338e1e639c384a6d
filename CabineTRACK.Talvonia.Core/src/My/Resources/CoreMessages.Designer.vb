Option Strict On
Option Explicit On

Namespace My.Resources

    '''<summary>Messages of the station service.</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module CoreMessages

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("CoreMessages", GetType(CoreMessages).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property SERVICE_NOT_FUNCTIONAL() As String
            Get
                Return ResourceManager.GetString("SERVICE_NOT_FUNCTIONAL")
            End Get
        End Property

        Friend ReadOnly Property STATION_NOT_REGISTERED() As String
            Get
                Return ResourceManager.GetString("STATION_NOT_REGISTERED")
            End Get
        End Property

        Friend ReadOnly Property TAG_STORE_ERROR() As String
            Get
                Return ResourceManager.GetString("TAG_STORE_ERROR")
            End Get
        End Property

        Friend ReadOnly Property LOGON_FAIL_ALREADY_CONNECTED() As String
            Get
                Return ResourceManager.GetString("LOGON_FAIL_ALREADY_CONNECTED")
            End Get
        End Property

        Friend ReadOnly Property STATION_LOGON() As String
            Get
                Return ResourceManager.GetString("STATION_LOGON")
            End Get
        End Property

        Friend ReadOnly Property LOGOFF_FAIL_STATION_NOT_REGISTERED() As String
            Get
                Return ResourceManager.GetString("LOGOFF_FAIL_STATION_NOT_REGISTERED")
            End Get
        End Property

        Friend ReadOnly Property ERR_GET_STATION_MASTER() As String
            Get
                Return ResourceManager.GetString("ERR_GET_STATION_MASTER")
            End Get
        End Property

        Friend ReadOnly Property ERR_LOG_TAG() As String
            Get
                Return ResourceManager.GetString("ERR_LOG_TAG")
            End Get
        End Property

        Friend ReadOnly Property ERR_GETTING_TAGOBS() As String
            Get
                Return ResourceManager.GetString("ERR_GETTING_TAGOBS")
            End Get
        End Property

        Friend ReadOnly Property ERR_MARKING_TAGOBS_PROCESSED() As String
            Get
                Return ResourceManager.GetString("ERR_MARKING_TAGOBS_PROCESSED")
            End Get
        End Property

        Friend ReadOnly Property ERR_LOG_RUN_VERIFY() As String
            Get
                Return ResourceManager.GetString("ERR_LOG_RUN_VERIFY")
            End Get
        End Property

        Friend ReadOnly Property ERR_MARKING_RUNVER_PROCESSED() As String
            Get
                Return ResourceManager.GetString("ERR_MARKING_RUNVER_PROCESSED")
            End Get
        End Property

        Friend ReadOnly Property ERR_GETTING_STATIONS() As String
            Get
                Return ResourceManager.GetString("ERR_GETTING_STATIONS")
            End Get
        End Property

        Friend ReadOnly Property ERR_UPDATING_STATION() As String
            Get
                Return ResourceManager.GetString("ERR_UPDATING_STATION")
            End Get
        End Property

        Friend ReadOnly Property ERR_SAVING_STATION() As String
            Get
                Return ResourceManager.GetString("ERR_SAVING_STATION")
            End Get
        End Property

        Friend ReadOnly Property ERR_DELETING_STATION() As String
            Get
                Return ResourceManager.GetString("ERR_DELETING_STATION")
            End Get
        End Property

        Friend ReadOnly Property ERR_CHECKING_STATION_NAME() As String
            Get
                Return ResourceManager.GetString("ERR_CHECKING_STATION_NAME")
            End Get
        End Property

        Friend ReadOnly Property DB_CONNECTION_FAILURE_LOG() As String
            Get
                Return ResourceManager.GetString("DB_CONNECTION_FAILURE_LOG")
            End Get
        End Property

    End Module
End Namespace
