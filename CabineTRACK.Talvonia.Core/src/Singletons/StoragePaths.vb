' Builds the shared application data folder path and the connection strings for the program's SQL
' Server and ODBC databases. Each of the four connection getters reads one set of server or DSN
' and credential settings from App.Configuration. Each passes them to one of two private builders,
' which serialize them through the framework's connection string builders. The folder path is
' worked out once and reused.
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports CabineTRACK.Talvonia.Core

Namespace Singletons

    Module StoragePaths

        ''' <summary>
        ''' Returns the common application data folder for the company and product.
        ''' </summary>
        Public Function GetStoragePath() As String
            ' A Static local keeps its value between calls, so the path is computed on the first
            ' call only and later calls return the cached string.
            Static path As String

            If path Is Nothing Then
                path = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
                ' The nested Combine appends the company name and then the product name under the
                ' machine-wide CommonApplicationData folder.
                path = IO.Path.Combine(path, IO.Path.Combine(My.Application.Info.CompanyName, My.Application.Info.ProductName))
            End If

            Return path
        End Function

        Friend Function GetSqlConnectionString() As String
            Return SQLServerConnectionString(App.Configuration.SQLCabineTRACKDataSource, App.Configuration.SQLCabineTRACKInitialCatalog, App.Configuration.SQLCabineTRACKIntegratedSecurity, App.Configuration.SQLCabineTRACKUser, App.Configuration.SQLCabineTRACKPassword)
        End Function

        Friend Function GetOdbcConnectionString() As String
            Return ODBCConnectionString(App.Configuration.ODBCRFIDExportDSN, App.Configuration.ODBCRFIDExportUser, App.Configuration.ODBCRFIDExportPassword)
        End Function

        Friend Function GetAlternateSqlConnectionString() As String
            ' Uses the SQLSnapshotDst settings instead of the main SQLCabineTRACK ones, with the
            ' same builder.
            Return SQLServerConnectionString(App.Configuration.SQLSnapshotDstDataSource, App.Configuration.SQLSnapshotDstInitialCatalog, App.Configuration.SQLSnapshotDstIntegratedSecurity, App.Configuration.SQLSnapshotDstUser, App.Configuration.SQLSnapshotDstPassword)
        End Function

        Friend Function GetAlternateOdbcConnectionString() As String
            Return ODBCConnectionString(App.Configuration.ODBCSnapshotSrcDSN, App.Configuration.ODBCSnapshotSrcUser, App.Configuration.ODBCSnapshotSrcPassword)
        End Function

        Private Function SQLServerConnectionString(server As String, db As String, integratedSecurity As Boolean, user As String, pwd As String) As String
            Dim builder As New SqlConnectionStringBuilder

            builder.ApplicationName = "CabineTRACK for Windows"
            ' Multiple active result sets let several open readers share one connection.
            builder.MultipleActiveResultSets = True
            builder.DataSource = server
            builder.InitialCatalog = db
            builder.IntegratedSecurity = integratedSecurity

            ' Stored credentials are applied only for SQL authentication; with integrated security
            ' the Windows identity is used and user and pwd are ignored.
            If (Not integratedSecurity) Then
                builder.UserID = user
                builder.Password = pwd
            End If

            Return builder.ToString()
        End Function

        Private Function ODBCConnectionString(dsn As String, user As String, pwd As String) As String
            Dim builder As New OdbcConnectionStringBuilder

            ' Unlike the SQL Server builder, user and password are always added here, with no
            ' integrated-security case.
            builder.Add("DSN", dsn)
            builder.Add("UID", user)
            builder.Add("PWD", pwd)

            Return builder.ToString()
        End Function

    End Module
End Namespace
