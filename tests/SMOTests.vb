' Calls Vb6Combatible.SMO as a VB6 client does, against the server that stubs/start-server starts.
Public Class SMOTests
    Private ReadOnly Smo As New SMO

    <Fact>
    Public Sub ListsDatabasesWithWindowsAuthentication()
        ' postgres is a system database in the stub, so False leaves it out and True returns it.
        Dim dbs As String() = Smo.GetDataBasesOfServer("localhost", False)
        Assert.Contains("sales", dbs)
        Assert.Contains("inventory", dbs)
        Assert.DoesNotContain("postgres", dbs)
        Assert.Contains("postgres", Smo.GetDataBasesOfServer("localhost", True))
    End Sub

    <Fact>
    Public Sub ListsDatabasesWithSqlLogin()
        Assert.Contains("sales", Smo.GetDataBasesOfServer("localhost", "smo_login", "smo_password", False))
        ' A refused login surfaces as an exception, and any exception type passes.
        Assert.ThrowsAny(Of Exception)(Function() Smo.GetDataBasesOfServer("localhost", "smo_login", "wrong", False))
    End Sub

    <Fact>
    Public Sub FindsLocalServer()
        Dim srv As ServerStructure = Smo.GetAvailableSQLServers().Single(Function(s) s.Name = "localhost")
        Assert.True(srv.IsLocal)
        Assert.NotEqual("Unknown", srv.Version)
    End Sub

    <Fact>
    Public Sub FindsServersInBackground()
        Dim result As Object = Nothing, errorText As String = "no event"
        Dim done As New Threading.ManualResetEvent(False)
        ' The handler runs on another thread; done is set last so the asserts see both stored
        ' arguments.
        AddHandler Smo.GetAvailableSQLServersCompleted, Sub(list, err)
                                                            result = list
                                                            errorText = err
                                                            done.Set()
                                                        End Sub
        Smo.BeginGetAvailableSQLServers()
        ' The 30-second limit makes a missing event fail the test instead of hanging it.
        Assert.True(done.WaitOne(30000))
        Assert.Null(errorText)
        Assert.Contains(CType(result, ServerStructure()), Function(s) s.Name = "localhost")
        ' Cleared so the second wait cannot return on the first signal.
        done.Reset()
        ' Splitting ";" gives two empty host names, so the background search fails and the error
        ' arrives as errorText.
        Environment.SetEnvironmentVariable("SQL_SERVERS", ";")
        Smo.BeginGetAvailableSQLServers()
        Dim raised As Boolean = done.WaitOne(30000)
        ' Restored before asserting, so a failing assert does not leave the setting in place for
        ' other tests.
        Environment.SetEnvironmentVariable("SQL_SERVERS", Nothing)
        Assert.True(raised)
        Assert.StartsWith("Host can't be null", errorText)
    End Sub
End Class
