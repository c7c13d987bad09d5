''' <summary>
''' Starts the SQL Server stand-in on the sample data in the test folder, where the program's
''' Resources lie and where it keeps its databases, as the README's start does.
''' </summary>
Public Class StandIn
    Implements IDisposable
    Private server As Process

    ' The program finds its Resources beside its exe (Application.StartupPath, from the process's
    ' first argument); under the test host this makes that Trader.exe in the test folder.
    <Runtime.InteropServices.DllImport("__Internal")>
    Private Shared Function mono_runtime_set_main_args(ByVal argc As Integer, ByVal argv As String()) As Integer
    End Function

    Public Sub New()
        Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory)
        mono_runtime_set_main_args(1, {Path.GetFullPath("Trader.exe")})
        ' The data files have drive paths for names ("C:\TSDATA\..."): MONO_IOMAP lets only File.Move find them.
        For Each old As String In Directory.GetFiles(".", "C:*")
            File.Move(old.Substring(2), "old.mdf")
            File.Delete("old.mdf")
        Next
        File.Delete("sqlserver.databases.json")
        For Each old As String In Directory.GetDirectories("Resources")
            Directory.Delete(old, True)
        Next
        Dim stubs As String = Path.GetFullPath("../../../../stubs/")
        server = Process.Start(New ProcessStartInfo("python3", stubs & "sqlserver.py " & stubs & "sample.sql") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        server.StandardOutput.ReadLine()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
    End Sub
End Class

Public Class EndOfYearTests
    Implements IClassFixture(Of StandIn), IDisposable
    Private ReadOnly NextYear As Integer = Now.Year + 1

    Public Sub New(ByVal server As StandIn)
        mdlMain.LoadCompany()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
            f.Close()
        Next
    End Sub

    ' Opens End of Year from the main window's menu, as a user does.
    Private Function OpenEndOfYear() As frmEOY
        Dim main As frmMain = Trader.My.MyProject.Forms.frmMain
        main.Show()
        main.mnuEndOfYear.PerformClick()
        Return main.MdiChildren.Single
    End Function

    ' Runs press and returns what each MsgBox said meanwhile, closing them from a timer.
    Private Function Said(ByVal press As Action) As List(Of String)
        Dim texts As New List(Of String)
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   For Each box As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType.Name = "MessageBoxForm").ToList
                                       texts.Add(box.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box))
                                       box.Close()
                                   Next
                               End Sub
        timer.Start()
        press()
        timer.Dispose()
        Return texts
    End Function

    Private Sub Press(ByVal f As Form, ByVal key As Keys)
        GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, {New KeyEventArgs(key)})
    End Sub

    ' The rows that sql selects in database db, each as its values joined by spaces.
    Private Function Rows(ByVal db As String, ByVal sql As String) As String()
        Return New clsdbConnect(db).GetDataTable(sql, False).Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)).ToArray
    End Function

    <Fact>
    Public Sub Start_LoadsTheCompanyAndOpensEndOfYearOnIt()
        Assert.Equal({"Corner Shop", "C001"}, {GCompanyName, ClientID})
        Assert.Equal({New Date(2026, 1, 1), New Date(2026, 12, 31)}, {FyStartDate, FyEndDate})
        Assert.Equal({False, True, True}, {BarCode, GSize, GSerialNo})
        Dim f As frmEOY = OpenEndOfYear()
        Assert.Equal({"SHOP_2026", "Corner Shop", "01-Jan-2026", "31-Dec-2026"}, {f.txtCompanyCode.Text, f.txtCompanyName.Text, f.txtFySDate.Text, f.txtFyEDate.Text})
    End Sub

    <Fact>
    Public Sub Open_ProposesTheNextYearAndShowsAvoidNegativeBatchOnlyWithBarCode()
        Dim f As frmEOY = OpenEndOfYear()
        Assert.Equal("SHOP_" & NextYear, f.txtNewCompanyCode.Text)
        Assert.Equal({New Date(NextYear, 1, 1), New Date(NextYear, 12, 31), New Date(Now.Year, 12, 31)}, {f.dtpFyStartDate.Value, f.dtpFyEndDate.Value, f.dtpSplitDate.Value})
        Assert.Equal(CInt(f.MdiParent.Width / 2 - f.Width / 2 - 10), f.Left)
        Assert.False(f.chkAvoidNegativeBatch.Visible)
        f.Close()
        BarCode = True
        Assert.True(OpenEndOfYear().chkAvoidNegativeBatch.Visible)
    End Sub

    <Fact>
    Public Sub YearEnd_WithoutBarcodesOpensTheNewCompany()
        Directory.CreateDirectory("Resources/SHOP_2026")
        Dim f As frmEOY = OpenEndOfYear()
        Dim code As String = f.txtNewCompanyCode.Text
        Assert.Equal({"End of year completed"}, Said(Sub() f.btnApply.PerformClick()))

        Dim db As String = "TPV" & code
        Assert.Equal({"1", "2", "3"}, Rows(db, "SELECT [ItemID] FROM [tblItemMaster]"))
        Assert.Equal({"Anna"}, Rows(db, "SELECT [Name] FROM [tblEmployeeMaster]"))
        ' Item 1 at +10 and item 2 at -5 open on the side that their sign picks; item 3 at 0 gets no row.
        Assert.Equal({"1 10 0 S1", "2 0 5 S2"}, Rows(db, "SELECT [ItemID],[QtyIN],[QtyOut],[SerialNo] FROM [tblStockHistory]"))
        ' Two opening rows a ledger, each with its own id, keep Cash at +700 and Supplier at -700.
        Assert.Equal({"1 2", "2 2", "3 3", "4 3"}, Rows(db, "SELECT [AccountID],[VchId] FROM [tblAccounts]"))
        Assert.Equal({"2 700", "3 -700"}, Rows(db, "SELECT [DrLID],SUM([AmountD])-SUM([AmountC]) FROM [tblAccounts] WHERE [DrLID]>1 GROUP BY [DrLID]"))
        Assert.Equal({code & " " & NextYear & "-01-01 00:00:00 " & NextYear & "-12-31 00:00:00 SHOP_2026"}, Rows(db, "SELECT [CompanyCode],[FyStartDate],[FyEndDate],[EOFCompanyCode] FROM [tblCompanyMaster]"))
        Assert.Contains(code, Rows("TPVSETUP", "SELECT [CompanyCode] FROM [tblCompany]"))
        Assert.True(Directory.Exists("Resources/" & code))
    End Sub

    ' Runs the year end with a column added to the current company's table, so that copying it
    ' fails: the failure is shown, the company is not registered and the form can run again.
    Private Sub AssertAFailedCopyIsShown(ByVal f As frmEOY, ByVal table As String, ByVal code As String)
        Dim source As New clsdbConnect("")
        source.ExecuteQuery("ALTER TABLE [" & table & "] ADD [Extra] INT")
        Try
            f.txtNewCompanyCode.Text = code
            Assert.NotEqual("End of year completed", Said(Sub() f.btnApply.PerformClick()).Single)
        Finally
            source.ExecuteQuery("ALTER TABLE [" & table & "] DROP COLUMN [Extra]")
        End Try
        Assert.True(f.btnApply.Enabled And f.btnClose.Enabled)
        Assert.DoesNotContain(code, Rows("TPVSETUP", "SELECT [CompanyCode] FROM [tblCompany]"))
    End Sub

    <Fact>
    Public Sub YearEnd_RefusesAUsedCodeAndSaysWhenCreationOrACopyFails()
        Dim f As frmEOY = OpenEndOfYear()
        Dim catalog As String = File.ReadAllText("sqlserver.databases.json")
        f.txtNewCompanyCode.Text = "SHOP_2026"
        Assert.Equal({"Company Code already used try another one"}, Said(Sub() f.btnApply.PerformClick()))
        Assert.Equal(catalog, File.ReadAllText("sqlserver.databases.json"))

        File.WriteAllText("taken.mdf", "")
        File.Move("taken.mdf", "C:\TSDATA\SQLData\TPVTAKEN_2027.mdf")
        f.txtNewCompanyCode.Text = "TAKEN_2027"
        Assert.Equal({"Database creation Problem"}, Said(Sub() f.btnApply.PerformClick()))
        Assert.DoesNotContain("TAKEN_2027", Rows("TPVSETUP", "SELECT [CompanyCode] FROM [tblCompany]"))

        AssertAFailedCopyIsShown(f, "tblArea", "AREA_2027")
    End Sub

    <Fact>
    Public Sub YearEnd_WithBarcodesAvoidsNegativeBatches()
        BarCode = True
        Dim f As frmEOY = OpenEndOfYear()
        f.txtNewCompanyCode.Text = "BATCH_2027"
        f.chkAvoidNegativeBatch.Checked = True
        Assert.Equal({"End of year completed"}, Said(Sub() f.btnApply.PerformClick()))

        ' Batch B1 opens at +10; B2 (MNF, -5) goes with its item; B3 (WS, 0) stays, without a row.
        Assert.Equal({"1 B1 10 0 S1 M"}, Rows("TPVBATCH_2027", "SELECT [ItemID],[BatchCode],[QtyIN],[QtyOut],[SerialNo],[Size] FROM [tblStockHistory]"))
        Assert.Equal({"B1", "B3"}, Rows("TPVBATCH_2027", "SELECT [BatchCode] FROM [tblBatch]"))
        Assert.Equal({"1", "3"}, Rows("TPVBATCH_2027", "SELECT [ItemID] FROM [tblItemMaster]"))
        Assert.Equal({"B1"}, Rows("", "SELECT [BatchCode] FROM [tblStockHistory] WHERE [StockHisId]=2"))
    End Sub

    <Fact>
    Public Sub YearEnd_WithSplitDataCarriesStockBeforeTheDateAndCopiesTheRest()
        Dim f As frmEOY = OpenEndOfYear()
        f.txtNewCompanyCode.Text = "SPLIT_2027"
        f.chkSplitData.Checked = True
        f.dtpSplitDate.Value = New Date(2026, 7, 1)
        Assert.Equal({"End of year completed"}, Said(Sub() Press(f, Keys.F2)))

        Dim db As String = "TPVSPLIT_2027"
        Assert.Equal({"Opening 1 12 0", "Opening 2 0 5", "Sales 1 0 2"}, Rows(db, "SELECT [VchType],[ItemID],[QtyIN],[QtyOut] FROM [tblStockHistory]"))
        For Each table As String In {"tblSales", "tblSalesDetails", "tblPurchase", "tblPurchaseDetails", "tblStockJournal", "tblStockJournalDetails", "tblAccountsVoucher", "tblAccountsVoucherDetails", "tblJournal", "tblJournalDetails"}
            Assert.StartsWith("2", Rows(db, "SELECT * FROM [" & table & "]").Single)
        Next
        Assert.Equal({"5", "6"}, Rows(db, "SELECT [AccountID] FROM [tblAccounts] WHERE [TrType] IS NULL"))
        ' The postings copied from the split date on are not in the opening balances as well.
        Assert.Equal({"2 600", "3 -600"}, Rows(db, "SELECT [DrLID],SUM([AmountD])-SUM([AmountC]) FROM [tblAccounts] WHERE [DrLID]>1 AND [TrType]='OpeningBalance' GROUP BY [DrLID]"))

        AssertAFailedCopyIsShown(f, "tblJournalDetails", "SPLIT_2028")
    End Sub

    <Fact>
    Public Sub SplitDataTicksTheDateAndCloseAndEscapeClose()
        Dim f As frmEOY = OpenEndOfYear()
        f.chkSplitData.Checked = True
        Assert.True(f.dtpSplitDate.Enabled)
        f.chkSplitData.Checked = False
        Assert.False(f.dtpSplitDate.Enabled)
        f.btnClose.PerformClick()
        Assert.True(f.IsDisposed)
        f = OpenEndOfYear()
        Press(f, Keys.Escape)
        Assert.True(f.IsDisposed)
    End Sub
End Class
