Option Strict On
Option Explicit On

Namespace My.Resources

    '''<summary>SQL texts, parameter names and column names of the Core database.</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module SQL

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("SQL", GetType(SQL).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property COL_RUN_VER_CREATED() As String
            Get
                Return ResourceManager.GetString("COL_RUN_VER_CREATED")
            End Get
        End Property

        Friend ReadOnly Property COL_RUN_VER_CREATE_USER() As String
            Get
                Return ResourceManager.GetString("COL_RUN_VER_CREATE_USER")
            End Get
        End Property

        Friend ReadOnly Property COL_RUN_VER_NUMBER_BAD() As String
            Get
                Return ResourceManager.GetString("COL_RUN_VER_NUMBER_BAD")
            End Get
        End Property

        Friend ReadOnly Property COL_RUN_VER_NUMBER_GOOD() As String
            Get
                Return ResourceManager.GetString("COL_RUN_VER_NUMBER_GOOD")
            End Get
        End Property

        Friend ReadOnly Property COL_RUN_VER_RECORD_ID() As String
            Get
                Return ResourceManager.GetString("COL_RUN_VER_RECORD_ID")
            End Get
        End Property

        Friend ReadOnly Property COL_RUN_VER_RUN_NUMBER() As String
            Get
                Return ResourceManager.GetString("COL_RUN_VER_RUN_NUMBER")
            End Get
        End Property

        Friend ReadOnly Property COL_RUN_VER_RUN_QTY() As String
            Get
                Return ResourceManager.GetString("COL_RUN_VER_RUN_QTY")
            End Get
        End Property

        Friend ReadOnly Property COL_RUN_VER_WAREHOUSE() As String
            Get
                Return ResourceManager.GetString("COL_RUN_VER_WAREHOUSE")
            End Get
        End Property

        Friend ReadOnly Property COL_STNUI_ALIAS() As String
            Get
                Return ResourceManager.GetString("COL_STNUI_ALIAS")
            End Get
        End Property

        Friend ReadOnly Property COL_STNUI_DESCRIPTION() As String
            Get
                Return ResourceManager.GetString("COL_STNUI_DESCRIPTION")
            End Get
        End Property

        Friend ReadOnly Property COL_STNUI_ID() As String
            Get
                Return ResourceManager.GetString("COL_STNUI_ID")
            End Get
        End Property

        Friend ReadOnly Property COL_STNUI_IPADDRESS() As String
            Get
                Return ResourceManager.GetString("COL_STNUI_IPADDRESS")
            End Get
        End Property

        Friend ReadOnly Property COL_STNUI_NAME() As String
            Get
                Return ResourceManager.GetString("COL_STNUI_NAME")
            End Get
        End Property

        Friend ReadOnly Property COL_TS_TAG_ANTENNA() As String
            Get
                Return ResourceManager.GetString("COL_TS_TAG_ANTENNA")
            End Get
        End Property

        Friend ReadOnly Property COL_TS_TAG_CATEGORY_DESC() As String
            Get
                Return ResourceManager.GetString("COL_TS_TAG_CATEGORY_DESC")
            End Get
        End Property

        Friend ReadOnly Property COL_TS_TAG_DATA() As String
            Get
                Return ResourceManager.GetString("COL_TS_TAG_DATA")
            End Get
        End Property

        Friend ReadOnly Property COL_TS_TAG_LOCATION_CATEGORY_DESC() As String
            Get
                Return ResourceManager.GetString("COL_TS_TAG_LOCATION_CATEGORY_DESC")
            End Get
        End Property

        Friend ReadOnly Property COL_TS_TAG_POSTCODE() As String
            Get
                Return ResourceManager.GetString("COL_TS_TAG_POSTCODE")
            End Get
        End Property

        Friend ReadOnly Property COL_TS_TAG_READER_ID() As String
            Get
                Return ResourceManager.GetString("COL_TS_TAG_READER_ID")
            End Get
        End Property

        Friend ReadOnly Property COL_TS_TAG_RECORD_ID() As String
            Get
                Return ResourceManager.GetString("COL_TS_TAG_RECORD_ID")
            End Get
        End Property

        Friend ReadOnly Property COL_TS_TAG_RECORD_TIME() As String
            Get
                Return ResourceManager.GetString("COL_TS_TAG_RECORD_TIME")
            End Get
        End Property

        Friend ReadOnly Property COL_TS_TAG_RUN_NUMBER() As String
            Get
                Return ResourceManager.GetString("COL_TS_TAG_RUN_NUMBER")
            End Get
        End Property

        Friend ReadOnly Property COL_TS_TAG_STATION_NAME() As String
            Get
                Return ResourceManager.GetString("COL_TS_TAG_STATION_NAME")
            End Get
        End Property

        Friend ReadOnly Property COL_TS_TAG_USER_ID() As String
            Get
                Return ResourceManager.GetString("COL_TS_TAG_USER_ID")
            End Get
        End Property

        Friend ReadOnly Property COL_TS_TAG_WAREHOUSE() As String
            Get
                Return ResourceManager.GetString("COL_TS_TAG_WAREHOUSE")
            End Get
        End Property

        Friend ReadOnly Property CORE_PKG_GETRUNVERIFY() As String
            Get
                Return ResourceManager.GetString("CORE_PKG_GETRUNVERIFY")
            End Get
        End Property

        Friend ReadOnly Property CORE_PKG_GETTAG() As String
            Get
                Return ResourceManager.GetString("CORE_PKG_GETTAG")
            End Get
        End Property

        Friend ReadOnly Property CORE_PKG_INSERTRUNVERIFY() As String
            Get
                Return ResourceManager.GetString("CORE_PKG_INSERTRUNVERIFY")
            End Get
        End Property

        Friend ReadOnly Property CORE_PKG_INSERTTAG() As String
            Get
                Return ResourceManager.GetString("CORE_PKG_INSERTTAG")
            End Get
        End Property

        Friend ReadOnly Property CORE_PKG_MARKRUNVERPROC() As String
            Get
                Return ResourceManager.GetString("CORE_PKG_MARKRUNVERPROC")
            End Get
        End Property

        Friend ReadOnly Property CORE_PKG_MARKTAGPROCESSED() As String
            Get
                Return ResourceManager.GetString("CORE_PKG_MARKTAGPROCESSED")
            End Get
        End Property

        Friend ReadOnly Property CORE_PKG_UPDATETAGPOSTCODE() As String
            Get
                Return ResourceManager.GetString("CORE_PKG_UPDATETAGPOSTCODE")
            End Get
        End Property

        Friend ReadOnly Property PARAM_POSTCODE() As String
            Get
                Return ResourceManager.GetString("PARAM_POSTCODE")
            End Get
        End Property

        Friend ReadOnly Property PARAM_PROCESSED_TIME() As String
            Get
                Return ResourceManager.GetString("PARAM_PROCESSED_TIME")
            End Get
        End Property

        Friend ReadOnly Property PARAM_RECORD_ID() As String
            Get
                Return ResourceManager.GetString("PARAM_RECORD_ID")
            End Get
        End Property

        Friend ReadOnly Property PARAM_RETURN_VALUE() As String
            Get
                Return ResourceManager.GetString("PARAM_RETURN_VALUE")
            End Get
        End Property

        Friend ReadOnly Property PARAM_RUN_VERIFY_CRE_TIME() As String
            Get
                Return ResourceManager.GetString("PARAM_RUN_VERIFY_CRE_TIME")
            End Get
        End Property

        Friend ReadOnly Property PARAM_RUN_VERIFY_NUMBER_BAD() As String
            Get
                Return ResourceManager.GetString("PARAM_RUN_VERIFY_NUMBER_BAD")
            End Get
        End Property

        Friend ReadOnly Property PARAM_RUN_VERIFY_NUMBER_GOOD() As String
            Get
                Return ResourceManager.GetString("PARAM_RUN_VERIFY_NUMBER_GOOD")
            End Get
        End Property

        Friend ReadOnly Property PARAM_RUN_VERIFY_RUN_NUMBER() As String
            Get
                Return ResourceManager.GetString("PARAM_RUN_VERIFY_RUN_NUMBER")
            End Get
        End Property

        Friend ReadOnly Property PARAM_RUN_VERIFY_RUN_QTY() As String
            Get
                Return ResourceManager.GetString("PARAM_RUN_VERIFY_RUN_QTY")
            End Get
        End Property

        Friend ReadOnly Property PARAM_RUN_VERIFY_USER_ID() As String
            Get
                Return ResourceManager.GetString("PARAM_RUN_VERIFY_USER_ID")
            End Get
        End Property

        Friend ReadOnly Property PARAM_RUN_VERIFY_WAREHOUSE() As String
            Get
                Return ResourceManager.GetString("PARAM_RUN_VERIFY_WAREHOUSE")
            End Get
        End Property

        Friend ReadOnly Property PARAM_STATION_NAME() As String
            Get
                Return ResourceManager.GetString("PARAM_STATION_NAME")
            End Get
        End Property

        Friend ReadOnly Property PARAM_STNUI_ALIAS() As String
            Get
                Return ResourceManager.GetString("PARAM_STNUI_ALIAS")
            End Get
        End Property

        Friend ReadOnly Property PARAM_STNUI_DESCRIPTION() As String
            Get
                Return ResourceManager.GetString("PARAM_STNUI_DESCRIPTION")
            End Get
        End Property

        Friend ReadOnly Property PARAM_STNUI_ID() As String
            Get
                Return ResourceManager.GetString("PARAM_STNUI_ID")
            End Get
        End Property

        Friend ReadOnly Property PARAM_STNUI_NAME() As String
            Get
                Return ResourceManager.GetString("PARAM_STNUI_NAME")
            End Get
        End Property

        Friend ReadOnly Property PARAM_TIMEOUT_MS() As String
            Get
                Return ResourceManager.GetString("PARAM_TIMEOUT_MS")
            End Get
        End Property

        Friend ReadOnly Property PARAM_TS_TAG_ANTENNA() As String
            Get
                Return ResourceManager.GetString("PARAM_TS_TAG_ANTENNA")
            End Get
        End Property

        Friend ReadOnly Property PARAM_TS_TAG_CATEGORY_ID() As String
            Get
                Return ResourceManager.GetString("PARAM_TS_TAG_CATEGORY_ID")
            End Get
        End Property

        Friend ReadOnly Property PARAM_TS_TAG_DATA() As String
            Get
                Return ResourceManager.GetString("PARAM_TS_TAG_DATA")
            End Get
        End Property

        Friend ReadOnly Property PARAM_TS_TAG_LOCATION_CATEGORY_ID() As String
            Get
                Return ResourceManager.GetString("PARAM_TS_TAG_LOCATION_CATEGORY_ID")
            End Get
        End Property

        Friend ReadOnly Property PARAM_TS_TAG_POSTCODE() As String
            Get
                Return ResourceManager.GetString("PARAM_TS_TAG_POSTCODE")
            End Get
        End Property

        Friend ReadOnly Property PARAM_TS_TAG_READER_ID() As String
            Get
                Return ResourceManager.GetString("PARAM_TS_TAG_READER_ID")
            End Get
        End Property

        Friend ReadOnly Property PARAM_TS_TAG_RECORD_TIME() As String
            Get
                Return ResourceManager.GetString("PARAM_TS_TAG_RECORD_TIME")
            End Get
        End Property

        Friend ReadOnly Property PARAM_TS_TAG_RUN_NUMBER() As String
            Get
                Return ResourceManager.GetString("PARAM_TS_TAG_RUN_NUMBER")
            End Get
        End Property

        Friend ReadOnly Property PARAM_TS_TAG_STATION_NAME() As String
            Get
                Return ResourceManager.GetString("PARAM_TS_TAG_STATION_NAME")
            End Get
        End Property

        Friend ReadOnly Property PARAM_TS_TAG_USER_ID() As String
            Get
                Return ResourceManager.GetString("PARAM_TS_TAG_USER_ID")
            End Get
        End Property

        Friend ReadOnly Property PARAM_TS_TAG_WAREHOUSE() As String
            Get
                Return ResourceManager.GetString("PARAM_TS_TAG_WAREHOUSE")
            End Get
        End Property

        Friend ReadOnly Property UI_PKG_DELETESTATION() As String
            Get
                Return ResourceManager.GetString("UI_PKG_DELETESTATION")
            End Get
        End Property

        Friend ReadOnly Property UI_PKG_GETSTATIONINFO() As String
            Get
                Return ResourceManager.GetString("UI_PKG_GETSTATIONINFO")
            End Get
        End Property

        Friend ReadOnly Property UI_PKG_GETSTATIONS() As String
            Get
                Return ResourceManager.GetString("UI_PKG_GETSTATIONS")
            End Get
        End Property

        Friend ReadOnly Property UI_PKG_INSERTSTATION() As String
            Get
                Return ResourceManager.GetString("UI_PKG_INSERTSTATION")
            End Get
        End Property

        Friend ReadOnly Property UI_PKG_STATIONNAMEEXISTS() As String
            Get
                Return ResourceManager.GetString("UI_PKG_STATIONNAMEEXISTS")
            End Get
        End Property

        Friend ReadOnly Property UI_PKG_UPDATESTATION() As String
            Get
                Return ResourceManager.GetString("UI_PKG_UPDATESTATION")
            End Get
        End Property

    End Module
End Namespace
