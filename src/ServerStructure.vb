''' <summary>
''' One SQL Server found on the network, as SMO.GetAvailableSQLServers returns it to COM callers.
''' </summary>
Public Structure ServerStructure
    Public Name As String
    Public Version As String
    Public IsLocal As Boolean
End Structure
