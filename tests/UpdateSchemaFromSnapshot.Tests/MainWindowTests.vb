Imports System.IO

<Collection("Server")>
Public Class MainWindowTests
    Private ReadOnly Sql As SqlServerFixture

    Public Sub New(fixture As SqlServerFixture)
        Sql = fixture
    End Sub

    ''' <summary>
    ''' Clicks Cancel at most once, and only after the hidden log shows the snapshot read has begun,
    ''' so the cancel arrives during the compare. clicked is ByRef so the flag survives between
    ''' timer ticks. The click is posted because a confirmation box opened inside the tick would
    ''' leave PumpUntil's busy flag set, and later ticks could not answer it.
    ''' </summary>
    Private Shared Sub ClickCancelOnceComparing(form As frmMain, ByRef clicked As Boolean)
        If clicked OrElse Not form.rtxtHidden.Text.Contains("Attempting to read from snapshot file") Then Return
        clicked = True
        Post(AddressOf form.btnCancel.PerformClick)
    End Sub

    ''' <summary>
    ''' Backup files are matched in the server's data folder by the upper-cased database name, e.g.
    ''' ShopOk gives SHOPOK_PREUPDATE_BACKUP_*.BAK.
    ''' </summary>
    Private Function Backups(db As String) As String()
        Return Directory.GetFiles(Sql.DataFolder, db.ToUpper() & "_PREUPDATE_BACKUP_*.BAK")
    End Function

    <Fact>
    Public Sub UpdateBacksUpChangesSchemaShowsCaptionsAndWritesSucceeded()
        Sql.CreateShop("ShopOk")
        Dim props = Sql.Props("ShopOk")
        props.Caption = "Updating Shop"
        props.ClosingCaption = "Shop is up to date"
        Dim form = NewMain(props)
        ' topCaption keeps only the first caption seen, and barTexts records each non-zero bar
        ' value beside the bar's text.
        Dim topCaption As String = Nothing, barTexts As New List(Of String)
        RunMain(form, Sub()
                          If topCaption Is Nothing Then topCaption = form.lblUpdatingDatabase.Text
                          ' An entry looks like "40 %|40 %", so the later check that both halves
                          ' are equal shows the bar's text follows its value.
                          If form.ProgressBar.Value1 > 0 Then barTexts.Add(form.ProgressBar.Value1 & " %|" & form.ProgressBar.Text)
                      End Sub)

        Assert.Equal("Updating Shop", topCaption)
        Assert.NotEmpty(barTexts)
        Assert.All(barTexts, Sub(pair) Assert.Equal(pair.Split("|"c)(0), pair.Split("|"c)(1)))
        Assert.Equal("Shop is up to date", form.lblCompletionCaption.Text)
        ' The registry value named after the database under SOFTWARE\UsfsTests is expected to be 1
        ' after success; the failure tests expect 0.
        Assert.Equal(1, CInt(SqlServerFixture.RegistryResult("ShopOk")))
        Assert.Single(Backups("ShopOk"))
        Assert.Equal(1, CInt(Sql.Execute("ShopOk", "SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = 'Orders'")))
        Assert.Equal(1, CInt(Sql.Execute("ShopOk", "SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = 'Customers' AND COLUMN_NAME = 'Email'")))
        Assert.Contains("CREATE TABLE [dbo].[Orders]", File.ReadAllText(AppDir() & "output.sql"))
        Assert.True(New AsyncDatabaseMethods().LoadSnapshotFile(Nothing, New RedGate.SQLCompare.Engine.Database(), Nothing, Nothing))
    End Sub

    <Fact>
    Public Sub BackupSettingsDecideWhetherAndWhereToBackUp()
        Sql.CreateShop("ShopSettings")
        Dim form = NewMain(Sql.Props("ShopSettings"))
        Dim run As Boolean, folder As String = ""
        ' With no settings row, the backup folder is expected to be the server's data folder with
        ' a trailing separator.
        Dim dataFolder As String = Sql.DataFolder & Path.DirectorySeparatorChar

        ' GetBackupInfo fills run and folder ByRef from globalconfig. The four calls cover no row,
        ' an explicit path, a NULL path and a suppressed backup.
        form.GetBackupInfo(run, folder)
        Assert.True(run)
        Assert.Equal(dataFolder, folder)

        Sql.Execute("ShopSettings", "INSERT INTO globalconfig (SuppressPreUpdateBackup, PreUpdateBackupFilePath) VALUES (0, '/srv/backups/')")
        form.GetBackupInfo(run, folder)
        Assert.True(run)
        Assert.Equal("/srv/backups/", folder)

        Sql.Execute("ShopSettings", "UPDATE globalconfig SET PreUpdateBackupFilePath = NULL")
        ' folder is cleared so the check proves that a NULL path makes GetBackupInfo write the
        ' default folder again, instead of just leaving the earlier value.
        folder = ""
        form.GetBackupInfo(run, folder)
        Assert.Equal(dataFolder, folder)

        Sql.Execute("ShopSettings", "UPDATE globalconfig SET SuppressPreUpdateBackup = 1")
        ' A sentinel value shows that a suppressed backup leaves folder unwritten.
        folder = "unchanged"
        form.GetBackupInfo(run, folder)
        Assert.False(run)
        Assert.Equal("unchanged", folder)
        form.Dispose()
    End Sub

    <Fact>
    Public Sub CancelledBackupAsksThenTheUpdateCarriesOn()
        Sql.CreateShop("ShopNoBackup")
        Dim form = NewMain(Sql.Props("ShopNoBackup"))
        Dim asked As Boolean
        RunMain(form, Sub()
                          ' asked stops a second click from being posted while the first is
                          ' pending.
                          If form.btnCancelBackup.Visible AndAlso Not asked Then
                              asked = True
                              Post(AddressOf form.btnCancelBackup.PerformClick)
                          End If
                          ' The Cancel confirmation is answered Yes whenever it is open. The test
                          ' then expects no backup file and a recorded success, so the update goes
                          ' on without a backup.
                          Answer("Cancel", DialogResult.Yes)
                      End Sub)

        Assert.True(asked)
        Assert.Empty(Backups("ShopNoBackup"))
        Assert.Equal(1, CInt(SqlServerFixture.RegistryResult("ShopNoBackup")))
    End Sub

    <Fact>
    Public Sub ScriptBatchesRunAndTheirPrintOutputIsLoggedByTag()
        Sql.CreateShop("ShopScripts", suppressBackup:=True)
        Dim props = Sql.Props("ShopScripts")
        props.PreUpdateSQLFilePath = Path.GetTempFileName()
        ' The script has two GO-separated batches. The first inserts a row and prints with a
        ' <COMP> tag, and the second prints with <SKIP>. The assertions expect both messages in
        ' the log without the <COMP> tag text.
        File.WriteAllText(props.PreUpdateSQLFilePath, "INSERT INTO Customers (Id, Name) VALUES (2, N'Bob')" & vbCrLf & "PRINT '<COMP>Bob added'" & vbCrLf & "GO" & vbCrLf & "PRINT '<SKIP>Nothing to skip'" & vbCrLf & "GO")
        Dim form = NewMain(props)
        Dim log As String = ""
        ' The log is copied on every tick, so the last text seen before the form is disposed and
        ' RunMain returns is kept.
        RunMain(form, Sub() log = form.rtxtHidden.Text)

        Assert.Equal(1, CInt(SqlServerFixture.RegistryResult("ShopScripts")))
        Assert.Contains("Running SQL Script File " & props.PreUpdateSQLFilePath, log)
        Assert.Contains("Bob added", log)
        Assert.Contains("Nothing to skip", log)
        Assert.Contains("Compatibility level set to 100", log)
        Assert.DoesNotContain("<COMP>", log)
        ' The log is upper-cased first, so exactly one CHANGED DATABASE CONTEXT message is counted
        ' whatever its casing.
        Assert.Equal(1, Text.RegularExpressions.Regex.Matches(log.ToUpper(), "CHANGED DATABASE CONTEXT").Count)
        Assert.Equal(2, CInt(Sql.Execute("ShopScripts", "SELECT COUNT(*) FROM Customers")))
    End Sub

    <Fact>
    Public Sub CancelDuringTheCompareAsksStopsAndFails()
        Sql.CreateShop("ShopCancel", suppressBackup:=True)
        Dim form = NewMain(Sql.Props("ShopCancel"))
        Dim clicked As Boolean, failedShown As Boolean, log As String = ""
        ' Once the failure dialog shows, it gets OK, which PumpUntil's note describes as Quit, so
        ' the main form can close and the pump can end.
        RunMain(form, Sub()
                          log = form.rtxtHidden.Text
                          ClickCancelOnceComparing(form, clicked)
                          Answer("Cancel", DialogResult.Yes)
                          Dim failed = FailedDialog()
                          If failed IsNot Nothing Then
                              failedShown = True
                              Post(AddressOf failed.btnOK.PerformClick)
                          End If
                      End Sub)

        Assert.True(failedShown)
        Assert.Contains("The operation was cancelled", log)
        ' A registry 0 and no Orders table show that the cancelled compare left the schema
        ' untouched.
        Assert.Equal(0, CInt(SqlServerFixture.RegistryResult("ShopCancel")))
        Assert.Equal(0, CInt(Sql.Execute("ShopCancel", "SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = 'Orders'")))
    End Sub

    <Fact>
    Public Sub CancelAnsweredNoLetsTheUpdateAndItsScriptsRunOn()
        Sql.CreateShop("ShopCancelNo", suppressBackup:=True)
        Dim props = Sql.Props("ShopCancelNo")
        props.PostUpdateSQLFilePath = Path.GetTempFileName()
        File.WriteAllText(props.PostUpdateSQLFilePath, "INSERT INTO Customers (Id, Name) VALUES (2, N'Bob')" & vbCrLf & "GO" & vbCrLf & "INSERT INTO Customers (Id, Name) VALUES (3, N'Cy')")
        Dim form = NewMain(props)
        Dim clicked As Boolean
        RunMain(form, Sub()
                          ClickCancelOnceComparing(form, clicked)
                          ' Answering No is expected to resume the update, so both inserts of the
                          ' post-update script run, taking one customer to three.
                          Answer("Cancel", DialogResult.No)
                      End Sub)

        Assert.True(clicked)
        Assert.Equal(1, CInt(SqlServerFixture.RegistryResult("ShopCancelNo")))
        Assert.Equal(3, CInt(Sql.Execute("ShopCancelNo", "SELECT COUNT(*) FROM Customers")))
    End Sub

    <Fact>
    Public Sub FailingSynchronisationBatchIsLoggedWithItsSqlAndRolledBack()
        Sql.CreateShop("ShopBadSync", suppressBackup:=True)
        Dim snapshot As String = AppDir() & "Snapshot.snp", original As String = File.ReadAllText(snapshot)
        ' Marking the snapshot's Email column non-nullable makes adding it to the Customers table,
        ' which already has a row, fail. The Finally restores the file for later tests.
        File.WriteAllText(snapshot, original.Replace("""Email"" Type=""nvarchar(100)"" Nullable=""true""", """Email"" Type=""nvarchar(100)"" Nullable=""false"""))
        Dim form = NewMain(Sql.Props("ShopBadSync"))
        Dim log As String = ""
        Try
            RunMain(form, Sub()
                              log = form.rtxtHidden.Text
                              Answer("File Save Error", DialogResult.OK)
                              Dim failed = FailedDialog()
                              If failed IsNot Nothing Then Post(AddressOf failed.btnOK.PerformClick)
                          End Sub)
        Finally
            File.WriteAllText(snapshot, original)
        End Try

        Assert.Contains("SQL Execution Failed", log)
        Assert.Contains("ALTER TABLE [dbo].[Customers] ADD [Email] nvarchar(100) NOT NULL", log)
        Assert.Equal(0, CInt(SqlServerFixture.RegistryResult("ShopBadSync")))
        ' No Orders table afterwards shows the statements before the failing one were rolled back
        ' with it.
        Assert.Equal(0, CInt(Sql.Execute("ShopBadSync", "SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = 'Orders'")))
    End Sub

    <Fact>
    Public Sub FailureWritesTheRtfLogRetriesMinimisesAndQuits()
        Sql.CreateShop("ShopFails", suppressBackup:=True)
        Dim preSql As String = Path.GetTempFileName()
        ' The first batch creates Extras and the second reads a missing table, so the script fails
        ' after a change; the final check expects Extras to be gone.
        File.WriteAllText(preSql, "CREATE TABLE Extras (Id int NULL)" & vbCrLf & "GO" & vbCrLf & "SELECT * FROM NoSuchTable")
        Dim props = Sql.Props("ShopFails")
        props.PreUpdateSQLFilePath = preSql
        ' The log's name has minute resolution: an earlier test's log would keep this one from being saved.
        Array.ForEach(Directory.GetFiles(Path.GetDirectoryName(AppDir() & "x"), "*.rtf"), AddressOf File.Delete)
        Dim form = NewMain(props)
        ' last holds the dialog handled most recently, so a dialog seen on several ticks is
        ' counted once and each new instance counts as another showing.
        Dim shown As Integer, last As frmFailed = Nothing
        RunMain(form, Sub()
                          Answer("File Save Error", DialogResult.OK)
                          Dim failed = FailedDialog()
                          If failed Is Nothing OrElse failed Is last Then Return
                          last = failed
                          shown += 1
                          ' Retry, Close, a close-box Cancel and finally OK are used in turn. With
                          ' exactly four showings expected, each of the first three routes must
                          ' lead to another attempt.
                          Select Case shown
                              Case 1 : Post(AddressOf failed.btnRetry.PerformClick)
                              Case 2 : Post(AddressOf failed.Close)
                              ' The close box as Windows reports it: the result is Cancel when closing starts.
                              Case 3 : failed.DialogResult = DialogResult.Cancel
                              Case Else : Post(AddressOf failed.btnOK.PerformClick)
                          End Select
                      End Sub)

        Assert.Equal(4, shown)
        Assert.Equal(0, CInt(SqlServerFixture.RegistryResult("ShopFails")))
        ' RTFFilePath names the saved failure log, which must begin with the RTF header and
        ' contain the failing SQL.
        Dim rtf As String = File.ReadAllText(form.RTFFilePath)
        Assert.StartsWith("{\rtf1", rtf)
        Assert.Contains("Database Update Failed.", rtf)
        Assert.Contains("SQL: ", rtf)
        Assert.Contains("SELECT * FROM NoSuchTable", rtf)
        Assert.Equal(0, CInt(Sql.Execute("ShopFails", "SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = 'Extras'")))
    End Sub

    <Fact>
    Public Sub FailingPostUpdateScriptFailsTheUpdate()
        Sql.CreateShop("ShopPostFails", suppressBackup:=True)
        Dim props = Sql.Props("ShopPostFails")
        props.PostUpdateSQLFilePath = Path.GetTempFileName()
        File.WriteAllText(props.PostUpdateSQLFilePath, "SELECT * FROM NoSuchTable")
        Dim form = NewMain(props)
        Dim failedShown As Boolean
        RunMain(form, Sub()
                          Answer("File Save Error", DialogResult.OK)
                          Dim failed = FailedDialog()
                          If failed Is Nothing Then Return
                          failedShown = True
                          Post(AddressOf failed.btnOK.PerformClick)
                      End Sub)

        Assert.True(failedShown)
        Assert.Equal(0, CInt(SqlServerFixture.RegistryResult("ShopPostFails")))
    End Sub

    <Fact>
    Public Sub DraggingMovesTheWindowButNotOffTheScreen()
        Dim form = NewMain(Sql.Props("master"))
        ' The load timer is disabled so showing the form starts no update against master.
        form.tmrLoad.Enabled = False
        form.Show()
        form.Location = New Drawing.Point(100, 100)
        ' Pressing at (10,10) and moving to (30,25) shifts the window by (20,15), from (100,100)
        ' to (120,115).
        form.MouseDownCode(New MouseEventArgs(MouseButtons.Left, 1, 10, 10, 0))
        form.MouseMoveCode(New MouseEventArgs(MouseButtons.Left, 0, 30, 25, 0))
        form.MouseUpCode()
        Assert.Equal(New Drawing.Point(120, 115), form.Location)

        form.MouseDownCode(New MouseEventArgs(MouseButtons.Left, 1, 10, 10, 0))
        ' A move to x = -490 is a shift of -500, which would put the window at x = -380, off the
        ' screen, so the location must stay at (120,115).
        form.MouseMoveCode(New MouseEventArgs(MouseButtons.Left, 0, 10 - 500, 10, 0))
        form.MouseUpCode()
        Assert.Equal(New Drawing.Point(120, 115), form.Location)
        form.Close()
    End Sub
End Class
