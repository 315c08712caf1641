' Runs an unattended database schema update from a single WinForms window. On the first tmrLoad
' tick it reads the backup settings and may back the database up through SMO. It then runs a
' compatibility script, an optional helper script, an optional pre-update script, the schema
' compare and an optional post-update script. ExecuteFile splits each SQL script into batches on
' GO lines and runs them, usually inside one transaction, returning an exception instead of
' throwing one. Every step sends progress and log text to the shared UIQueue, which only
' tmrUI_Tick drains into the progress bar and the two rich text logs, so code that waits on the
' queue must pump events. On failure the hidden log is saved as RTF and a dialog offers retry,
' ignore or quit; the outcome goes into a registry DWORD before the form closes.
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.Strings
Imports Microsoft.VisualBasic.FileIO
Imports Telerik.WinControls.UI
Imports Telerik.WinControls
Imports Telerik.WinControls.RichTextEditor
Imports Telerik.WinControls.RichTextEditor.UI
Imports Telerik.WinForms
Imports Telerik.WinForms.Documents
Imports Telerik.WinForms.Documents.Model

Public Class frmMain
    ''' <summary>
    ''' Supplies every connection detail, script path, caption and registry setting used here; Load
    ''' and tmrLoad_Tick read it without a null check, so it must be set before the form loads.
    ''' </summary>
    Public Property Props As clsFormProps
    ''' <summary>
    ''' OnInfoMessage sets this the first time a changed-database-context message arrives and
    ''' nothing resets it, so later scripts and retries do not show that line again.
    ''' </summary>
    Dim booPrintedDatabaseName As Boolean = False 'Used in conjunction with the PRINT command of SQL
    ''' <summary>
    ''' Only btnCancelBackup_Click sets this, and BackupOnInfoMessage reads it at each percent
    ''' notification; BackupDatabase clears it first, and tmrLoad_Tick reads it afterwards to tell a
    ''' cancelled backup from a failed one.
    ''' </summary>
    Dim booBackupCancelled As Boolean
    ''' <summary>
    ''' Kept at form level so BackupOnInfoMessage can call Abort on the backup that is running.
    ''' </summary>
    Dim oBackup As Backup
    ''' <summary>
    ''' WriteRegistryValue stores these values as a DWORD, so readers of that key see Failed as 0,
    ''' Succeeded as 1 and Cancelled as 2.
    ''' </summary>
    Private Enum UpdateResult
        Failed = 0
        Succeeded
        Cancelled
    End Enum
    ''' <summary>
    ''' Set by btnCancel_Click; ExecuteFile checks it after each batch and OnInfoMessage on each
    ''' message, and tmrLoad_Tick clears it at the start of every attempt.
    ''' </summary>
    Private booMainCancelButtonPressed As Boolean

    ''' <summary>
    ''' FIFO list of pending UI updates, filled by AddStatusText and SetProgressBar and emptied only
    ''' by tmrUI_Tick; the failure path spins on DoEvents until it is empty so the logs are complete
    ''' before export.
    ''' </summary>
    Dim UIQueue As New List(Of UIQueueItem)

    'Variables that will help toggle font styles
    Dim FF As New Telerik.WinControls.RichTextEditor.UI.FontFamily("Tahoma")

    ''' <summary>
    ''' Holds one entry per log control, keyed by control name; tmrLoad_Tick clears it and
    ''' ConfigRichTextBox adds the entries again on every attempt.
    ''' </summary>
    Dim rtf_info As New List(Of RTFCurrentSettings)

    ''' <summary>
    ''' Stays Nothing until the first schema compare starts; btnCancel_Click relies on that to
    ''' decide whether a cancel takes effect at once.
    ''' </summary>
    Dim Schema As clsRedgateSchemaCompare

    ''' <summary>
    ''' Per-control log state for AddLog: the format of the text waiting to be written, that text,
    ''' the document editor that inserts it, and whether text is held back until the format changes.
    ''' </summary>
    Public Class RTFCurrentSettings

        Private _CTRLName As String
        Public Property CTRLName() As String
            Get
                Return _CTRLName
            End Get
            Set(ByVal value As String)
                _CTRLName = value
            End Set
        End Property

        Private _Format As clsFormat
        Public Property Format() As clsFormat
            Get
                Return _Format
            End Get
            Set(ByVal value As clsFormat)
                _Format = value
            End Set
        End Property

        Private _DOCEditor As RadDocumentEditor
        Public Property DOCEditor() As RadDocumentEditor
            Get
                Return _DOCEditor
            End Get
            Set(ByVal value As RadDocumentEditor)
                _DOCEditor = value
            End Set
        End Property

        Private _BuiltUpText As String = ""
        Public Property BuiltUpText() As String
            Get
                Return _BuiltUpText
            End Get
            Set(ByVal value As String)
                _BuiltUpText = value
            End Set
        End Property

        Private _DelayWrite As Boolean
        Public Property DelayWrite() As Boolean
            Get
                Return _DelayWrite
            End Get
            Set(ByVal value As Boolean)
                _DelayWrite = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Pairs a colour with a font weight so AddLog can tell whether a new line needs the same
    ''' styling as the pending text.
    ''' </summary>
    Public Class clsFormat
        Implements IComparable, ICloneable

        Private _CurrentWeight As FontWeight
        Public Property CurrentWeight() As FontWeight
            Get
                Return _CurrentWeight
            End Get
            Set(ByVal value As FontWeight)
                _CurrentWeight = value
            End Set
        End Property

        Private _CurrentColour As System.Drawing.Color
        Public Property CurrentColour() As System.Drawing.Color
            Get
                Return _CurrentColour
            End Get
            Set(ByVal value As System.Drawing.Color)
                _CurrentColour = value
            End Set
        End Property

        ''' <summary>
        ''' Returns -1 when both colour and weight match and 0 otherwise, including when obj is not
        ''' a clsFormat; AddLog reads a nonzero result as same format. Black bold against black bold
        ''' gives -1, and black bold against black regular gives 0.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            Dim objFormat As clsFormat = TryCast(obj, clsFormat)
            If objFormat Is Nothing Then Return 0
            If objFormat.CurrentColour = Me.CurrentColour AndAlso objFormat.CurrentWeight = Me.CurrentWeight Then
                Return -1
            Else
                Return 0
            End If
        End Function

        ''' <summary>
        ''' Copies both properties into a new instance, which AddLog stores so the kept format is
        ''' not the object it just built.
        ''' </summary>
        Public Function Clone() As Object Implements ICloneable.Clone
            Return MemberwiseClone()
        End Function

    End Class

    Private Delegate Sub ProgBarSet(intVal As Integer)

    ''' <summary>
    ''' A hidden entry goes only to the hidden log. A visible one is queued for both logs, hidden
    ''' first, so rtxtHidden holds the full record that is exported to RTF on failure. Nothing is
    ''' drawn here; tmrUI_Tick writes the entries later.
    ''' </summary>
    Public Sub AddStatusText(ByVal booHidden As Boolean, ByVal strText As String, ByVal Type As clsRedgateSchemaCompare.StatusType, ByVal Colour As Drawing.Color)
        If booHidden Then
            UIQueue.Add(New UIQueueItem(UIQueueItem.QueueItemTypeEnum.HiddenWindowLog, strText, Colour, Type))
        Else
            UIQueue.Add(New UIQueueItem(UIQueueItem.QueueItemTypeEnum.HiddenWindowLog, strText, Colour, Type))
            UIQueue.Add(New UIQueueItem(UIQueueItem.QueueItemTypeEnum.MainWindowLog, strText, Colour, Type))
        End If
    End Sub

    ''' <summary>
    ''' Writes the label right away instead of going through UIQueue.
    ''' </summary>
    Public Sub UpdateStatusText(ByVal strText As String)
        SetStatusLabelText(strText)
    End Sub

    ''' <summary>
    ''' Handles Red Gate status events. A message that is already on the label is not logged again,
    ''' and new messages go only to the hidden log. A percentage outside 0 to 100, such as -1,
    ''' leaves the bar alone.
    ''' </summary>
    Public Sub StatusCallback(ByVal sender As Object, ByVal e As RedGate.Shared.Utils.StatusEventArgs)
        If e.Message <> "" AndAlso e.Message <> lblCurrent.Text Then
            AddStatusText(True, e.Message, clsRedgateSchemaCompare.StatusType.SmallText, Drawing.Color.Black)
            UpdateStatusText(e.Message)
        End If
        If e.Percentage > -1 And e.Percentage <= 100 Then
            SetProgressBar(e.Percentage)
        End If
    End Sub

    ''' <summary>
    ''' The value is queued rather than set, so it appears at the next tmrUI tick.
    ''' </summary>
    Public Sub SetProgressBar(ByVal intVal As Integer)
        UIQueue.Add(New UIQueueItem(UIQueueItem.QueueItemTypeEnum.ProgressBarValue, intVal))
    End Sub

    ''' <summary>
    ''' Runs a script file, or with SQLPassed the SQL text held in strPath, against the configured
    ''' database. Errors come back as the return value instead of being thrown, and Nothing means
    ''' every batch succeeded. Without SkipTransaction all batches share one transaction, which is
    ''' rolled back on the first failure or cancel and committed only after the last batch.
    ''' </summary>
    Public Function ExecuteFile(ByVal strPath As String, Optional ByVal SQLPassed As Boolean = False,
                                Optional ByVal SkipTransaction As Boolean = False) As Exception
        Dim server As Server, database As Database
        Dim sqlConnection As ServerConnection
        Dim booInTransaction As Boolean
        Dim ServerConnectionString As String
        Dim sqlString As String, databaseException As Exception = Nothing
        'swap to decimal so fractions are returned in division
        Dim intNumCommands As Decimal
        Dim intCurrentCommand As Decimal
        Dim newValue As Decimal
        Dim ExecSQLText() As String

        ' Every exit path passes through Finally, which resets the main progress bar.
        Try
            'In case we're being hammered by the user trying to cancel us to death ;-)
            Application.DoEvents()

            If SQLPassed = False Then
                AddStatusText(False, "Running SQL Script File " & strPath, clsRedgateSchemaCompare.StatusType.Header, Drawing.Color.Green)
            End If

            ' Builds the server name, adding the port after a comma when IncludePort is set:
            ' Location SRV01 with port 1433 gives "SRV01, 1433".
            ServerConnectionString = Props.DatabaseDetails.Location & IIf(Props.DatabaseDetails.IncludePort, (", " & Props.DatabaseDetails.Port.ToString()), "")
            ' Integrated security connects with the Windows login; otherwise the stored user name
            ' and password go to SMO.
            If Props.DatabaseDetails.UseIntegratedSecurity Then
                sqlConnection = New ServerConnection(ServerConnectionString)
            Else
                sqlConnection = New ServerConnection(ServerConnectionString, Props.DatabaseDetails.UserName, Props.DatabaseDetails.Password)
            End If

            'Connect to server
            server = New Server(sqlConnection)
            AddStatusText(False, "Server is set as " & sqlConnection.ServerInstance, clsRedgateSchemaCompare.StatusType.SmallText, Drawing.Color.Green)
            Application.DoEvents()

            'Actually run it
            Dim SQLtoExecute As String
            ' With SQLPassed the argument is the script text itself, which lets the compatibility
            ' check run straight from a resource string.
            If SQLPassed Then
                SQLtoExecute = strPath
            Else
                'Get the file and execute the SQL within it..
                Using oSR As IO.StreamReader = IO.File.OpenText(strPath)
                    SQLtoExecute = oSR.ReadToEnd()
                End Using
            End If

            ' Each element becomes one ExecuteNonQuery call and one step of the progress bar.
            ExecSQLText = Regex_SQL_GO_Split(SQLtoExecute)

            ' The batch count is held as a Decimal so the progress division below keeps its
            ' fraction.
            intNumCommands = ExecSQLText.GetUpperBound(0) + 1


            With server
                ' While the batches run, PRINT and other info messages are routed to
                ' OnInfoMessage.
                AddHandler .ConnectionContext.InfoMessage, AddressOf OnInfoMessage
                'Provide a nice message if the database doesn't exist..
                Try
                    ' SMO returns Nothing for an unknown name; any exception from the lookup is
                    ' kept as the inner exception of the clearer error below.
                    database = .Databases(Props.DatabaseDetails.Database)
                Catch ex As Exception
                    databaseException = ex
                End Try
                If database Is Nothing Then _
                    Throw new Exception("The database " & Props.DatabaseDetails.Database & " doesn't exist on " & Props.DatabaseDetails.Location, databaseException)

                ' This method drives the bar directly, not through UIQueue, and the DoEvents after
                ' each batch lets it repaint.
                With ProgressBar
                    .Minimum = 0
                    .Maximum = 100
                    .Value1 = 0
                End With

                ' The compatibility check passes SkipTransaction, so each of its batches commits
                ' on its own.
                If SkipTransaction = False Then
                    .ConnectionContext.BeginTransaction()
                    booInTransaction = True
                End If
                For Each sqlString In ExecSQLText
                    Try
                        database.ExecuteNonQuery(sqlString)
                        'Progress bar
                        intCurrentCommand = intCurrentCommand + 1
                        ' Percent done after this batch: with 3 batches the first gives 1 / 3 *
                        ' 100 = 33.33, which Convert.ToInt32 rounds to 33, and the second gives
                        ' 66.67, which rounds to 67.
                        newValue = intCurrentCommand / intNumCommands * 100

                        ProgressBar.Value1 = Convert.ToInt32(newValue)
                        Application.DoEvents()
                        ' A cancel is honoured only between batches; the exception lands in the
                        ' Catch below, which logs the batch and rolls back.
                        If booMainCancelButtonPressed Then
                            Throw new Exception("The operation was cancelled")
                        End If
                    Catch ex As Exception
                        AddStatusText(False, "SQL: " & sqlString, clsRedgateSchemaCompare.StatusType.SmallText, Drawing.Color.DarkSlateGray)
                        AddStatusText(False, ex.Message, clsRedgateSchemaCompare.StatusType.SmallText, Drawing.Color.OrangeRed)
                        If ex.InnerException IsNot Nothing Then _
                            AddStatusText(False, ex.InnerException.Message, clsRedgateSchemaCompare.StatusType.SmallText,
                                          Drawing.Color.DarkRed)
                        ' The flag is cleared after the rollback so the outer Catch does not roll
                        ' back a second time.
                        If booInTransaction Then
                            server.ConnectionContext.RollBackTransaction()
                            booInTransaction = False
                        End If
                        ' Passes the error to the outer Catch, which turns it into the return
                        ' value.
                        Throw ex
                    End Try
                Next
                If booInTransaction Then
                    server.ConnectionContext.CommitTransaction()
                    booInTransaction = False
                End If
                ' Reached only on the success path; the handler is attached to this call's own
                ' Server object.
                RemoveHandler .ConnectionContext.InfoMessage, AddressOf OnInfoMessage
            End With

            AddStatusText(False, "SQL Script Execution Completed without errors." & vbNewLine, clsRedgateSchemaCompare.StatusType.Header, Drawing.Color.Green)

        Catch ex As Exception
            ' The transaction is still open here only when something fails after BeginTransaction
            ' but outside the per-batch Catch, such as the commit.
            If booInTransaction Then
                server.ConnectionContext.RollBackTransaction()
                booInTransaction = False
            End If
            Return ex
        Finally
            ProgressBar.Value1 = 0
            ProgressBar.Maximum = 100
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Takes a full backup of the configured database into strPath while the backup panel covers
    ''' the form. Returns Nothing on success, or the exception, which is also logged. The main
    ''' cancel button and progress bar are disabled for the duration and restored in Finally.
    ''' </summary>
    Public Function BackupDatabase(ByVal strPath As String) As Exception
        Dim server As Server
        Dim sqlConnection As ServerConnection
        Dim ServerConnectionString As String
        Dim database As Database
        Dim databaseException As Exception = Nothing, strBackup As String
        ' Saved so that Finally restores the button's earlier state instead of simply enabling it.
        Dim booEnabledState As Boolean = Me.btnCancel.Enabled
        Try
            'Make the backup panel visible and bring to front..
            pnlBackup.Visible = True
            pnlBackup.BringToFront()

            With pgrBackup
                .Minimum = 0
                .Maximum = 100
                .Value1 = 0
            End With

            'Disable the cancel button..
            btnCancel.Enabled = False
            'Disable the progress bar...
            ProgressBar.Enabled = False
            'Indicate that our label is available..
            booBackupCancelled = False

            lblBackingUpDatabase.Text = "Backing up " & Props.Database & " database..."
            Application.DoEvents()

            'Connect to server
            ServerConnectionString = Props.DatabaseDetails.Location & IIf(Props.DatabaseDetails.IncludePort, (", " & Props.DatabaseDetails.Port.ToString()), "")

            If Props.DatabaseDetails.UseIntegratedSecurity Then
                sqlConnection = New ServerConnection(ServerConnectionString)
            Else
                sqlConnection = New ServerConnection(ServerConnectionString, Props.DatabaseDetails.UserName, Props.DatabaseDetails.Password)
            End If
            server = New Server(sqlConnection)
            Application.DoEvents()

            'Get handle to database..
            With server
                Try
                    database = .Databases(Props.DatabaseDetails.Database)
                Catch ex As Exception
                    databaseException = ex
                End Try
                If database Is Nothing Then _
                    Throw new Exception("The database " & Props.DatabaseDetails.Database & " doesn't exist on " & Props.DatabaseDetails.Location, databaseException)
                ' strPath is prefixed as-is, so it has to end with a directory separator. The
                ' upper-cased timestamp uses HH, a 24-hour clock, so an afternoon backup does not
                ' overwrite the morning's.
                strBackup = strPath & database.Name.ToUpper() & "_PREUPDATE_BACKUP_" & Now.ToString("dd-MMM-yyyy HHmm").ToUpper() &
                            ".BAK"
            End With

            ' SqlBackup blocks until the backup ends. Progress reaches the UI only through
            ' PercentComplete, whose handler also pumps events so the cancel button can be
            ' clicked.
            oBackup = New Backup
            AddHandler oBackup.PercentComplete, AddressOf BackupOnInfoMessage
            With oBackup
                ' Raises PercentComplete at every 1 percent, which is also how often a cancel
                ' request is checked.
                .PercentCompleteNotification = 1
                .Incremental = False
                .Database = database.Name
                .Action = BackupActionType.Database
                .Devices.Add(new BackupDeviceItem(strBackup, DeviceType.File))
                ' Initialize and FormatMedia make the file hold only this backup set even when a
                ' file with that name already exists. Checksum adds page checksums, and
                ' ContinueAfterError lets the backup continue past checksum errors.
                .Initialize = True
                .Checksum = True
                .ContinueAfterError = True
                .FormatMedia = True
                .SkipTapeHeader = True
                .SqlBackup(server)
            End With
            RemoveHandler oBackup.PercentComplete, AddressOf BackupOnInfoMessage
            ' Shows the bar as full, because the last notification may arrive before 100.
            pgrBackup.Value1 = pgrBackup.Maximum
            ReusableCode.Wait(1000)
            AddStatusText(False, "Backup completed successfully." & vbNewLine, clsRedgateSchemaCompare.StatusType.Header, Drawing.Color.Green)
        Catch ex As Exception
            ' An aborted backup also ends up here; tmrLoad_Tick checks booBackupCancelled to
            ' ignore that error.
            AddStatusText(False, ex.Message, clsRedgateSchemaCompare.StatusType.SmallText, Drawing.Color.Red)
            Return ex
        Finally
            'Make the backup panel invisible again..
            pnlBackup.Visible = False
            'Reset the cancel button..
            btnCancel.Enabled = booEnabledState
            ProgressBar.Enabled = True

        End Try

        Return Nothing
    End Function

    Private Sub OnServerMessage(ByVal sender As Object, ByVal e As ServerMessageEventArgs)

    End Sub

    ''' <summary>
    ''' Decides whether a pre-update backup runs and where it goes. If the GetBackupDetails query
    ''' returns no rows, the backup runs to the path from GetDBPath. Otherwise
    ''' SuppressPreUpdateBackup can turn the backup off, and PreUpdateBackupFilePath, when not null,
    ''' gives the target folder. strBackupPath is left untouched when no backup is needed, and
    ''' errors reach tmrLoad_Tick as an update failure.
    ''' </summary>
    Public Sub GetBackupInfo(ByRef booRunBackup As Boolean, ByRef strBackupPath As String)
        Dim SQL As String = My.Resources.GetBackupDetails
        Dim cmdSQL As SqlCommand = Nothing
        Dim dtbResult As New DataTable
        Dim adpDataAdapter As SqlDataAdapter = Nothing
        Try
            Using conn As New SqlConnection(Props.DatabaseDetails.GetSQLConnectionString(clsSQLServerDetails.SQLStringTypeEnum.SQLClient))
                conn.Open()
                'Get the information
                cmdSQL = New SqlCommand(SQL, conn)
                adpDataAdapter = New SqlDataAdapter(cmdSQL)
                adpDataAdapter.Fill(dtbResult)
                If dtbResult.Rows.Count = 0 Then
                    strBackupPath = GetDBPath(conn)
                    booRunBackup = True
                Else
                    Dim dr As DataRow = dtbResult.Rows(0)
                    booRunBackup = Not ReusableCode.ChopNull(dr.Item("SuppressPreUpdateBackup"), False)
                    If booRunBackup Then
                        If IsDBNull(dr.Item("PreUpdateBackupFilePath")) Then

                            ' This inner Try only logs which step failed before rethrowing.
                            Try
                                strBackupPath = GetDBPath(conn)
                            Catch ex As Exception
                                AddStatusText(False, "Failed to retrieve DB Path", clsRedgateSchemaCompare.StatusType.SmallText, Drawing.Color.OrangeRed)
                                Throw
                            End Try
                        Else
                            ' The stored value is used as given, with no separator added.
                            strBackupPath = dr.Item("PreUpdateBackupFilePath")
                        End If
                    End If
                End If

            End Using

        Catch ex As Exception
            Throw ex 'Will fail occasionally but I really do want to react to repeating failures ;-)
        Finally
            ' Disposed here as well as by the connection's Using, so they are released even when
            ' Fill or GetDBPath throws.
            If cmdSQL IsNot Nothing Then cmdSQL.Dispose()
            If dtbResult IsNot Nothing Then dtbResult.Dispose()
            If adpDataAdapter IsNot Nothing Then adpDataAdapter.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Runs the GetDataFilePath resource query on an already open connection and returns the single
    ''' scalar result, converted implicitly to String; the query text goes only to the hidden log.
    ''' </summary>
    Public Function GetDBPath(ByRef conn As SqlConnection) As String
        Dim strSQL As String = My.Resources.GetDataFilePath
        AddStatusText(True, strSQL, clsRedgateSchemaCompare.StatusType.SmallText, Drawing.Color.Gray)
        Using cmdSQL As New SqlCommand(strSQL, conn)
            Return cmdSQL.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Runs during the blocking SqlBackup call. DoEvents here is what lets btnCancelBackup_Click
    ''' run, and the flag it sets is acted on at the next percent notification by aborting the
    ''' backup.
    ''' </summary>
    Private Sub BackupOnInfoMessage(ByVal sender As Object, ByVal e As PercentCompleteEventArgs)
        pgrBackup.Value1 = e.Percent
        Application.DoEvents()
        If booBackupCancelled Then
            oBackup.Abort()
        End If
    End Sub

    ''' <summary>
    ''' The messages may hold several parts separated by "^". Each starts with a 6-character tag,
    ''' and the text after the tag is what gets logged. They are read from args.Errors, since
    ''' Mono's args.Message repeats the text.
    ''' </summary>
    Private Sub OnInfoMessage(ByVal sender As Object, ByVal args As SqlInfoMessageEventArgs)
        Dim strInfo As String
        ' Joins the text of each SqlError with "^" and splits again, so one error holding "a^b"
        ' becomes two parts, the same as two separate errors.
        Dim strMessages() As String = String.Join("^", args.Errors.Cast(Of SqlError).Select(Function(x) x.Message)).Split("^")
        Dim strFirstSix As String
        ' Once cancel has been pressed, the messages are not logged; the handler raises an
        ' exception instead.
        If booMainCancelButtonPressed Then
            Throw New Exception("The operation was cancelled")
        Else
            For Each Msg As String In strMessages
                If Msg.Trim <> "" Then
                    ' Parts shorter than six characters get an empty tag and fall to Case Else, so
                    ' they are logged whole. For example, "<RUNN>Creating indexes" gives the tag
                    ' "<RUNN>" and the text "Creating indexes".
                    If Msg.Length >= 6 Then
                        strInfo = Msg.Substring(6)
                        strFirstSix = Msg.Substring(0, 6)
                    Else
                        strInfo = ""
                        strFirstSix = ""
                    End If
                    'Make sure we have a known system message
                    Select Case strFirstSix
                        ' <SKIP> and <COMP> go to both logs in their own colours, while <RUNN>
                        ' updates the status label and goes only to the hidden log.
                        Case "<SKIP>"
                            AddStatusText(False, strInfo, clsRedgateSchemaCompare.StatusType.SmallText, Drawing.Color.SkyBlue)
                        Case "<RUNN>"
                            UpdateStatusText(strInfo)
                            AddStatusText(True, strInfo, clsRedgateSchemaCompare.StatusType.SmallText, Drawing.Color.SkyBlue)
                        Case "<COMP>"
                            AddStatusText(False, strInfo, clsRedgateSchemaCompare.StatusType.SmallText, Drawing.Color.Green)
                        Case Else
                            'Only display the CHANGED DATABASE CONTEXT line once. It's annoying and unnecessary to have it on screen for each and every sql statement when we only have a single database to connect to.
                            If Msg.ToUpper.Contains("CHANGED DATABASE CONTEXT") Then
                                If booPrintedDatabaseName Then
                                    Application.DoEvents()
                                    Continue For
                                End If
                                booPrintedDatabaseName = True
                            End If
                            'If it's not a system message then write it verbatim.
                            AddStatusText(False, Msg, clsRedgateSchemaCompare.StatusType.SmallText, Drawing.Color.Black)
                    End Select
                    Application.DoEvents()
                End If
            Next Msg
        End If
    End Sub

    ''' <summary>
    ''' Splits where one or more carriage returns, then one whitespace character such as LF, are
    ''' followed by GO, in any case. "SELECT 1\r\nGO\r\nSELECT 2" gives "SELECT 1" and "\r\nSELECT
    ''' 2". Text with LF-only line endings is not split and runs as one batch.
    ''' </summary>
    Public Function Regex_SQL_GO_Split(ByVal strText As String) As String()
        Return Regex.Split(strText, "\r+\sGO",
                           (RegexOptions.Multiline Or RegexOptions.IgnorePatternWhitespace Or RegexOptions.IgnoreCase))
    End Function

    ''' <summary>
    ''' Runs once: the timer is disabled first, and the whole update runs inside this tick with
    ''' DoEvents calls keeping the form responsive. The labels Retakeschema, CheckFailure and
    ''' Loopback let retry, a failing post-update script and the ignore option jump back into the
    ''' sequence.
    ''' </summary>
    Private Sub tmrLoad_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrLoad.Tick
        'This is the entry point into the form...

        tmrLoad.Enabled = False

        Dim Exec As Exception, booFailed As Boolean, booBackupRequired As Boolean, booCancelled As Boolean
        Dim strBackupPath As String = ""
        ' Optional helper script in the application folder; it runs only when this file exists.
        Dim strHelperPath As String = AppDir() & "ColumnCreationHelperScript.sql"

        'Add boolean to capture if user has cancelled the backup operation and retry
        Dim bCancelledOut As Boolean = False
' A retry from the failure dialog restarts here, so every step below runs again except a backup
' that already finished.
Retakeschema:
        lblCurrent.Visible = True
        btnCancel.Visible = True
        rtxtStatus.ResetText()
        rtxtHidden.ResetText()
        ' rtf_info must be cleared before ConfigRichTextBox adds the two controls again, or AddLog
        ' would keep matching the first, older entry for each control.
        rtf_info.Clear()
        ConfigRichTextBox(rtxtHidden, False)
        ConfigRichTextBox(rtxtStatus, False)


        ' Clears a cancel left over from the previous attempt, and resets strCallingSQL so only
        ' SQL from this attempt is reported.
        booMainCancelButtonPressed = False
        SharedInfo.strCallingSQL = ""
        Try
            'Carry out the pre-backup job...
            RTFFilePath = AppDir() & Now.ToString(ReusableCode.strFileSaveFormat) & ".rtf"

            ' Copies the caption, which frmMain_Load may already have replaced with the one from
            ' Props.
            lblCompletionCaption.Text = ClosingCaption
            GetBackupInfo(booBackupRequired, strBackupPath)
            ' bCancelledOut becomes True only after a backup finishes without error, so a retry
            ' does not back up again. A cancelled backup leaves it False, its error is ignored,
            ' and the update carries on without a backup.
            If booBackupRequired AndAlso Not bCancelledOut Then
                Exec = BackupDatabase(strBackupPath)
                If booBackupCancelled Then
                    bCancelledOut = False
                Else
                    If Exec IsNot Nothing Then
                        Throw Exec
                    End If
                    bCancelledOut = True
                End If

            End If

            ' Runs the compatibility-level script straight from resources, with no transaction.
            Exec = ExecuteFile(My.Resources.CheckCompatibilityLevel, True, True)
            If Exec IsNot Nothing Then
                Throw Exec
            End If

            'Execute the Redgate Utility script to create the nameless default constraints to columns that do not have one
            If IO.File.Exists(strHelperPath) Then
                ProgressBar.Visible = True
                Exec = ExecuteFile(strHelperPath)
                If Exec IsNot Nothing Then
                    Throw Exec
                End If
            End If


            'Are we supposed to run a pre-update SQL script?
            If Not Props.PreUpdateSQLFilePath = "" Then
                ' A failing pre-update script is thrown after a pause, into the same failure
                ' handling as the other steps.
                Exec = ExecuteFile(Props.PreUpdateSQLFilePath)
                If Exec IsNot Nothing Then
                    ReusableCode.Wait(2000)
                    Throw Exec
                End If
            End If


            ProgressBar.Visible = True
            ' Each attempt creates a new compare object, which btnCancel_Click reaches through the
            ' Schema field.
            Schema = New clsRedgateSchemaCompare
            With Schema
                .DatabaseDetails = Props.DatabaseDetails
                Application.DoEvents()
                .IncludeStoredProcs = False

                Exec = .StartSchemaCompare()
                ' Catch overwrites booFailed whenever Exec is thrown. A compare cancelled without
                ' an exception leaves booFailed False and booCancelled True, which takes the
                ' success branch and records Cancelled.
                booFailed = Exec IsNot Nothing And Not .Cancel
                booCancelled = .Cancel
                If Exec IsNot Nothing Then
                    Throw Exec
                End If
            End With

        Catch ex As Exception
            ' Logs the message and up to two levels of inner exception, plus any SQL text left in
            ' SharedInfo.strCallingSQL.
            AddStatusText(False, "Database Update Failed.", clsRedgateSchemaCompare.StatusType.Header, Drawing.Color.Red)
            AddStatusText(False, ex.Message, clsRedgateSchemaCompare.StatusType.SmallText, Drawing.Color.Red)
            If ex.InnerException IsNot Nothing Then
                AddStatusText(False, ex.InnerException.Message, clsRedgateSchemaCompare.StatusType.SmallText, Drawing.Color.Red)
                If ex.InnerException.InnerException IsNot Nothing then _
                    AddStatusText(False, ex.InnerException.InnerException.Message, clsRedgateSchemaCompare.StatusType.SmallText, Drawing.Color.Red)
            End If
            If SharedInfo.strCallingSQL <> "" Then
                AddStatusText(False, "The following text may help in diagnosing the fault as it was responsible for causing the error:", clsRedgateSchemaCompare.StatusType.SmallText, Drawing.Color.Black)
                AddStatusText(False, SharedInfo.strCallingSQL, clsRedgateSchemaCompare.StatusType.SmallText, Drawing.Color.Red)
            End If
            booFailed = True
            ' Pumps events until tmrUI_Tick has written every queued entry, so the logs are
            ' complete before the RTF export below.
            Do Until UIQueue.Count = 0
                Application.DoEvents()
            Loop
        Finally
            'This makes sure that we remove the progress bar from view once everything's completed...
            SetProgressBar(0)
        End Try


        'Check we didn't get a failure in the code above
CheckFailure:
        ' Reached either from the Try above or by GoTo from the post-update script branch, with
        ' booFailed already True.
        If booFailed Then
            ' A blank orange line separates the error from later output, and the queue is drained
            ' again so everything reaches the hidden log before export.
            AddStatusText(False, "", clsRedgateSchemaCompare.StatusType.SmallText, Drawing.Color.Orange)

            Do Until UIQueue.Count = 0
                Application.DoEvents()
            Loop

            ReusableCode.Wait(2000)

            Try
                Dim PROVIDER As New Telerik.WinForms.Documents.FormatProviders.Rtf.RtfFormatProvider()
                Dim FILE As New System.IO.FileInfo(RTFFilePath)
                ' CreateNew fails if the file already exists; that error goes to the message box
                ' below and does not end the run.
                Using STREAM As System.IO.Stream = FILE.Open(System.IO.FileMode.CreateNew, System.IO.FileAccess.Write)
                    PROVIDER.Export(rtxtHidden.Document, STREAM)
                End Using
            Catch ex As Exception
                RadMessageBox.Show(MainForm, "Could not save the file " & RTFFilePath & vbNewLine & vbNewLine &
                                   "The file may be in use.", "File Save Error", Windows.Forms.MessageBoxButtons.OK, RadMessageIcon.Info)
            End Try

' The Ignore choice comes back here after the window is restored, showing the failure dialog
' again.
Loopback:
            '<<<Triage Page>>>
            'Scroll rich text box to the bottom..
            rtxtStatus.Document.CaretPosition.MoveToLastPositionInDocument()
            Application.DoEvents()
            'Deal with some failure situations
            Using frmDisplay As New frmFailed
                ' Retry restarts the whole sequence. Ignore minimises the form and waits for the
                ' user to restore it. Any other result quits and records Failed.
                Select Case frmDisplay.ShowDialog()
                    Case System.Windows.Forms.DialogResult.Retry
                        'Re-Try
                        ReusableCode.Wait(500)
                        btnCancel.Enabled = True
                        GoTo Retakeschema
                    Case System.Windows.Forms.DialogResult.Ignore
                        ' The form is shown in the taskbar so the minimised window can be
                        ' restored; the loop spins on DoEvents until that happens.
                        Me.ShowInTaskbar = True
                        Me.WindowState = FormWindowState.Minimized
                        Do Until Me.WindowState <> FormWindowState.Minimized
                            Application.DoEvents()
                        Loop
                        GoTo Loopback
                    Case Else
                        'Quit
                End Select
            End Using

            ' Only the quit path reaches this line, because Retry and Ignore jump away first.
            WriteRegistryValue(UpdateResult.Failed)
            ReusableCode.Wait(500)
        Else
            'Are we running a post update SQL script?
            If Not Props.PostUpdateSQLFilePath = "" Then
                ' Runs only after every earlier step has succeeded.
                Exec = ExecuteFile(Props.PostUpdateSQLFilePath)
                ' A failing post-update script fails the update like any earlier step.
                booFailed = Exec IsNot Nothing
                If booFailed Then GoTo CheckFailure
            End If

            lblCompletionCaption.Visible = True
            picGreenTick.Visible = True
            lblCurrent.Visible = False
            ' After a cancelled compare the progress bar stays visible.
            If booCancelled = False Then
                ProgressBar.Visible = False
                lblCompletionCaption.Visible = True
            End If


            ' Writes Cancelled after a cancelled compare and Succeeded otherwise.
            WriteRegistryValue(IIf(booCancelled, UpdateResult.Cancelled, UpdateResult.Succeeded))
            ReusableCode.Wait(5000)
        End If
        Me.Close()

    End Sub

    ''' <summary>
    ''' Records the outcome under HKEY_LOCAL_MACHINE, creating the key if needed; an empty
    ''' RegKeyPath or RegKeyField turns this off. Writing there needs rights to that hive, and
    ''' exceptions are not caught here.
    ''' </summary>
    Private Sub WriteRegistryValue(ByVal Value As UpdateResult)
        If Props.RegKeyPath = "" Or Props.RegKeyField = "" Then Exit Sub
        Dim RegKey As RegistryKey
        RegKey = Registry.LocalMachine.OpenSubKey(Props.RegKeyPath, True)
        If RegKey Is Nothing Then
            RegKey = Registry.LocalMachine.CreateSubKey(Props.RegKeyPath)
        End If
        If RegKey IsNot Nothing Then
            RegKey.SetValue(Props.RegKeyField, Value, RegistryValueKind.DWord)
            RegKey.Close()
        End If
    End Sub

    ''' <summary>
    ''' Sets up captions and images before tmrLoad_Tick uses them; a closing caption from Props
    ''' replaces the default set in New. Any error is shown in a message box and loading continues.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Try
            'Sort out our captions after the update is complete
            lblCompletionCaption.Visible = False
            picGreenTick.Visible = False
            SetStatusLabelText("")

            lblUpdatingDatabase.BackColor = Drawing.Color.Transparent
            lblUpdatingDatabase.ForeColor = Drawing.Color.White

            TopImagePanel.BackgroundImage = My.Resources.NewSchemaUpdate
            lblVersion.Text = "Version: " & My.Application.Info.Version.ToString
            lblVersion.BackColor = Drawing.Color.Transparent
            If Props.Caption <> "" Then lblUpdatingDatabase.Text = Props.Caption
            If Props.ClosingCaption <> "" Then ClosingCaption = Props.ClosingCaption
        Catch ex As Exception
            RadMessageBox.Show(ex.Message, "Picture Error", Windows.Forms.MessageBoxButtons.OK, RadMessageIcon.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Besides cancelling the compare, the flag stops ExecuteFile after the current batch and makes
    ''' OnInfoMessage throw. It is set only when the user confirms the cancel, or when no compare
    ''' has started.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        If Schema IsNot Nothing Then
            Schema.CancelOperation()
        End If
        booMainCancelButtonPressed = Schema Is Nothing OrElse Schema.Cancel
    End Sub

    ''' <summary>
    ''' Sets the default closing caption, which Props.ClosingCaption can replace in frmMain_Load.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        ClosingCaption = "Data structure has successfully been updated"

    End Sub

    ''' <summary>
    ''' Marks every key press as handled so typing has no effect on the status log.
    ''' </summary>
    Private Sub rtxtStatus_KeyPress(sender As System.Object, e As System.Windows.Forms.KeyPressEventArgs) Handles rtxtStatus.KeyPress
        e.Handled = True
    End Sub

    Private Sub rtxtHidden_KeyPress(sender As System.Object, e As System.Windows.Forms.KeyPressEventArgs)
        e.Handled = True
    End Sub


#Region " Class Variables "
    Public Property DecryptString() As Boolean
        Get
            Return booDecryptString
        End Get
        Set(ByVal value As Boolean)
            booDecryptString = value
        End Set
    End Property

    'Form move code. See msdn and the like..
    Dim XPos As Long
    ''' <summary>
    ''' Mouse position inside the control where the drag began, set on MouseDown; MouseMoveCode
    ''' treats it as the fixed grab offset.
    ''' </summary>
    Dim YPos As Long
    Dim booDecryptString As Boolean
    ''' <summary>
    ''' True while MouseMoveCode is moving the form. It stays True after the form reaches a screen
    ''' edge, which blocks further moves until MouseUpCode clears it.
    ''' </summary>
    Dim busy As Boolean
#End Region

#Region " Remote FormMove Routines "
    ''' <summary>
    ''' Records the grab point; MouseMoveCode keeps the pointer at this offset while the form moves.
    ''' </summary>
    Public Sub MouseDownCode(ByVal e As System.Windows.Forms.MouseEventArgs)
        XPos = e.X
        YPos = e.Y
    End Sub

    Public Sub MouseUpCode()
        busy = False
    End Sub

    ''' <summary>
    ''' Drags the form by whichever control received the mouse. XPos and YPos are offsets within
    ''' that control, which moves with the form. E.g. Left 10, XPos 50, e.X 30 gives sngLeft = 10 - 20 =
    ''' -10, so no move.
    ''' </summary>
    Public Sub MouseMoveCode(ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim sngLeft, sngTop, sngRight, sngBottom As Single

        sngLeft = Me.Left
        sngTop = Me.Top
        sngRight = Me.Left + Me.Width
        sngBottom = Me.Top + Me.Height

        ' Only a left-button drag moves the form, and the new edges are worked out first so the
        ' move can be refused.
        If e.Button = Windows.Forms.MouseButtons.Left And busy = False Then
            busy = True
            sngLeft = sngLeft - (XPos - e.X)
            sngTop = sngTop - (YPos - e.Y)
            sngRight = sngRight - (XPos - e.X)
            sngBottom = sngBottom - (YPos - e.Y)

            ' The horizontal and vertical limits are checked separately against the primary
            ' screen, with a 1-pixel margin. A horizontal move already made stays even if the
            ' vertical check then fails.
            If sngLeft >= 1 And sngRight <= System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width - 1 Then
                Me.Left = Me.Left - (XPos - e.X)
            Else
                busy = True
                Exit Sub
            End If

            If sngTop >= 1 And sngBottom <= System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height - 1 Then
                Me.Top = Me.Top - (YPos - e.Y)
            Else
                busy = True
                Exit Sub
            End If

            busy = False
        End If
    End Sub
#End Region

    ''' <summary>
    ''' The same three routines serve the panel, status log, progress bar, cancel button, title
    ''' label and the form itself, so a drag can start on any of them.
    ''' </summary>
    Private Sub Panel_MouseDown(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles TopImagePanel.MouseDown
        MouseDownCode(e)
    End Sub

    Private Sub Panel_MouseMove(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles TopImagePanel.MouseMove
        MouseMoveCode(e)
    End Sub

    Private Sub Panel_MouseUp(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles TopImagePanel.MouseUp
        MouseUpCode()
    End Sub

    Private Sub rtxtStatus_MouseDown(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles rtxtStatus.MouseDown
        MouseDownCode(e)
    End Sub

    Private Sub rtxtStatus_MouseMove(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles rtxtStatus.MouseMove
        MouseMoveCode(e)
    End Sub

    Private Sub rtxtStatus_MouseUp(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles rtxtStatus.MouseUp
        MouseUpCode()
    End Sub

    Private Sub ProgressBar_MouseDown(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles ProgressBar.MouseDown
        MouseDownCode(e)
    End Sub

    Private Sub ProgressBar_MouseMove(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles ProgressBar.MouseMove
        MouseMoveCode(e)
    End Sub

    Private Sub ProgressBar_MouseUp(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles ProgressBar.MouseUp
        MouseUpCode()
    End Sub

    Private Sub btnCancel_MouseDown(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles btnCancel.MouseDown
        MouseDownCode(e)
    End Sub

    Private Sub btnCancel_MouseMove(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles btnCancel.MouseMove
        MouseMoveCode(e)
    End Sub

    Private Sub btnCancel_MouseUp(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles btnCancel.MouseUp
        MouseUpCode()
    End Sub

    Private Sub frmMain_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        MouseDownCode(e)
    End Sub

    Private Sub frmMain_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        MouseMoveCode(e)
    End Sub

    Private Sub frmMain_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
        MouseUpCode()
    End Sub

    Private Sub lblUpdatingDatabase_Click(sender As System.Object, e As System.EventArgs) Handles lblUpdatingDatabase.Click
        'Ignored
    End Sub

    Private Sub lblUpdatingDatabase_MouseDown(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles lblUpdatingDatabase.MouseDown
        MouseDownCode(e)
    End Sub

    Private Sub lblUpdatingDatabase_MouseMove(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles lblUpdatingDatabase.MouseMove
        MouseMoveCode(e)
    End Sub

    Private Sub lblUpdatingDatabase_MouseUp(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles lblUpdatingDatabase.MouseUp
        MouseUpCode()
    End Sub

    Private strClosingCaption As String
    Public Property ClosingCaption() As String
        Get
            Return strClosingCaption
        End Get
        Set(ByVal value As String)
            strClosingCaption = value
        End Set
    End Property


    'RTF File Path Holder
    Private strRTFFilePath As String
    Public Property RTFFilePath() As String
        Get
            Return strRTFFilePath
        End Get
        Set(ByVal value As String)
            strRTFFilePath = value
        End Set
    End Property

    ''' <summary>
    ''' Only sets the flag; the backup stops at the next percent notification, when
    ''' BackupOnInfoMessage sees it.
    ''' </summary>
    Private Sub btnCancelBackup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancelBackup.Click
        'Set the booBackupCancelled = True to indicate that we have had a command to cancel the backup..
        If RadMessageBox.Show(MainForm, "Are you sure you want to cancel the backup operation?", "Cancel", Windows.Forms.MessageBoxButtons.YesNo, RadMessageIcon.Question) =
           System.Windows.Forms.DialogResult.No Then
            Exit Sub
        End If
        booBackupCancelled = True
    End Sub

    ''' <summary>
    ''' Drains UIQueue in order. After each item is removed, Continue Do restarts the For Each, so
    ''' the list is never changed under a running enumerator. The loop ends when a pass finds no
    ''' items.
    ''' </summary>
    Private Sub tmrUI_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrUI.Tick
        Do While True
            For Each Item As UIQueueItem In UIQueue
                Select Case Item.Type
                    Case UIQueueItem.QueueItemTypeEnum.ProgressBarValue
                        ProgressBar.Value1 = CInt(Item.ProgValue)
                    Case UIQueueItem.QueueItemTypeEnum.StatusText
                        lblCurrent.Text = Item.TextValue
                    Case UIQueueItem.QueueItemTypeEnum.MainWindowLog
                        AddLog(rtxtStatus, Item.StatusType, Item.TextColour, Item.TextValue)
                    Case UIQueueItem.QueueItemTypeEnum.HiddenWindowLog
                        AddLog(rtxtHidden, Item.StatusType, Item.TextColour, Item.TextValue)
                End Select
                UIQueue.Remove(Item)
                Continue Do
            Next Item
            Exit Do
        Loop
    End Sub

    ''' <summary>
    ''' When called from another thread, passes the call to the label's UI thread with Invoke; it
    ''' assigns only when the text changes, so the same text is not repainted.
    ''' </summary>
    Public Sub SetStatusLabelText(ByVal strText As String)
        If lblCurrent.InvokeRequired Then
            lblCurrent.Invoke(New MethodInvoker(Sub() SetStatusLabelText(strText)))
        Else
            If strText <> lblCurrent.Text Then
                lblCurrent.Text = strText
            End If
        End If
    End Sub


    ''' <summary>
    ''' Sets Tahoma 10, read-only and no spacing after paragraphs, then registers the control's log
    ''' state, starting as black bold. delay decides whether AddLog holds text back; tmrLoad_Tick
    ''' passes False for both logs.
    ''' </summary>
    Private Sub ConfigRichTextBox(ByVal ctrl As RadRichTextEditor, ByVal delay As Boolean)
        ctrl.RichTextBoxElement.ChangeFontFamily(New Telerik.WinControls.RichTextEditor.UI.FontFamily("Tahoma"))
        ctrl.RichTextBoxElement.ChangeFontSize(10)
        ctrl.IsReadOnly = True

        ctrl.ChangeParagraphSpacingAfter(0)

        rtf_info.Add(New RTFCurrentSettings() With
            {
                .CTRLName = ctrl.Name,
                .Format = New clsFormat With {.CurrentColour = Drawing.Color.Black, .CurrentWeight = FontWeights.Bold},
                .DelayWrite = delay
            })
    End Sub

    ''' <summary>
    ''' Writes one line to a log. In immediate mode, used for both logs here, the line takes its own
    ''' format and is inserted at once as a Tahoma 12 span, then the view scrolls to the end. In
    ''' delayed mode, lines with the same format accumulate, and the pending text is inserted in its
    ''' stored format when a line with a different format arrives.
    ''' </summary>
    Private Sub AddLog(ByVal ctrl As RadRichTextEditor, ByVal type As clsRedgateSchemaCompare.StatusType, ByVal colour As Drawing.Color, ByVal strText As String)
        ' ConfigRichTextBox must already have registered ctrl; otherwise rSettings is Nothing and the
        ' With block fails.
        Dim rSettings As RTFCurrentSettings = rtf_info.FirstOrDefault(Function(x) x.CTRLName = ctrl.Name)

        'Make a running note of the various current formats that we have over time, and use them to streamline syles and hence produce a valid rtf file size

        'Set the formats that we want or need to be toggling on or off
        Dim NewFormat As New clsFormat With {.CurrentColour = colour}
        ' Header entries are bold; every other status type is regular.
        NewFormat.CurrentWeight = IIf(type = clsRedgateSchemaCompare.StatusType.Header, FontWeights.Bold, FontWeights.Regular)

        With rSettings
            'Instantiate RichTextBoxEditor if it hasn't been done before
            If .DOCEditor Is Nothing Then
                ' Created once for each registration and reused for every later line in that
                ' control.
                .DOCEditor = New RadDocumentEditor(ctrl.Document)
            End If

            'Make a record of the current format for this line
            If Not .DelayWrite Then
                .Format = NewFormat ' Set up for non delayed write
                'Store the text in its formatting style - does not need new editor object with concatenation
                .BuiltUpText = strText & vbNewLine
            End If

            ' Treats CompareTo's -1 as same format: matching text keeps accumulating and nothing
            ' is drawn yet.
            If .DelayWrite AndAlso NewFormat.CompareTo(.Format) <> 0 Then
                'Store the text in its formatting style - does not need new editor object with concatenation
                .BuiltUpText = .BuiltUpText & strText & vbNewLine
                Exit Sub
            End If

            'Insert what's in the string builder and append new text with carriage return, but prior to that change the format to the one we intended for the previous string
            Using s_builtupText As New Span(.BuiltUpText)
                'Change the format to the one we intended for the previous string
                s_builtupText.ForeColor = .Format.CurrentColour
                s_builtupText.FontFamily = FF
                s_builtupText.FontWeight = .Format.CurrentWeight
                s_builtupText.FontSize = 12

                'Insert the previous string, to which we now append the new one
                .DOCEditor.InsertInline(s_builtupText)
            End Using

            ' Scrolls and moves the caret to the end so the newest line stays in view.
            ctrl.VerticalScroll.Value = ctrl.VerticalScroll.Maximum
            ctrl.Document.CaretPosition.MoveToLastPositionInDocument()

            'Arm ourselves with the most current formatting Then
            'Store the text in its formatting style - does not need new editor object with concatenation
            .Format = NewFormat.Clone
            ' The pending text is empty again, and Format holds a copy of the last line's format
            ' for the next comparison.
            .BuiltUpText = ""

        End With

    End Sub

    ''' <summary>
    ''' Shows the percentage on the bar itself, so a value of 45 reads "45 %".
    ''' </summary>
    Private Sub pgrBackup_ValueChanged(ByVal sender As System.Object, ByVal e As Telerik.WinControls.UI.ProgressBarEventArgs) Handles pgrBackup.ValueChanged
        pgrBackup.Text = pgrBackup.Value1 & " %"
    End Sub

    Private Sub ProgressBar_ValueChanged(ByVal sender As System.Object, ByVal e As Telerik.WinControls.UI.ProgressBarEventArgs) Handles ProgressBar.ValueChanged
        ProgressBar.Text = ProgressBar.Value1 & " %"
    End Sub

    Private Sub frmMain_Resize(sender As Object, e As System.EventArgs) Handles MyBase.Resize
        ' Keeps the backup panel centred: a 600 by 400 client area and a 300 by 100 panel put it
        ' at (150, 150).
        pnlBackup.Location = New Drawing.Point(CInt(Me.ClientSize.Width / 2 - pnlBackup.Width / 2), CInt(Me.ClientSize.Height / 2 - pnlBackup.Height / 2))
    End Sub
End Class
