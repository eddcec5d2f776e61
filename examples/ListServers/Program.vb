' Does what a VB6 client of Vb6Combatible.SMO does. Arguments: [server [user password]].
Module Program
    Private WithEvents Smo As New Vb6Combatible.SMO
    ''' <summary>
    ''' Set by Smo_Completed when the background listing reports; Main waits on it before disposing
    ''' Smo.
    ''' </summary>
    Private ReadOnly Completed As New Threading.ManualResetEvent(False)

    Sub Main(ByVal args As String())
        Try
            ' Failures of the synchronous listing are printed, and Main carries on.
            For Each srv As Vb6Combatible.ServerStructure In Smo.GetAvailableSQLServers()
                Console.WriteLine("{0} {1} {2}", srv.Name, srv.Version, srv.IsLocal)
            Next
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
        Smo.BeginGetAvailableSQLServers()
        ' Waits with no timeout, so Main blocks until the completed event is raised.
        Completed.WaitOne()
        If args.Length = 1 Then
            Console.WriteLine(String.Join(" ", Smo.GetDataBasesOfServer(args(0), True)))
        ElseIf args.Length = 3 Then
            Console.WriteLine(String.Join(" ", Smo.GetDataBasesOfServer(args(0), args(1), args(2), True)))
        End If
        Smo.Dispose()
    End Sub

    Private Sub Smo_Completed(ByVal serverList As Object, ByVal errorMesage As String) Handles Smo.GetAvailableSQLServersCompleted
        ' errorMesage is Nothing on success, so the server count is printed; otherwise only the
        ' message is printed.
        Console.WriteLine(If(errorMesage, CType(serverList, Vb6Combatible.ServerStructure()).Length & " server(s) in the background"))
        Completed.Set()
    End Sub
End Module
