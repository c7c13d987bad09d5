''' <summary>
''' One connection to the server itself (database master), for statements on whole databases.
''' It opens on the first statement and stays open until CloseConnection.
''' </summary>
Public Class clsServerConnect
    Private con As SqlClient.SqlConnection

    Public Sub New()
        Dim csb As New SqlClient.SqlConnectionStringBuilder(ConnectionString)
        csb.InitialCatalog = "master"
        con = New SqlClient.SqlConnection(csb.ConnectionString)
    End Sub

    Public Function ExecuteQuery(ByVal sql As String) As Integer
        If con.State <> ConnectionState.Open Then con.Open()
        Return New SqlClient.SqlCommand(sql, con).ExecuteNonQuery()
    End Function

    Public Sub CloseConnection()
        con.Close()
    End Sub
End Class
