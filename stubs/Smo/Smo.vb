' Stand-in for SMO and SQL Server together: hands on to the PostgreSQL server of stubs/start-server.
Namespace Microsoft.SqlServer.Management.Common
    Public Class ServerConnection
        Friend ReadOnly ConnectionString As String

        ' Windows authentication: the OS user, with no password.
        Public Sub New(ByVal serverInstance As String)
            Me.New(serverInstance, Environment.UserName, Nothing)
        End Sub

        Public Sub New(ByVal serverInstance As String, ByVal userName As String, ByVal password As String)
            ConnectionString = New NpgsqlConnectionStringBuilder With {.Host = serverInstance, .Database = "postgres", .Username = userName, .Password = password}.ConnectionString
        End Sub
    End Class
End Namespace

Namespace Microsoft.SqlServer.Management.Smo
    Public Class Database
        Public Name As String
        Public IsSystemObject As Boolean
    End Class

    Public Class Server
        Public ReadOnly Databases As New List(Of Database)

        Public Sub New(ByVal connection As ServerConnection)
            Using con As New NpgsqlConnection(connection.ConnectionString)
                con.Open()
                Using cmd As New NpgsqlCommand("SELECT datname, datistemplate FROM pg_database ORDER BY datname", con), rdr = cmd.ExecuteReader()
                    While rdr.Read()
                        ' The templates and postgres are PostgreSQL's own, as master, model, msdb and tempdb are SQL Server's.
                        Databases.Add(New Database With {.Name = rdr.GetString(0), .IsSystemObject = rdr.GetBoolean(1) OrElse rdr.GetString(0) = "postgres"})
                    End While
                End Using
            End Using
        End Sub
    End Class

    Public Class SmoApplication
        ' Probes the hosts of the setting SQL_SERVERS (";" between names, localhost when unset) in place of the broadcast.
        Public Shared Function EnumAvailableSqlServers(ByVal localOnly As Boolean) As DataTable
            Dim table As New DataTable
            table.Columns.Add("Name")
            table.Columns.Add("Version")
            table.Columns.Add("IsLocal", GetType(Boolean))
            For Each host As String In If(Environment.GetEnvironmentVariable("SQL_SERVERS"), "localhost").Split(";"c)
                Dim isLocal As Boolean = host = "localhost" OrElse String.Equals(host, Environment.MachineName, StringComparison.OrdinalIgnoreCase)
                If localOnly And Not isLocal Then Continue For
                Try
                    Using con As New NpgsqlConnection(New ServerConnection(host).ConnectionString)
                        con.Open()
                        table.Rows.Add(host, con.ServerVersion, isLocal)
                    End Using
                Catch ex As Net.Sockets.SocketException
                    ' No such host.
                Catch ex As NpgsqlException When ex.IsTransient
                    ' No server answers.
                Catch ex As NpgsqlException
                    ' The server answered but refused the login.
                    table.Rows.Add(host, Nothing, isLocal)
                End Try
            Next
            Return table
        End Function
    End Class
End Namespace
