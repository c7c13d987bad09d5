''' <summary>
''' The program's start and the current company's globals.
''' </summary>
Module mdlMain
    Public GCompanyCode As String = ""
    Public GCompanyName As String = ""
    Public FyStartDate As Date
    Public FyEndDate As Date
    Public BarCode As Boolean
    Public GSize As Boolean
    Public GSerialNo As Boolean
    Public ClientID As String = ""
    ' The SQL Server connection string from App.config, without a database.
    Public ConnectionString As String = ""

    Sub Main()
        LoadCompany()
        Application.EnableVisualStyles()
        Application.Run(frmMain)
    End Sub

    ''' <summary>
    ''' Loads the company that App.config names: its name and ClientID from TPVSETUP's tblCompany,
    ''' its year from its own tblCompanyMaster and its options from its tblSettings.
    ''' </summary>
    Sub LoadCompany()
        ConnectionString = Configuration.ConfigurationManager.AppSettings("ConnectionString")
        GCompanyCode = Configuration.ConfigurationManager.AppSettings("CompanyCode")
        Dim db As New clsdbConnect("TPVSETUP")
        For Each dr As DataRow In db.GetDataTable("SELECT [CompanyCode],[CompanyName],[ClientID] FROM [tblCompany]", False).Rows
            If dr("CompanyCode") = GCompanyCode Then
                GCompanyName = dr("CompanyName").ToString
                ClientID = dr("ClientID").ToString
            End If
        Next
        db = New clsdbConnect("")
        For Each dr As DataRow In db.GetDataTable("SELECT [CompanyCode],[FyStartDate],[FyEndDate] FROM [tblCompanyMaster]", False).Rows
            If dr("CompanyCode") = GCompanyCode Then
                FyStartDate = dr("FyStartDate")
                FyEndDate = dr("FyEndDate")
            End If
        Next
        For Each dr As DataRow In db.GetDataTable("SELECT [BarCode],[GSize],[GSerialNo] FROM [tblSettings]", False).Rows
            BarCode = dr("BarCode")
            GSize = dr("GSize")
            GSerialNo = dr("GSerialNo")
        Next
    End Sub

    ''' <summary>
    ''' Lays out the company tables in DbName from Resources\Tables.sql, one batch between GO lines.
    ''' A statement already in place fails and is passed over, unless StopOnError is set.
    ''' ShowMessage says when it is done.
    ''' </summary>
    Sub UpdateDB(ByVal ShowMessage As Boolean, ByVal DbName As String, ByVal StopOnError As Boolean)
        Dim db As New clsdbConnect(DbName)
        Dim script As String = IO.File.ReadAllText(Application.StartupPath & "\Resources\Tables.sql")
        For Each sql As String In Text.RegularExpressions.Regex.Split(script, "^GO\s*$", Text.RegularExpressions.RegexOptions.Multiline)
            Try
                If sql.Trim <> "" Then db.ExecuteQuery(sql)
            Catch ex As Exception
                If StopOnError Then Throw
            End Try
        Next
        If ShowMessage Then MsgBox("Database updated")
    End Sub
End Module
