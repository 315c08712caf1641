Imports System.Data.SqlClient
Imports System.Drawing

<Collection("Server")>
Public Class PartsTests
    Private ReadOnly Sql As SqlServerFixture

    Public Sub New(fixture As SqlServerFixture)
        Sql = fixture
    End Sub

    <Fact>
    Public Sub EncryptedPasswordIsDecodedBeforeItIsUsed()
        ' The encoder runs the real password through the DecryptString routine. Its output, passed
        ' through the routine again, must open a connection, so applying the routine twice is
        ' expected to give the password back.
        Dim encoder As New clsFormProps With {.Password = SqlServerFixture.Password, .DecryptString = True}
        encoder.SetDatabaseDetails()
        Dim props = Sql.Props("master")
        props.Password = encoder.DatabaseDetails.Password
        props.DecryptString = True
        props.SetDatabaseDetails()

        ' props.Password keeps the encoded text, while DatabaseDetails receives the decoded one.
        Assert.NotEqual(SqlServerFixture.Password, props.Password)
        ' Without DecryptString, even a long password reaches DatabaseDetails unchanged.
        Dim plain As New clsFormProps With {.Password = New String("p"c, 41)}
        plain.SetDatabaseDetails()
        Assert.Equal(plain.Password, plain.DatabaseDetails.Password)
        Using conn As New SqlConnection(props.DatabaseDetails.GetSQLConnectionString())
            conn.Open()
        End Using
    End Sub

    <Fact>
    Public Sub ConnectionStringsForSqlClientAndOdbc()
        Dim details As New clsSQLServerDetails With {.Location = "srv", .Port = 1433, .IncludePort = True, .Database = "Db", .UserName = "u", .Password = "p"}
        Assert.Equal("Data Source=srv,1433;Initial Catalog=Db;User ID=u;Pwd=p;Trusted_Connection=False;", details.GetSQLConnectionString())
        ' A password containing ;Database= must stay one value: SqlConnectionStringBuilder reads
        ' it back whole, and the ODBC form wraps it in braces.
        details.Password = "p;Database=x"
        Assert.Equal(details.Password, New SqlConnectionStringBuilder(details.GetSQLConnectionString()).Password)
        Assert.EndsWith(";Pwd={p;Database=x};", details.GetSQLConnectionString(clsSQLServerDetails.SQLStringTypeEnum.SQLODBC))
        details.IncludePort = False
        ' With integrated security the user and password are left out, and turning IncludePort off
        ' drops the ",1433" suffix.
        details.UseIntegratedSecurity = True
        Assert.Equal("Data Source=srv;Initial Catalog=Db;Integrated Security=SSPI;", details.GetSQLConnectionString())
        Assert.Equal("Driver={SQL Native Client};Server=srv;Database=Db;Trusted_Connection=Yes;", details.GetSQLConnectionString(clsSQLServerDetails.SQLStringTypeEnum.SQLODBC))
    End Sub

    <Fact>
    Public Sub TestConnectionReportsSuccessOrOffersRetry()
        MainForm = Nothing
        ' Post invokes through the first open form, so a plain form is shown to give it one.
        Dim form As New Form
        form.Show()
        Dim details = Sql.Props("master").DatabaseDetails
        Dim result As Boolean?, failures As Integer
        ' TestConnection is posted so its message boxes run from the message loop, where the timer
        ' can answer them.
        Post(Sub() result = details.TestConnection())
        PumpUntil(Function() result.HasValue, Sub() Answer("Succeeded", DialogResult.OK))
        Assert.True(result)

        details.Password = "wrong"
        result = Nothing
        Post(Sub() result = details.TestConnection())
        PumpUntil(Function() result.HasValue, Sub()
                                                  Dim box = OpenForm("Failure")
                                                  ' A box that already has a result is skipped, so
                                                  ' each showing is counted once. Retry the first time
                                                  ' and Cancel the second gives failures = 2 and a
                                                  ' False result.
                                                  If box Is Nothing OrElse box.DialogResult <> DialogResult.None Then Return
                                                  failures += 1
                                                  box.DialogResult = If(failures = 1, DialogResult.Retry, DialogResult.Cancel)
                                              End Sub)
        Assert.False(result)
        Assert.Equal(2, failures)
        form.Close()
    End Sub

    <Fact>
    Public Sub PercentageBarFillsItsShare()
        Using form As New FormTest
            form.Show()
            Dim bar = form.PercentageProgressBar1
            bar.WindowsThemesEnabled = False
            bar.Value = 50
            Using picture As New Bitmap(bar.Width, bar.Height)
                bar.DrawToBitmap(picture, New Rectangle(0, 0, bar.Width, bar.Height))
                ' With Value 50, the pixel one eighth across lies in the filled half and the one
                ' seven eighths across lies in the empty half.
                Assert.Equal(Color.FromArgb(10, 36, 106).ToArgb(), picture.GetPixel(bar.Width \ 8, 3).ToArgb())
                Assert.NotEqual(Color.FromArgb(10, 36, 106).ToArgb(), picture.GetPixel(bar.Width * 7 \ 8, 3).ToArgb())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ReusableHelpers()
        ' Invariant culture fixes the AM/PM format in the expected strings; 14.5 hours after
        ' midnight is 2:30 PM.
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        Dim at As Date = Today.AddHours(14.5)
        Assert.Equal("Today at 2:30 PM", ReusableCode.FriendlyDateString(at))
        Assert.Equal("Tomorrow at 2:30 PM", ReusableCode.FriendlyDateString(at.AddDays(1)))
        Assert.Equal("Yesterday at 2:30 PM", ReusableCode.FriendlyDateString(at.AddDays(-1)))
        Assert.Equal(at.AddDays(5).ToString(ReusableCode.strLongDateAndTimeFormat), ReusableCode.FriendlyDateString(at.AddDays(5)))
        Assert.Equal(at.ToString("yyyy-MM-dd") & " 14:30:00", at.ToString(ReusableCode.strSQLDateAndTime))
        Assert.Equal(5, ReusableCode.ChopNull(DBNull.Value, 5))
        Assert.Equal(1, ReusableCode.BooToInt(True))
        Assert.Equal(ReusableCode.TimePositionEnum.InTheFuture, ReusableCode.TimeState(Now.AddDays(2), DateInterval.Day))
        Assert.Equal(ReusableCode.TimePositionEnum.InThePast, ReusableCode.TimeState(Now.AddDays(-2), DateInterval.Day))
        Dim clock = Stopwatch.StartNew()
        ReusableCode.Wait(300)
        ' Wait(300) may finish up to 20 ms early to allow for timer resolution, and the upper
        ' bound leaves wide room for a slow machine.
        Assert.InRange(clock.ElapsedMilliseconds, 280, 2000)
    End Sub
End Class
