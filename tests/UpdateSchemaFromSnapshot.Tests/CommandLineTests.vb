''' <summary>
''' Runs the built executable as a separate mono process with command-line switches and checks the
''' result from outside. A good run must exit on its own and leave the database with the snapshot's
''' Email column and Orders table. Malformed switches must instead open a window titled Command-Line
''' Error, which the test finds by polling the X window tree through xwininfo.
''' </summary>
<Collection("Server")>
Public Class CommandLineTests
    Private ReadOnly Sql As SqlServerFixture

    Public Sub New(fixture As SqlServerFixture)
        Sql = fixture
    End Sub

    ''' <summary>
    ''' The executable path is quoted so a base directory with spaces stays one argument, while args
    ''' is appended as given.
    ''' </summary>
    Private Shared Function StartProgram(args As String) As Process
        Return Process.Start(New ProcessStartInfo("mono", """" & SqlServerFixture.Bin("UpdateSchemaFromSnapshot.exe") & """ " & args) With {.UseShellExecute = False})
    End Function

    Private Shared Function WindowTitles() As String
        Dim xwininfo = Process.Start(New ProcessStartInfo("xwininfo", "-root -tree") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim titles As String = xwininfo.StandardOutput.ReadToEnd()
        xwininfo.WaitForExit()
        Return titles
    End Function

    <Fact>
    Public Sub SwitchesInAnyCaseAndPrefixRunTheUpdate()
        Sql.CreateShop("ShopCli")
        ' Slash and dash prefixes in upper and lower case (/s, -d, -pt, /P) are mixed, so one run
        ' checks that every form is accepted.
        Dim program = StartProgram(String.Format("/s 127.0.0.1 -d ShopCli -pt {0} -u {1} /P {2}", Sql.Port, SqlServerFixture.Login, SqlServerFixture.Password))
        ' A failed update would wait in its failure dialog instead of exiting.
        Assert.True(program.WaitForExit(150000))
        Assert.Equal(1, CInt(Sql.Execute("ShopCli", "SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = 'Customers' AND COLUMN_NAME = 'Email'")))
        Assert.Equal(1, CInt(Sql.Execute("ShopCli", "SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = 'Orders'")))
    End Sub

    <Theory>
    <InlineData("-S x -D y -PT abc")>
    <InlineData("-S x -D y -A maybe")>
    <InlineData("-S x -D")>
    Public Sub BadValueShowsTheCommandLineError(args As String)
        Dim program = StartProgram(args)
        Try
            Dim until As Date = Now.AddSeconds(60)
            ' xwininfo -root -tree prints each window title inside double quotes, so matching the
            ' quotes requires the whole title and not a title that merely contains these words.
            Do Until WindowTitles().Contains("""Command-Line Error""")
                Assert.True(Now < until AndAlso Not program.HasExited)
                Threading.Thread.Sleep(500)
            Loop
        Finally
            If Not program.HasExited Then program.Kill()
        End Try
    End Sub
End Class
