Imports System.Data.SqlClient
Imports System.IO
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the SQL Server stand-in once for all tests, on a free loopback port with its own data
''' folder, and makes copies of the sample database for the tests.
''' </summary>
Public Class SqlServerFixture
    Implements IDisposable

    Public Const Login As String = "sa", Password As String = "Secret-1"
    Public ReadOnly Port As Integer
    Public ReadOnly DataFolder As String = Path.Combine(Path.GetTempPath(), "usfs-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Server As Process

    Public Sub New()
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Port = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Server = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" {1} ""{2}"" {3} {4}", Bin("SqlServer.exe"), Port, DataFolder, Login, Password)) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Do
            Dim line As String = Server.StandardOutput.ReadLine()
            If line Is Nothing Then Throw New Exception("The SQL Server stand-in stopped before listening")
            If line.StartsWith("Listening") Then Exit Do
        Loop
        ' The program reads Snapshot.snp from AppDir(), which under the test host lacks its
        ' trailing separator.
        If Not AppDir().EndsWith(Path.DirectorySeparatorChar) Then File.Copy(Bin("Snapshot.snp"), AppDir() & "Snapshot.snp", True)
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\UsfsTests", False)
    End Sub

    Public Shared Function Bin(name As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name)
    End Function

    ''' <summary>
    ''' Creates a copy of the sample database (Sample.sql with Shop renamed), with a settings row
    ''' that suppresses the pre-update backup when asked.
    ''' </summary>
    Public Sub CreateShop(name As String, Optional suppressBackup As Boolean = False)
        Dim script As String = File.ReadAllText(Bin("Sample.sql")).Replace("[Shop]", "[" & name & "]")
        Using conn As New SqlConnection(ConnectionString("master"))
            conn.Open()
            For Each batch In script.Split(New String() {vbCrLf & "GO" & vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                Call New SqlCommand(batch, conn).ExecuteNonQuery()
            Next
        End Using
        If suppressBackup Then Execute(name, "INSERT INTO globalconfig (SuppressPreUpdateBackup) VALUES (1)")
    End Sub

    Public Function ConnectionString(database As String) As String
        Return String.Format("Data Source=127.0.0.1,{0};Initial Catalog={1};User ID={2};Password={3}", Port, database, Login, Password)
    End Function

    Public Function Execute(database As String, sql As String) As Object
        Using conn As New SqlConnection(ConnectionString(database))
            conn.Open()
            Using cmd As New SqlCommand(sql, conn)
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>Command-line properties for a database on this server, as Startup builds them.</summary>
    Public Function Props(database As String) As clsFormProps
        Dim p As New clsFormProps With {.Server = "127.0.0.1", .Database = database, .UsePort = True, .PortNumber = Port,
                                        .UserName = Login, .Password = Password, .RegKeyPath = "SOFTWARE\UsfsTests", .RegKeyField = database}
        p.SetDatabaseDetails()
        Return p
    End Function

    Public Shared Function RegistryResult(field As String) As Object
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\UsfsTests")
            Return If(key Is Nothing, Nothing, key.GetValue(field))
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Server.HasExited Then Server.Kill()
    End Sub
End Class

<CollectionDefinition("Server")>
Public Class ServerCollection
    Implements ICollectionFixture(Of SqlServerFixture)
End Class

Public Module Ui
    ''' <summary>
    ''' Pumps messages until done() or the time runs out. onTick runs from a timer, so it also runs
    ''' while the program sits in its own loops and modal dialogs.
    ''' </summary>
    Public Sub PumpUntil(done As Func(Of Boolean), Optional onTick As Action = Nothing, Optional seconds As Integer = 90)
        Dim busy As Boolean, until As Date = Now.AddSeconds(seconds)
        Dim timer As New Timer With {.Interval = 150}
        AddHandler timer.Tick, Sub()
                                   If busy OrElse onTick Is Nothing Then Return
                                   busy = True
                                   Try
                                       ' Past the time, every dialog gets OK (Quit on the failure dialog).
                                       If Now > until Then Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal).ToList().ForEach(Sub(f) f.DialogResult = DialogResult.OK)
                                       onTick()
                                   Finally
                                       busy = False
                                   End Try
                               End Sub
        timer.Start()
        Try
            Do Until done()
                If Now > until Then Throw New TimeoutException()
                Application.DoEvents()
                Threading.Thread.Sleep(5)
            Loop
        Finally
            timer.Dispose()
        End Try
    End Sub

    Public Function OpenForm(title As String) As Form
        Return Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Text = title AndAlso f.Visible)
    End Function

    ''' <summary>Answers the open message box with this caption; True when there was one.</summary>
    Public Function Answer(title As String, result As DialogResult) As Boolean
        Dim box As Form = OpenForm(title)
        If box Is Nothing Then Return False
        box.DialogResult = result
        Return True
    End Function

    ''' <summary>Runs a click or close from the message loop, outside the timer's own handler.</summary>
    Public Sub Post(act As Action)
        Application.OpenForms(0).BeginInvoke(act)
    End Sub

    ''' <summary>The failure dialog, when it is showing.</summary>
    Public Function FailedDialog() As frmFailed
        Return Application.OpenForms.OfType(Of frmFailed).FirstOrDefault(Function(f) f.Visible)
    End Function

    ''' <summary>Creates the main window as Startup does, without starting it.</summary>
    Public Function NewMain(props As clsFormProps) As frmMain
        MainForm = New frmMain()
        MainForm.Props = props
        Return MainForm
    End Function

    ''' <summary>Shows the main window and pumps until it closes (the update runs from its timer).</summary>
    Public Sub RunMain(form As frmMain, onTick As Action)
        form.Show()
        PumpUntil(Function() form.IsDisposed, onTick, 150)
    End Sub
End Module
