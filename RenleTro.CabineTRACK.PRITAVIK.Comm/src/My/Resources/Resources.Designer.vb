Option Strict On
Option Explicit On


Namespace My.Resources

    '''<summary>
    '''  The station-side store messages (Resources.resx), looked up by name.
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("RenleTro.CabineTRACK.PRITAVIK.Comm.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property FACILITY_ID_DEFAULT() As String
            Get
                Return ResourceManager.GetString("FACILITY_ID_DEFAULT", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_DB_FORMAT_UPGRADE() As String
            Get
                Return ResourceManager.GetString("MSG_DB_FORMAT_UPGRADE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_DB_FORMAT_UPGRADE_COMPLETE() As String
            Get
                Return ResourceManager.GetString("MSG_DB_FORMAT_UPGRADE_COMPLETE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_RVOS_APPEND_FAILED() As String
            Get
                Return ResourceManager.GetString("MSG_RVOS_APPEND_FAILED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_RVOS_DELETE_FAILED() As String
            Get
                Return ResourceManager.GetString("MSG_RVOS_DELETE_FAILED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_DB_LIST_TABLES_FAILED() As String
            Get
                Return ResourceManager.GetString("MSG_DB_LIST_TABLES_FAILED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_DB_LIST_COLUMNS_FAILED() As String
            Get
                Return ResourceManager.GetString("MSG_DB_LIST_COLUMNS_FAILED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_DB_CHECK_FOR_COLUMN_FAILED() As String
            Get
                Return ResourceManager.GetString("MSG_DB_CHECK_FOR_COLUMN_FAILED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_DB_INIT_TABLE_NOT_FOUND() As String
            Get
                Return ResourceManager.GetString("MSG_DB_INIT_TABLE_NOT_FOUND", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_DB_INIT_TABLE_CREATED() As String
            Get
                Return ResourceManager.GetString("MSG_DB_INIT_TABLE_CREATED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_DB_INIT_FAILED() As String
            Get
                Return ResourceManager.GetString("MSG_DB_INIT_FAILED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_DB_CREATE_FAILED() As String
            Get
                Return ResourceManager.GetString("MSG_DB_CREATE_FAILED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_DB_CREATE_TABLES_FAILED() As String
            Get
                Return ResourceManager.GetString("MSG_DB_CREATE_TABLES_FAILED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_DB_ADD_OBSV_FAILED() As String
            Get
                Return ResourceManager.GetString("MSG_DB_ADD_OBSV_FAILED", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_DB_GET_OLDEST_ERROR() As String
            Get
                Return ResourceManager.GetString("MSG_DB_GET_OLDEST_ERROR", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MSG_DB_DELETE_OBSV_ERROR() As String
            Get
                Return ResourceManager.GetString("MSG_DB_DELETE_OBSV_ERROR", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WAREHOUSE_UNKNOWN() As String
            Get
                Return ResourceManager.GetString("WAREHOUSE_UNKNOWN", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
