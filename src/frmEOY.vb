' Runs the end-of-year rollover for the current company. Apply checks the new code against
' tblCompany in TPVSETUP, then runs CreateNewDB to build the new database from a backup template,
' and mdlMain.UpdateDB on that database. It then runs MigrateData to copy master tables and carry
' stock and ledger balances forward, and SplitData when Split Data is checked, to copy
' transactions dated on or after the split date. MigrateData and SplitData return True only when
' they fail, and the company is registered only if neither did. The form reads shared values such
' as GCompanyCode, FyEndDate, BarCode and ClientID.
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports System.Convert
Imports System.Globalization
Public Class frmEOY
    ''' <summary>
    ''' Centres the form on frmMain's size, shifted 10 pixels left and 42 up; for example, a
    ''' 1000-wide frmMain and a 400-wide form give Left = 500 - 200 - 10 = 290.
    ''' </summary>
    Private Sub frmEOY_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Me.Left = frmMain.Size.Width / 2 - Me.Size.Width / 2 - 10
        Me.Top = frmMain.Size.Height / 2 - Me.Size.Height / 2 - 42
    End Sub

    Private Sub frmEOY_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' F2 runs the same Apply routine as the Apply button, passing the key event through as its
        ' EventArgs.
        If e.KeyCode = Keys.F2 Then
            Apply(sender, e)
        End If
        If e.KeyCode = Keys.Escape Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Each step's failure ends the sequence early or sets ErrFlag; the new database and copied
    ''' rows are not removed when a later step fails.
    ''' </summary>
    Private Sub Apply(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnApply.Click
        Me.Cursor = Cursors.WaitCursor
        Dim db As clsdbConnect
        Try
            db = New clsdbConnect("TPVSETUP")
            Dim sql As String
            Dim ErrFlag As Boolean

            ' The new code names both the tblCompany row and, prefixed with TPV, the new database,
            ' so an existing code is rejected before any database work starts.
            If db.isDuplicate("SELECT COUNT(*) FROM [tblCompany] WHERE [CompanyCode]='" & txtNewCompanyCode.Text.Replace("'", "''") & "'") Then
                Me.Cursor = Cursors.Arrow
                MsgBox("Company Code already used try another one", MsgBoxStyle.Information)
                Exit Sub
            Else
                ' For example, a new code ABC_2026 gives TPVABC_2026, and the open company's code
                ' gives the source database name.
                Dim DestDb As String = "TPV" & txtNewCompanyCode.Text
                Dim SourceDb As String = "TPV" & GCompanyCode

                ' CreateNewDB builds the database name itself from the same text box, so it
                ' matches DestDb; it returns False only when an exception reaches its catch.
                If CreateNewDB(DestDb) = False Then
                    Me.Cursor = Cursors.Arrow
                    MsgBox("Database creation Problem", MsgBoxStyle.Information)
                    Exit Sub
                Else
                    mdlMain.UpdateDB(False, DestDb, False)
                    ' ErrFlag True means failure, following the return value of MigrateData.
                    ErrFlag = MigrateData(SourceDb, DestDb)
                    If chkSplitData.Checked = True Then
                        ' SplitData runs whenever Split Data is checked, even after MigrateData
                        ' failed, and a successful split never clears an earlier failure.
                        If SplitData(SourceDb, DestDb) Then
                            ErrFlag = True
                        End If
                    End If

                    If ErrFlag = False Then
                        ' A fresh TPVSETUP connection is opened for the registration insert after
                        ' the long migration.
                        db = New clsdbConnect("TPVSETUP")
                        ' The new company row is stored unlocked and active, with Lock and Active
                        ' written as the strings 'False' and 'True', and is tagged with the global
                        ' ClientID.
                        sql = "INSERT INTO [tblCompany]([CompanyCode],[CompanyName],[Lock],[Active],[ClientID]) VALUES('" & txtNewCompanyCode.Text.Replace("'", "''") & "','" & txtCompanyName.Text.Replace("'", "''") & "','" & "False" & "','" & "True" & "','" & ClientID & "')"
                        ' Zero affected rows counts as failure, which suppresses the completion
                        ' message below.
                        If db.ExecuteQuery(sql) = 0 Then
                            ErrFlag = True
                        End If
                    End If
                    Try
                        ' The old company's Resources folder is copied under the new code only
                        ' when it exists and the target does not yet exist. Any error is swallowed
                        ' here and does not affect ErrFlag.
                        Dim newDir As String = Application.StartupPath & "\Resources\" & txtNewCompanyCode.Text
                        Dim oldDir As String = Application.StartupPath & "\Resources\" & GCompanyCode
                        If Directory.Exists(oldDir) Then
                            If Directory.Exists(newDir) Then
                            Else
                                My.Computer.FileSystem.CopyDirectory(oldDir, newDir)
                            End If

                        End If
                    Catch ex As Exception

                    End Try

                    If ErrFlag = False Then
                        Me.Cursor = Cursors.Arrow
                        MsgBox("End of year completed")
                    End If


                End If
            End If

        Catch ex As Exception
            ' Exceptions not handled inside the helper functions end up here, and the wait cursor
            ' is reset before the message.
            Me.Cursor = Cursors.Arrow
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Restores the template backup TPVTEMP.BAK from the Resources folder as TPVTEMP, then turns it
    ''' into the new database. The order matters: MODIFY FILE with FILENAME only takes effect when
    ''' the database next starts, so the physical files are moved while it is offline, and the
    ''' database is renamed last so that every earlier statement can still address [TPVTEMP].
    ''' </summary>
    Function CreateNewDB(ByVal DestDB As String) As Boolean
        Try
            Dim DestCompany As String = "TPV" & txtNewCompanyCode.Text
            ' Closing brackets are doubled for use inside [..] identifiers, and single quotes are
            ' doubled for use inside string literals such as file paths.
            Dim DestCompanyName As String = DestCompany.Replace("]", "]]")
            Dim DestCompanyFile As String = DestCompany.Replace("'", "''")
            Dim BackUpDataFile As String = "C:\TSDATA\SQLData\TPVTEMP.mdf"
            Dim BackUpLogfile As String = "C:\TSDATA\SQLData\TPVTEMP_log.ldf"

            Dim BackupFile As String = Application.StartupPath & "\Resources"
            Dim server As New clsServerConnect
            ' REPLACE overwrites any TPVTEMP already on the server, and MOVE puts the restored
            ' data and log files at the fixed paths that the File.Move calls below expect to find.
            Dim sql As String = "RESTORE DATABASE [TPVTEMP] FROM DISK = '" & BackupFile & "\TPVTEMP.BAK' WITH RECOVERY, " & "MOVE 'TPVTEMP' TO '" & BackUpDataFile & "', " & "MOVE 'TPVTEMP_log' TO '" & BackUpLogfile & "', " & "REPLACE"
            server.ExecuteQuery(sql)
            ' Points the data file at TPV<code>.mdf; for code ABC_2026 that is
            ' C:\TSDATA\SQLData\TPVABC_2026.mdf, matching the target of the first File.Move.
            sql = "ALTER DATABASE [TPVTEMP] MODIFY FILE (NAME = 'TPVTEMP', FILENAME = 'C:\TSDATA\SQLData\" & DestCompanyFile & ".mdf')"
            server.ExecuteQuery(sql)
            sql = "ALTER DATABASE [TPVTEMP] MODIFY FILE (NAME = 'TPVTEMP_log', FILENAME = 'C:\TSDATA\SQLData\" & DestCompanyFile & "_log.ldf')"
            server.ExecuteQuery(sql)

            ' ROLLBACK IMMEDIATE ends other sessions so the database can go offline, which
            ' releases the files for moving.
            sql = "ALTER DATABASE [TPVTEMP] SET OFFLINE WITH ROLLBACK IMMEDIATE"
            server.ExecuteQuery(sql)

            ' Target names must match the FILENAME values set above, or SET ONLINE cannot find the
            ' files.
            IO.File.Move(BackUpDataFile, "C:\TSDATA\SQLData\" & DestCompany & ".mdf")
            IO.File.Move(BackUpLogfile, "C:\TSDATA\SQLData\" & DestCompany & "_log.ldf")

            sql = "ALTER DATABASE [TPVTEMP] SET ONLINE"
            server.ExecuteQuery(sql)
            ' Logical file names are renamed to the database name and to the database name with
            ' _log appended, so later restores of the template using TPVTEMP logical names do not
            ' clash.
            sql = "ALTER DATABASE [TPVTEMP] MODIFY FILE (NAME = TPVTEMP, NEWNAME = [" & DestCompanyName & "])"
            server.ExecuteQuery(sql)
            sql = "ALTER DATABASE [TPVTEMP] MODIFY FILE (NAME = TPVTEMP_log, NEWNAME = [" & DestCompanyName & "_log])"
            server.ExecuteQuery(sql)
            sql = "ALTER DATABASE [TPVTEMP] MODIFY NAME = [" & DestCompanyName & "]"
            server.ExecuteQuery(sql)
            Application.DoEvents()
            server.CloseConnection()
            CreateNewDB = True
        Catch ex As Exception
            CreateNewDB = False
        End Try
    End Function

    ''' <summary>
    ''' Copies each master table from source to destination by deleting the destination rows, then
    ''' inserting SELECT * from the source. This requires both tables to have the same column count
    ''' and order. Stock and ledger balances up to the cut-off become opening rows. It returns True
    ''' only from its catch; a normal finish falls through with the default False.
    ''' </summary>
    Function MigrateData(ByVal SourceDB As String, ByVal DestDB As String) As Boolean
        Try
            ' pbar tracks the table groups, while pb2 tracks rows inside the stock and ledger
            ' loops.
            pbar.Value = 0
            pbar.Maximum = 33
            pbar.Visible = True
            btnApply.Enabled = False
            btnClose.Enabled = False
            ' Brackets are doubled because both names are used inside [..] in three-part table
            ' names.
            DestDB = DestDB.Replace("]", "]]")
            SourceDB = SourceDB.Replace("]", "]]")
            Dim server As New clsServerConnect
            ' Cut-off for carried balances. Normally it is the old year's end; with Split Data it
            ' becomes 23:59:59 on the day before the split date, so nothing is counted twice. For
            ' example, a split date of 01-Jan-2025 gives 31-Dec-2024 23:59:59: stock and ledger
            ' postings dated before that become opening rows, and SplitData copies rows dated
            ' 01-Jan-2025 onward as they are.
            Dim FynEndDate As Date = FyEndDate
            If chkSplitData.Checked Then
                FynEndDate = dtpSplitDate.Value.Date
                FynEndDate = FynEndDate.AddDays(-1)
                FynEndDate = FynEndDate.AddHours(23)
                FynEndDate = FynEndDate.AddMinutes(59)
                FynEndDate = FynEndDate.AddSeconds(59)
            End If
            'Migrate UserGroup 
            Dim sql As String = "DELETE FROM [" & DestDB & "].[dbo].[tblUserGroup]"
            ' Deleting first removes any rows the template restore left, so the copied rows keep
            ' the source's ids without colliding.
            server.ExecuteQuery(sql)
            sql = "INSERT INTO [" & DestDB & "].[dbo].[tblUserGroup] SELECT * FROM [" & SourceDB & "].[dbo].[tblUserGroup] ORDER BY [UserGroupId]"
            server.ExecuteQuery(sql)
            pbar.Value += 1

            'Migrate User
            sql = "DELETE FROM [" & DestDB & "].[dbo].[tblUser]"
            server.ExecuteQuery(sql)
            sql = "INSERT INTO [" & DestDB & "].[dbo].[tblUser] SELECT * FROM  [" & SourceDB & "].[dbo].[tblUser] ORDER BY [UserId]"
            server.ExecuteQuery(sql)
            pbar.Value += 1

            'Migrate AccountGroup
            sql = "DELETE FROM [" & DestDB & "].[dbo].[tblAccountGroup]"
            server.ExecuteQuery(sql)
            sql = "INSERT INTO [" & DestDB & "].[dbo].[tblAccountGroup] SELECT * FROM [" & SourceDB & "].[dbo].[tblAccountGroup]"
            server.ExecuteQuery(sql)
            pbar.Value += 1


            'Migrate Group

            sql = "DELETE FROM [" & DestDB & "].[dbo].[tblCategories]"
            server.ExecuteQuery(sql)
            sql = "INSERT INTO [" & DestDB & "].[dbo].[tblCategories] SELECT * FROM [" & SourceDB & "].[dbo].[tblCategories]"
            server.ExecuteQuery(sql)
            pbar.Value += 1

            'Migrate ItemMaster
            sql = "DELETE FROM [" & DestDB & "].[dbo].[tblItemMaster]"
            server.ExecuteQuery(sql)
            sql = "INSERT INTO [" & DestDB & "].[dbo].[tblItemMaster] SELECT *  FROM [" & SourceDB & "].[dbo].[tblItemMaster]"
            server.ExecuteQuery(sql)

            ' All of this runs on the UI thread; DoEvents lets the progress bars repaint, and
            ' Apply and Close stay disabled so they cannot be clicked meanwhile.
            Application.DoEvents()
            pbar.Value += 1
            'Migrate PriceList
            sql = "DELETE FROM [" & DestDB & "].[dbo].[tblPriceList]"
            server.ExecuteQuery(sql)
            sql = "INSERT INTO [" & DestDB & "].[dbo].[tblPriceList] SELECT *  FROM [" & SourceDB & "].[dbo].[tblPriceList]"
            server.ExecuteQuery(sql)

            'Migrate PriceListDetail 
            sql = "DELETE FROM [" & DestDB & "].[dbo].[tblPriceListDetail]"
            server.ExecuteQuery(sql)
            sql = "INSERT INTO [" & DestDB & "].[dbo].[tblPriceListDetail] SELECT *  FROM [" & SourceDB & "].[dbo].[tblPriceListDetail]"
            server.ExecuteQuery(sql)
            pbar.Value += 1
            Application.DoEvents()
            'Batch & StockHistory
            Dim db As New clsdbConnect("")
            Dim rsrec As DataSet
            ' In barcode mode, openings are built per cost centre, item, batch and MRP, plus
            ' serial number and size when those features are on; otherwise they are built per
            ' item, with serial number when enabled.
            If BarCode Then
                sql = "DELETE FROM [" & DestDB & "].[dbo].[tblBatch]"
                server.ExecuteQuery(sql)
                sql = "INSERT INTO [" & DestDB & "].[dbo].[tblBatch] SELECT *  FROM [" & SourceDB & "].[dbo].[tblBatch]"
                server.ExecuteQuery(sql)

                'Update with existing Batch ID
                sql = "UPDATE SH SET SH.[BatchId]=BC.[BatchId],SH.[BatchType]=BC.[BatchType],SH.[BatchCode]=BC.[BatchCode] FROM [" & SourceDB & "].[dbo].[tblStockHistory] SH INNER JOIN [" & SourceDB & "].[dbo].[tblBatch] BC ON SH.[ItemID]=BC.[ItemID] WHERE SH.[BatchCode] IS NULL"
                server.ExecuteQuery(sql)
                ' Fills missing stock values so SUM([PValue]) counts every row; for example, 10
                ' in, 4 out at rate 5 gives 30.
                sql = "UPDATE [" & SourceDB & "].[dbo].[tblStockHistory] SET [PValue]=([QtyIN]-[QtyOut])*([PRate]) WHERE [PValue] IS NULL"
                server.ExecuteQuery(sql)

                Application.DoEvents()
                Try
                    ' These optional column fragments are appended alike to the SELECT list, the
                    ' GROUP BY and the INSERT column list, so the three stay aligned.
                    Dim Size As String = ""
                    If mdlMain.GSize Then
                        Size = ",[Size]"
                    End If
                    Dim strSerialNo As String = ""
                    If mdlMain.GSerialNo Then
                        strSerialNo = ",[SerialNo]"
                    End If
                    ' Quantities and values are summed and rates averaged over all rows dated up
                    ' to and including the cut-off.
                    sql = "SELECT [CostCenterId],[ItemID],[BatchId],[BatchType],[BatchCode],[MRP]" & strSerialNo & Size & ",SUM([QtyIN]-[QtyOut]) AS Balance,SUM([FreeQtyIN]-[FreeQtyOut]) AS FreeBalance,AVG(PRate) AS [PRate],AVG(SRate) AS [SRate],AVG(CRate) AS [CRate],SUM([PValue]) AS Value  FROM [" & SourceDB & "].[dbo].[tblStockHistory] WHERE [VchDate]<='" & FynEndDate & "' GROUP BY [CostCenterId],[ItemID],[BatchId],[BatchType],[BatchCode],[MRP]" & strSerialNo & Size
                    rsrec = db.ExcuteSelectQuery(sql, False)
                    Application.DoEvents()
                    pb2.Visible = True
                    pb2.Value = 0
                    pb2.Maximum = rsrec.Tables(0).Rows.Count
                    ' Ids for the opening rows start from what GetMaxID returns for the
                    ' destination table and rise by one per inserted row, without querying again.
                    Dim StockHisId As Integer = db.GetMaxID("[StockHisId]", "[" & DestDB & "].[dbo].[tblStockHistory]")
                    For Each dr As DataRow In rsrec.Tables(0).Rows
                        ' A group is skipped only when both sums are null; a single null sum
                        ' counts as 0.
                        If IsDBNull(dr("Balance")) = False Or IsDBNull(dr("FreeBalance")) = False Then
                            Dim Balance, FreeBalance As Double
                            Balance = 0
                            FreeBalance = 0
                            If IsDBNull(dr("Balance")) = False Then
                                Balance = Val(dr("Balance"))
                            End If
                            If IsDBNull(dr("FreeBalance")) = False Then
                                FreeBalance = Val(dr("FreeBalance"))
                            End If

                            Dim CreateBatch As Boolean = True
                            ' With Avoid Negative Batch ticked, a batch whose combined balance is
                            ' zero or below gets no opening row; for example, Balance -2 and
                            ' FreeBalance 1 give -1 and the batch is dropped. Without the option,
                            ' every group with a non-null balance is inserted, including zero
                            ' ones.
                            If chkAvoidNegativeBatch.Checked Then
                                If Balance + FreeBalance <= 0 Then
                                    CreateBatch = False
                                End If
                            End If


                            If CreateBatch Then
                                Dim StrSize As String = ""
                                If mdlMain.GSize Then
                                    StrSize = " ,'" & dr("Size").ToString.Replace("'", "''") & "' "
                                End If
                                Dim QtyIn As String = "[QtyIN]"
                                ' The sign picks the column, and the amount is written as a
                                ' positive value; for example, Balance -3 becomes QtyOut 3. Free
                                ' quantity is decided on its own the same way.
                                If Balance < 0 Then
                                    QtyIn = "[QtyOut]"
                                End If
                                Dim FreeQtyIn As String = "[FreeQtyIN]"
                                If FreeBalance < 0 Then
                                    FreeQtyIn = "[FreeQtyOut]"
                                End If
                                Dim SerialNo As String = ""
                                If mdlMain.GSerialNo Then
                                    SerialNo = " ,'" & dr("SerialNo").ToString.Replace("'", "''") & "' "
                                End If

                                ' Opening rows are dated at the date part of the new year's start,
                                ' use the item id as RefId, have an empty ExpDate and VchTypeID 0,
                                ' and carry the summed value as PValue.
                                sql = "INSERT INTO [" & DestDB & "].[dbo].[tblStockHistory]  ([StockHisId],[VchType],[ParentVoucher],[VchDate],[RefId],[ItemID],[BatchId],[BatchType],[BatchCode]" & strSerialNo & "," & QtyIn & "," & FreeQtyIn & ",[PRate],[SRate],[CRate],[MRP],[ExpDate]" & Size & ",[CostCenterId],[VchTypeID],[PValue]) VALUES(" & StockHisId & ",'" & "Opening" & "','" & "Opening" & "','" & dtpFyStartDate.Value.Date & "'," & dr("ItemID") & "," & dr("ItemID") & "," & dr("BatchId") & ",'" & dr("BatchType").ToString.Replace("'", "''") & "','" & dr("BatchCode").ToString.Replace("'", "''") & "'" & SerialNo & "," & Math.Abs(Balance) & "," & Math.Abs(FreeBalance) & "," & Val(dr("PRate")) & "," & Val(dr("SRate")) & "," & Val(dr("CRate")) & "," & Val(dr("MRP")) & "," & "''" & "" & StrSize & "," & Val(dr("CostCenterId")) & ",0," & Val(dr("Value")) & ")"
                                server.ExecuteQuery(sql)
                                StockHisId = StockHisId + 1
                                Application.DoEvents()
                            Else
                                ' A dropped batch is removed from the copied tblBatch unless its
                                ' type is WS. For type MNF, the item itself is also removed from
                                ' the copied item master.
                                If dr("BatchType") <> "WS" Then
                                    sql = "DELETE FROM [" & DestDB & "].[dbo].[tblBatch] WHERE [BatchCode]='" & dr("BatchCode").ToString.Replace("'", "''") & "'"
                                    server.ExecuteQuery(sql)
                                End If
                                If dr("BatchType") = "MNF" Then
                                    sql = "DELETE FROM [" & DestDB & "].[dbo].[tblItemMaster] WHERE [ItemID]=" & dr("ItemID").ToString
                                    server.ExecuteQuery(sql)
                                End If
                            End If
                        End If
                        pb2.Value += 1
                    Next
                    Application.DoEvents()
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try

                ' Repeats the earlier batch link on the destination, for stock rows there that
                ' still have no BatchCode.
                sql = "UPDATE SH SET SH.[BatchId]=BC.[BatchId],SH.[BatchType]=BC.[BatchType],SH.[BatchCode]=BC.[BatchCode] FROM [" & DestDB & "].[dbo].[tblStockHistory] SH INNER JOIN [" & DestDB & "].[dbo].[tblBatch] BC ON SH.[ItemID]=BC.[ItemID] WHERE SH.[BatchCode] IS NULL"
                server.ExecuteQuery(sql)
            Else
                sql = "UPDATE [" & SourceDB & "].[dbo].[tblStockHistory] SET [PValue]=([QtyIN]-[QtyOut])*([PRate]) WHERE [PValue] IS NULL"
                server.ExecuteQuery(sql)

                Application.DoEvents()
                Dim StockHisId As Integer = db.GetMaxID("[StockHisId]", "[" & DestDB & "].[dbo].[tblStockHistory]")
                Try
                    Dim strSerialNo As String = ""
                    If mdlMain.GSerialNo Then
                        strSerialNo = ",[SerialNo]"
                    End If
                    ' Without barcodes, MRP is averaged as well, since it is not a grouping column
                    ' here.
                    sql = "SELECT [ItemID]" & strSerialNo & ",SUM([QtyIN]-[QtyOut]) AS Balance,SUM([FreeQtyIN]-[FreeQtyOut]) AS FreeBalance,AVG(PRate) AS [PRate],AVG(CRate) AS [CRate],AVG(SRate) AS [SRate],AVG(MRP) AS [MRP],SUM(PValue) AS Value  FROM [" & SourceDB & "].[dbo].[tblStockHistory] WHERE [VchDate]<='" & FynEndDate & "' GROUP BY [ItemID]" & strSerialNo
                    rsrec = db.ExcuteSelectQuery(sql, False)
                    Application.DoEvents()
                    pb2.Visible = True
                    pb2.Value = 0
                    pb2.Maximum = rsrec.Tables(0).Rows.Count

                    For Each dr As DataRow In rsrec.Tables(0).Rows
                        If IsDBNull(dr("Balance")) = False Or IsDBNull(dr("FreeBalance")) = False Then
                            Dim Balance, FreeBalance As Double
                            Balance = 0
                            FreeBalance = 0
                            If IsDBNull(dr("Balance")) = False Then
                                Balance = Val(dr("Balance"))
                            End If
                            If IsDBNull(dr("FreeBalance")) = False Then
                                FreeBalance = Val(dr("FreeBalance"))
                            End If

                            Dim QtyIn As String = "[QtyIN]"
                            If Balance < 0 Then
                                QtyIn = "[QtyOut]"
                            End If
                            Dim FreeQtyIn As String = "[FreeQtyIN]"
                            If FreeBalance < 0 Then
                                FreeQtyIn = "[FreeQtyOut]"
                            End If

                            Dim SerialNo As String = ""
                            If mdlMain.GSerialNo Then
                                SerialNo = " ,'" & dr("SerialNo").ToString.Replace("'", "''") & "' "
                            End If

                            ' Only a non-zero combined balance is carried; for example, Balance 5
                            ' with FreeBalance -5 sums to 0 and is skipped even though both are
                            ' non-zero.
                            If Balance + FreeBalance <> 0 Then
                                ' This branch writes size '<NA>' and cost centre 1, and dates the
                                ' row with dtpFyStartDate.Value including its time part, where the
                                ' batch branch uses only the date.
                                sql = "INSERT INTO [" & DestDB & "].[dbo].[tblStockHistory]([StockHisId],[VchType],[ParentVoucher],[VchDate],[RefId],[ItemID]" & strSerialNo & "," & QtyIn & "," & FreeQtyIn & ",[PRate],[SRate],[CRate],[MRP],[ExpDate],[Size],[CostCenterId],[VchTypeID],[PValue]) VALUES(" & StockHisId & ",'" & "Opening" & "','" & "Opening" & "','" & dtpFyStartDate.Value & "'," & dr("ItemID") & "," & dr("ItemID") & SerialNo & "," & Math.Abs(Balance) & "," & Math.Abs(FreeBalance) & "," & Val(dr("PRate")) & "," & Val(dr("SRate")) & "," & Val(dr("CRate")) & "," & Val(dr("MRP")) & "," & "'','<NA>',1,0," & Val(dr("Value")) & ")"
                                server.ExecuteQuery(sql)
                                StockHisId = StockHisId + 1
                                Application.DoEvents()
                            End If


                        End If
                        pb2.Value += 1

                    Next

                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try


            End If
            pb2.Visible = False

            'Migrate EmployeeMaster
            sql = "DELETE FROM [" & DestDB & "].[dbo].[tblEmployeeMaster]"
            server.ExecuteQuery(sql)
            sql = "INSERT INTO [" & DestDB & "].[dbo].[tblEmployeeMaster] SELECT * FROM [" & SourceDB & "].[dbo].[tblEmployeeMaster]"
            server.ExecuteQuery(sql)
            pbar.Value += 1

            'Migrate Ledger
            sql = "DELETE FROM [" & DestDB & "].[dbo].[tblLedger]"
            server.ExecuteQuery(sql)
            ' Ledger ids are copied unchanged, so LedgerID values read from the source below are
            ' valid in the destination.
            sql = "INSERT INTO [" & DestDB & "].[dbo].[tblLedger] SELECT * FROM [" & SourceDB & "].[dbo].[tblLedger] ORDER BY [LedgerID]"
            server.ExecuteQuery(sql)
            pbar.Value += 1

            ' Ledger opening balances are carried forward. Each ledger with a Type gets
            ' SUM(AmountD) minus SUM(AmountC) of the tblAccounts rows whose DrLID is that ledger;
            ' with Split Data, of those dated up to the cut-off above, as SplitData copies the rest.
            sql = "SELECT [LedgerID],[Type] FROM [" & SourceDB & "].[dbo].[tblLedger]"
            rsrec = db.ExcuteSelectQuery(sql, False)
            Application.DoEvents()
            pb2.Visible = True
            pb2.Value = 0
            pb2.Maximum = rsrec.Tables(0).Rows.Count

            For Each dr As DataRow In rsrec.Tables(0).Rows
                Try

                    If IsDBNull(dr("Type")) = False Then
                        sql = "SELECT SUM([AmountD])- SUM([AmountC]) as Balance FROM [" & SourceDB & "].[dbo].[tblAccounts] WHERE [DrLID]=" & dr("LedgerID").ToString
                        If chkSplitData.Checked Then
                            sql = sql & " AND [TrDate]<=@FynEndDate"
                        End If
                        Dim rs As DataSet = db.ExcuteSelectQuery(sql, False, New SqlClient.SqlParameter("@FynEndDate", FynEndDate))
                        For Each ldr As DataRow In rs.Tables(0).Rows
                            ' A null sum, which means the ledger has no matching rows, and a zero
                            ' balance both produce no opening entry.
                            If IsDBNull(ldr("Balance")) = False Then
                                If Val(ldr("Balance")) <> 0 Then
                                    Dim OBalL As Integer = dr("LedgerID")
                                    Dim OBalM As Integer = db.GetID("SELECT [LedgerID] FROM [" & SourceDB & "].[dbo].[tblLedger] WHERE [LedgerName]='OPENING BALANCE'")
                                    Dim DrLID, CrLID As Integer
                                    ' A Cr-type ledger is credited and the OPENING BALANCE ledger
                                    ' debited, with the balance negated so that a credit balance
                                    ' stays one; any other type is the reverse. The OPENING BALANCE
                                    ' ledger is looked up by name in the source database.
                                    Dim Amount As Double = Val(ldr("Balance"))
                                    ' For example, a Cr ledger with balance -500 is posted as 500,
                                    ' with OPENING BALANCE as the debit side; a Dr ledger with 300
                                    ' is debited 300 against OPENING BALANCE.
                                    If dr("Type") = "Cr" Then
                                        DrLID = OBalM
                                        CrLID = OBalL
                                        Amount = -Amount
                                    Else
                                        CrLID = OBalM
                                        DrLID = OBalL
                                    End If

                                    ' Each carried balance becomes two tblAccounts rows: a Dr row
                                    ' with AmountD and a Cr row with AmountC, each naming the
                                    ' other ledger as its counterpart. Both are dated the day
                                    ' after the old year's end (31-Dec-2025 gives 01-Jan-2026) and
                                    ' use the ledger id as VchId.
                                    Dim AccountID As Integer = db.GetMaxID("[AccountID]", "[" & DestDB & "].[dbo].[tblAccounts]")
                                    sql = "INSERT INTO [" & DestDB & "].[dbo].[tblAccounts] ([AccountID],[VchNo],[TrType],[ParentVoucher],[TrDate],[DrLID],[DrCr],[CrLID],[Particulars],[AmountD],[VchId],[Set],[SalesManID],[Narration],[CostCenterId]) VALUES(" & AccountID & "," & "''" & "," & "'" & "OpeningBalance" & "'," & "'" & "OpeningBalance" & "'," & "'" & FyEndDate.Date.AddDays(1) & "'," & DrLID & "," & "'Dr'" & "," & CrLID & "," & "'" & "Opening Balance" & "'," & Amount & "," & OBalL & ",0,0,'',1)"
                                    server.ExecuteQuery(sql)
                                    ' The id is fetched again after the first insert, so the
                                    ' second row gets its own AccountID.
                                    AccountID = db.GetMaxID("[AccountID]", "[" & DestDB & "].[dbo].[tblAccounts]")
                                    sql = "INSERT INTO [" & DestDB & "].[dbo].[tblAccounts] ([AccountID],[VchNo],[TrType],[ParentVoucher],[TrDate],[DrLID],[DrCr],[CrLID],[Particulars],[AmountC],[VchId],[Set],[SalesManID],[Narration],[CostCenterId]) VALUES(" & AccountID & "," & "''" & "," & "'" & "OpeningBalance" & "'," & "'" & "OpeningBalance" & "'," & "'" & FyEndDate.Date.AddDays(1) & "'," & CrLID & "," & "'Cr'" & "," & DrLID & "," & "'" & "Opening Balance" & "'," & Amount & "," & OBalL & ",0,0,'',1)"
                                    server.ExecuteQuery(sql)
                                End If
                            End If
                        Next
                    End If
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
                pb2.Value += 1
                Application.DoEvents()
            Next
            pb2.Visible = False

            'Migrate MnF
            sql = "DELETE FROM [" & DestDB & "].[dbo].[tblMnf]"
            ' The remaining master tables follow the same delete-then-insert pattern, each
            ' advancing pbar by one.
            server.ExecuteQuery(sql)
            sql = "INSERT INTO [" & DestDB & "].[dbo].[tblMnf] SELECT * FROM [" & SourceDB & "].[dbo].[tblMnf]"
            server.ExecuteQuery(sql)
            pbar.Value += 1

            'Migrate Cost Center
            sql = "DELETE FROM [" & DestDB & "].[dbo].[tblCostCenter]"
            server.ExecuteQuery(sql)
            sql = "INSERT INTO [" & DestDB & "].[dbo].[tblCostCenter] SELECT * FROM [" & SourceDB & "].[dbo].[tblCostCenter]"
            server.ExecuteQuery(sql)
            pbar.Value += 1

            'Migrate Area
            sql = "DELETE FROM [" & DestDB & "].[dbo].[tblArea]"
            server.ExecuteQuery(sql)
            sql = "INSERT INTO [" & DestDB & "].[dbo].[tblArea] SELECT * FROM [" & SourceDB & "].[dbo].[tblArea]"
            server.ExecuteQuery(sql)
            pbar.Value += 1


            'Size
            sql = "DELETE FROM [" & DestDB & "].[dbo].[tblSize]"
            server.ExecuteQuery(sql)
            sql = "INSERT INTO [" & DestDB & "].[dbo].[tblSize] SELECT * FROM [" & SourceDB & "].[dbo].[tblSize]"
            server.ExecuteQuery(sql)
            pbar.Value += 1


            'tblVchType
            sql = "DELETE FROM [" & DestDB & "].[dbo].[tblVchType]"
            server.ExecuteQuery(sql)
            sql = "INSERT INTO [" & DestDB & "].[dbo].[tblVchType] SELECT * FROM [" & SourceDB & "].[dbo].[tblVchType]"
            server.ExecuteQuery(sql)
            pbar.Value += 1

            'Migrate Units
            sql = "DELETE FROM [" & DestDB & "].[dbo].[tblUnit]"
            server.ExecuteQuery(sql)
            sql = "INSERT INTO [" & DestDB & "].[dbo].[tblUnit] SELECT * FROM [" & SourceDB & "].[dbo].[tblUnit]"
            server.ExecuteQuery(sql)
            pbar.Value += 1

            'tblSettings
            sql = "DELETE FROM [" & DestDB & "].[dbo].[tblSettings]"
            server.ExecuteQuery(sql)
            sql = "INSERT INTO [" & DestDB & "].[dbo].[tblSettings] SELECT * FROM [" & SourceDB & "].[dbo].[tblSettings]"
            server.ExecuteQuery(sql)
            pbar.Value += 1

            'Migrate UserPermissions
            sql = "DELETE FROM [" & DestDB & "].[dbo].[tblUserPermissions]"
            server.ExecuteQuery(sql)
            sql = "INSERT INTO [" & DestDB & "].[dbo].[tblUserPermissions] SELECT * FROM [" & SourceDB & "].[dbo].[tblUserPermissions]"
            server.ExecuteQuery(sql)
            pbar.Value += 1

            ' No delete comes first here, so the source rows are added to whatever the template
            ' holds. The UPDATE below has no WHERE, so every destination row gets the new code and
            ' dates, the old code as EOFCompanyCode, and EOFCompany 'True'.
            sql = "INSERT INTO [" & DestDB & "].[dbo].[tblCompanyMaster] SELECT * FROM [" & SourceDB & "].[dbo].[tblCompanyMaster]"
            server.ExecuteQuery(sql)
            sql = "UPDATE [" & DestDB & "].[dbo].[tblCompanyMaster] SET [CompanyCode] ='" & txtNewCompanyCode.Text.Replace("'", "''") & "',[FyStartDate]='" & dtpFyStartDate.Value & "',[FyEndDate]='" & dtpFyEndDate.Value & "',[EOFCompanyCode]='" & txtCompanyCode.Text.Replace("'", "''") & "',[EOFCompany]='" & "True" & "'"
            server.ExecuteQuery(sql)
            pbar.Value += 1
            Application.DoEvents()
            pbar.Visible = False
        Catch ex As Exception
            ' On failure, the UI is restored here because Apply only resets the cursor on its own
            ' error paths.
            pbar.Visible = False
            pb2.Visible = False
            btnApply.Enabled = True
            btnClose.Enabled = True
            Me.Cursor = Cursors.Arrow
            MsgBox(ex.Message)
            Return True
        End Try

        btnApply.Enabled = True
        btnClose.Enabled = True
    End Function
    ''' <summary>
    ''' Copies transactions dated on or after the split date into the new database. Each header
    ''' table is copied in one statement, then its detail rows are copied one header id at a time.
    ''' Source tables carry no database prefix, so they are read from the current database of the
    ''' clsdbConnect("") connection. Like MigrateData, it returns True only from its catch.
    ''' </summary>
    Function SplitData(ByVal SourceDB As String, ByVal DestDB As String) As Boolean
        Try
            DestDB = DestDB.Replace("]", "]]")
            Dim db As clsdbConnect = New clsdbConnect("")
            ' Rows dated before this are covered by the openings MigrateData made up to the end of
            ' the previous day.
            Dim tdate As Date = dtpSplitDate.Value
            btnApply.Enabled = False
            btnClose.Enabled = False

            Dim sql As String = ""
            ' Detail rows are fetched by the ids of the copied headers, so headers and details
            ' cover the same vouchers.
            sql = "INSERT INTO [" & DestDB & "].[dbo].[tblSales] SELECT * FROM [tblSales] WHERE [InvDate]>='" & tdate & "' ORDER BY [tblSales].[InvId]"
            db.ExecuteQuery(sql)
            sql = "SELECT [InvId] FROM [tblSales] WHERE [InvDate]>='" & tdate & "' ORDER BY [tblSales].[InvId]"

            Dim tblData As DataTable = db.GetDataTable(sql, False)
            For Each dr As DataRow In tblData.Rows
                sql = "INSERT INTO [" & DestDB & "].[dbo].[tblSalesDetails] SELECT * FROM  [tblSalesDetails]  WHERE [tblSalesDetails].[InvId]=" & dr("InvID").ToString
                db.ExecuteQuery(sql)

            Next

            sql = "INSERT INTO [" & DestDB & "].[dbo].[tblPurchase] SELECT * FROM [tblPurchase] WHERE [VchDate]>='" & tdate & "' ORDER BY [tblPurchase].[VchId]"
            db.ExecuteQuery(sql)
            sql = "SELECT [VchID] FROM [tblPurchase] WHERE [VchDate]>='" & tdate & "' ORDER BY [tblPurchase].[VchId]"
            tblData = db.GetDataTable(sql, False)
            For Each dr As DataRow In tblData.Rows
                sql = "INSERT INTO [" & DestDB & "].[dbo].[tblPurchaseDetails] SELECT * FROM [tblPurchaseDetails] WHERE  [tblPurchaseDetails].[VchID]=" & dr("VchID").ToString
                db.ExecuteQuery(sql)

            Next

            sql = "INSERT INTO [" & DestDB & "].[dbo].[tblStockJournal] SELECT *  FROM [tblStockJournal] WHERE [VchDate]>='" & tdate & "' ORDER BY [tblStockJournal].[VchId]"
            db.ExecuteQuery(sql)
            sql = "SELECT [VchID]  FROM [tblStockJournal] WHERE [VchDate]>='" & tdate & "' ORDER BY [tblStockJournal].[VchId]"
            tblData = db.GetDataTable(sql, False)
            For Each dr As DataRow In tblData.Rows
                sql = "INSERT INTO [" & DestDB & "].[dbo].[tblStockJournalDetails] SELECT *  FROM [tblStockJournalDetails] WHERE [tblStockJournalDetails].[VchId]=" & dr("VchID").ToString
                db.ExecuteQuery(sql)
            Next

            ' Stock history has no detail table and is copied directly, with its source StockHisId
            ' values.
            sql = "INSERT INTO [" & DestDB & "].[dbo].[tblStockHistory] SELECT *  FROM [tblStockHistory] WHERE [VchDate]>='" & tdate & "' ORDER BY [StockHisId]"
            db.ExecuteQuery(sql)

            sql = "INSERT INTO [" & DestDB & "].[dbo].[tblAccountsVoucher] SELECT *  FROM [tblAccountsVoucher] WHERE [VchDate]>='" & tdate & "' ORDER BY [VchId]"
            db.ExecuteQuery(sql)
            sql = "SELECT [VchID]  FROM [tblAccountsVoucher] WHERE [VchDate]>='" & tdate & "' ORDER BY [VchId]"
            tblData = db.GetDataTable(sql, False)
            For Each dr As DataRow In tblData.Rows
                sql = "INSERT INTO [" & DestDB & "].[dbo].[tblAccountsVoucherDetails] SELECT *  FROM [tblAccountsVoucherDetails] WHERE [tblAccountsVoucherDetails].[VchId]=" & dr("VchID").ToString
                db.ExecuteQuery(sql)
            Next

            ' The insert passes the date as a parameter, while the id query below embeds it as
            ' text; both filter on the same date.
            sql = "INSERT INTO [" & DestDB & "].[dbo].[tblJournal] SELECT *  FROM [tblJournal] WHERE [VchDate]>=@SplitDate ORDER BY [VchId]"
            db.ExecuteQuery(sql, New SqlClient.SqlParameter("@SplitDate", tdate))
            sql = "SELECT [VchID]  FROM [tblJournal] WHERE [VchDate]>='" & tdate & "' ORDER BY [VchId]"
            tblData = db.GetDataTable(sql, False)
            For Each dr As DataRow In tblData.Rows

                sql = "INSERT INTO [" & DestDB & "].[dbo].[tblJournalDetails] SELECT *  FROM [tblJournalDetails] WHERE [tblJournalDetails].[VchId]=" & dr("VchID").ToString
                db.ExecuteQuery(sql)
            Next
            ' Ledger postings from the split date onward join the opening-balance rows that
            ' MigrateData created.
            sql = "INSERT INTO [" & DestDB & "].[dbo].[tblAccounts] SELECT *  FROM [tblAccounts] WHERE [TrDate]>='" & tdate & "' ORDER BY [AccountID]"
            db.ExecuteQuery(sql)
        Catch ex As Exception
            btnApply.Enabled = True
            btnClose.Enabled = True
            Me.Cursor = Cursors.Arrow
            MsgBox(ex.Message)
            Return True
        End Try
        btnApply.Enabled = True
        btnClose.Enabled = True
    End Function


    Private Sub frmEOY_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Defaults assume calendar-year periods. For example, GCompanyCode ABC_2025 in 2025 gives
        ' new code ABC_2026, a year from 01-Jan-2026 to 31-Dec-2026 and a split date of
        ' 31-Dec-2025. A code without an underscore keeps the whole code as its prefix, so ABC
        ' gives ABC_2026.
        txtCompanyCode.Text = GCompanyCode
        txtCompanyName.Text = GCompanyName
        txtFySDate.Text = FyStartDate.ToString("dd-MMM-yyyy")
        txtFyEDate.Text = FyEndDate.ToString("dd-MMM-yyyy")
        ' InvariantCulture lets the English month abbreviation parse whatever the machine's
        ' culture is.
        dtpFyStartDate.Value = DateTime.ParseExact("01-Jan-" & Now.Year + 1, "dd-MMM-yyyy", CultureInfo.InvariantCulture)
        dtpFyEndDate.Value = DateTime.ParseExact("31-Dec-" & Now.Year + 1, "dd-MMM-yyyy", CultureInfo.InvariantCulture)
        Dim tmp() As String = GCompanyCode.Split("_")
        txtNewCompanyCode.Text = tmp(0) & "_" & Now.Year + 1
        dtpSplitDate.Value = DateTime.ParseExact("31-Dec-" & Now.Year, "dd-MMM-yyyy", CultureInfo.InvariantCulture)

        ' The option is shown only in barcode mode, the only branch of MigrateData that reads it.
        chkAvoidNegativeBatch.Visible = BarCode
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub bw_ProgressChanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles bw.ProgressChanged

    End Sub

    Private Sub bw_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bw.RunWorkerCompleted

    End Sub

    Private Sub bw_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bw.DoWork

    End Sub

    ''' <summary>
    ''' The same checkbox also sets the balance cut-off in MigrateData and decides whether Apply
    ''' runs SplitData.
    ''' </summary>
    Private Sub chkSplitData_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSplitData.CheckedChanged
        dtpSplitDate.Enabled = chkSplitData.Checked
    End Sub
End Class
