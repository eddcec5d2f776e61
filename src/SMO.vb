Option Strict On
Imports Microsoft.SqlServer.Management.Smo
Imports System.ComponentModel
Imports Microsoft.SqlServer.Management.Common

''' <summary>
''' The three GUID constants below fix the COM identities of the class, its interface and its event
''' interface, so existing COM clients keep binding to them; changing any value breaks their
''' registration.
''' </summary>
<ComClass(SMO.ClassId, SMO.InterfaceId, SMO.EventsId)>
Public Class SMO
    Implements IDisposable

    Public Const ClassId As String = "0ec3a8b5-1628-46f1-9d8e-bbb1661d4b56"
    Public Const InterfaceId As String = "f1f41bfe-18a3-4d29-9c83-58e7327a32f2"
    Public Const EventsId As String = "07edb389-a704-4ab3-a3f5-e7acbf7ec40c"

    Private bckWorker As New BackgroundWorker
    ''' <summary>
    ''' The handlers are attached once here, and BeginGetAvailableSQLServers depends on them being
    ''' in place.
    ''' </summary>
    Sub New()

        bckWorker.WorkerSupportsCancellation = True
        AddHandler bckWorker.DoWork, AddressOf bckWorker_DoWork
        AddHandler bckWorker.RunWorkerCompleted, AddressOf bckWorker_RunWorkerCompleted

    End Sub


    Public Function GetAvailableSQLServers() As ServerStructure()
        ' Passing False asks for servers across the network, not only local instances. A table
        ' that is Nothing or empty still yields an empty array, never Nothing.
        Dim srvTable As DataTable = SmoApplication.EnumAvailableSqlServers(False)

        Dim srvList As New List(Of ServerStructure)

        If srvTable IsNot Nothing Then
            If srvTable.Rows.Count > 0 Then
                For Each row As DataRow In srvTable.Rows
                    Dim srv As New ServerStructure
                    srv.Name = CStr(row.Item("Name"))
                    ' A null Version becomes "Unknown", so COM callers always get a string.
                    If row.IsNull("Version") Then
                        srv.Version = "Unknown"
                    Else
                        srv.Version = CStr(row.Item("Version"))
                    End If
                    srv.IsLocal = CBool(row.Item("IsLocal"))
                    srvList.Add(srv)
                Next
            End If
        End If

        Return srvList.ToArray

    End Function
    Private Sub bckWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        ' This runs on the worker thread, and the returned array becomes e.Result for the
        ' completed handler.
        e.Result = GetAvailableSQLServers()
    End Sub
    ''' <summary>
    ''' serverList is typed Object so COM receives the ServerStructure array as a variant. In each
    ''' raise exactly one of the two arguments is Nothing.
    ''' </summary>
    Public Event GetAvailableSQLServersCompleted(ByVal serverList As Object, ByVal errorMesage As String)
    Private Sub bckWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        If e.Error IsNot Nothing Then
            ' The message and the stack trace are joined with no separator between them.
            RaiseEvent GetAvailableSQLServersCompleted(Nothing, e.Error.Message & e.Error.StackTrace)
        Else
            RaiseEvent GetAvailableSQLServersCompleted(e.Result, Nothing)
        End If

    End Sub
    Public Sub BeginGetAvailableSQLServers()
        ' RunWorkerAsync throws if the previous run has not completed, so callers must wait for
        ' GetAvailableSQLServersCompleted before starting again.
        bckWorker.RunWorkerAsync()

    End Sub


    Private Function GetDataBasesOfServer(ByVal ServerConnection As ServerConnection, ByVal showSystemDatabases As Boolean) As String()
        Dim srv As New Server(ServerConnection)
        Dim lstDBs As New List(Of String)
        For Each Db As Database In srv.Databases
            ' IsSystemObject marks the built-in databases, which are skipped only when
            ' showSystemDatabases is False.
            If showSystemDatabases = False And Db.IsSystemObject = True Then
                Continue For
            End If
            lstDBs.Add(Db.Name)
        Next

        Return lstDBs.ToArray

    End Function
    Public Function GetDataBasesOfServer(ByVal servername As String, ByVal showSystemDatabases As Boolean) As String()


        ' A connection built from the name alone uses Windows authentication.
        Return GetDataBasesOfServer(New ServerConnection(servername), showSystemDatabases)

    End Function

    Public Function GetDataBasesOfServer(ByVal servername As String, ByVal userName As String, ByVal password As String, ByVal showSystemDatabases As Boolean) As String()


        ' This connection signs in with the given server login instead of Windows authentication.
        Return GetDataBasesOfServer(New ServerConnection(servername, userName, password), showSystemDatabases)

    End Function
    Public Sub Dispose() Implements IDisposable.Dispose

        ' The handlers are removed before the cancel request, so a run still in progress raises no
        ' completion event once disposal has begun.
        RemoveHandler Me.bckWorker.DoWork, AddressOf Me.bckWorker_DoWork
        RemoveHandler Me.bckWorker.RunWorkerCompleted, AddressOf Me.bckWorker_RunWorkerCompleted
        If bckWorker.IsBusy Then
            bckWorker.CancelAsync()
        End If
        Dispose(True)
        GC.SuppressFinalize(Me)

    End Sub
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If

        End If
        Me.disposedValue = True
    End Sub

End Class
