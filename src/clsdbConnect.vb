''' <summary>
''' Works on one database of the SQL Server that App.config names: "" is the current company's,
''' "TPV" followed by its code. Each call opens and closes its own connection. Errors reach the
''' caller as exceptions; a select with ShowError set shows them instead and returns no rows.
''' </summary>
Public Class clsdbConnect
    Private ConStr As String

    Public Sub New(ByVal DbName As String)
        If DbName = "" Then DbName = "TPV" & GCompanyCode
        Dim csb As New SqlClient.SqlConnectionStringBuilder(ConnectionString)
        csb.InitialCatalog = DbName
        ConStr = csb.ConnectionString
    End Sub

    ''' <summary>Runs a statement with its parameters and returns the rows it affected.</summary>
    Public Function ExecuteQuery(ByVal sql As String, ByVal ParamArray values() As SqlClient.SqlParameter) As Integer
        Using con As New SqlClient.SqlConnection(ConStr)
            con.Open()
            Dim cmd As New SqlClient.SqlCommand(sql, con)
            cmd.Parameters.AddRange(values)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Public Function ExcuteSelectQuery(ByVal sql As String, ByVal ShowError As Boolean, ByVal ParamArray values() As SqlClient.SqlParameter) As DataSet
        Dim ds As New DataSet
        ds.Tables.Add()
        Try
            Dim da As New SqlClient.SqlDataAdapter(sql, ConStr)
            da.SelectCommand.Parameters.AddRange(values)
            da.Fill(ds.Tables(0))
        Catch ex As Exception
            If ShowError = False Then Throw
            MsgBox(ex.Message)
        End Try
        Return ds
    End Function

    Public Function GetDataTable(ByVal sql As String, ByVal ShowError As Boolean) As DataTable
        Return ExcuteSelectQuery(sql, ShowError).Tables(0)
    End Function

    ''' <summary>Whether the count that sql selects is above 0.</summary>
    Public Function isDuplicate(ByVal sql As String) As Boolean
        Return GetID(sql) > 0
    End Function

    ''' <summary>The next free id in table: the highest field + 1, 1 on an empty table.</summary>
    Public Function GetMaxID(ByVal field As String, ByVal table As String) As Integer
        Return GetID("SELECT ISNULL(MAX(" & field & "),0)+1 FROM " & table)
    End Function

    ''' <summary>The first value that sql selects, 0 where there is none.</summary>
    Public Function GetID(ByVal sql As String) As Integer
        Using con As New SqlClient.SqlConnection(ConStr)
            con.Open()
            Dim id As Object = New SqlClient.SqlCommand(sql, con).ExecuteScalar()
            If id Is Nothing OrElse IsDBNull(id) Then Return 0
            Return id
        End Using
    End Function
End Class
