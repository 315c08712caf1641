Imports Telerik.WinControls.UI

<Collection("Server")>
Public Class WizardTests
    Private ReadOnly Sql As SqlServerFixture

    Public Sub New(fixture As SqlServerFixture)
        Sql = fixture
    End Sub

    ''' <summary>
    ''' Fills the server and login boxes and posts the Connect click, then returns at once; callers
    ''' pump until the outcome shows.
    ''' </summary>
    Private Shared Function Connect(server As String) As FrmStartup
        Dim wizard As New FrmStartup
        wizard.Show()
        wizard.Controls("txtServer").Text = server
        wizard.Controls("txtUser").Text = SqlServerFixture.Login
        wizard.Controls("txtPassword").Text = SqlServerFixture.Password
        Post(AddressOf CType(wizard.Controls("btnConnect"), Button).PerformClick)
        Return wizard
    End Function

    <Fact>
    Public Sub ConnectChecksTheDatabasesThatHoldSettings()
        Sql.CreateShop("ShopWizard")
        Sql.CreateShop("EskimoMaster")
        Dim wizard = Connect("127.0.0.1," & Sql.Port)
        Dim list = CType(wizard.Controls("lstDatabases"), RadCheckedListBox)
        PumpUntil(Function() list.Items.Count > 0)
        Dim item = Function(name As String) list.Items.Cast(Of ListViewDataItem).Single(Function(i) i.Text = name)

        ' A created shop copy is expected to be enabled and checked, while EskimoMaster and master
        ' are listed but disabled, and master is not checked.
        Assert.True(item("ShopWizard").Enabled)
        Assert.Equal(Telerik.WinControls.Enumerations.ToggleState.On, item("ShopWizard").CheckState)
        Assert.False(item("EskimoMaster").Enabled)
        Assert.False(item("master").Enabled)
        Assert.NotEqual(Telerik.WinControls.Enumerations.ToggleState.On, item("master").CheckState)
        wizard.Close()
    End Sub

    Private Shared Function Descendants(parent As Control) As IEnumerable(Of Control)
        ' Walks the whole control tree depth-first, each control before its children, so controls
        ' nested inside the file dialog can be found.
        Return parent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(Descendants(c)))
    End Function

    <Fact>
    Public Sub BrowsePutsTheChosenSnapshotInThePathBox()
        Dim snapshot As String = SqlServerFixture.Bin("Snapshot.snp")
        Dim wizard As New FrmStartup
        wizard.Show()
        Post(AddressOf CType(wizard.Controls("btnBrowseSnapshotPath"), Button).PerformClick)
        PumpUntil(Function() wizard.Controls("txtSnapshotPath").Text <> "",
                  Sub()
                      Dim dialog = OpenForm("Select the file to import.")
                      If dialog Is Nothing Then Return
                      ' The file-name box is taken to be the first empty combo box in the dialog.
                      Descendants(dialog).OfType(Of ComboBox).First(Function(c) c.Text = "").Text = snapshot
                      Descendants(dialog).OfType(Of Button).First(Function(b) b.Text = "Open").PerformClick()
                  End Sub)
        Assert.Equal(snapshot, wizard.Controls("txtSnapshotPath").Text)
        wizard.Close()
    End Sub

    <Fact>
    Public Sub FailedConnectionIsReported()
        ' Nothing is expected to listen on loopback port 1, so the connection fails and the
        ' failure box appears.
        Dim wizard = Connect("127.0.0.1,1")
        Dim reported As Boolean
        ' Or keeps reported True once the box has been answered, even when later ticks find no
        ' box.
        PumpUntil(Function() reported, Sub() reported = reported Or Answer("Connection to SQL Server Failed", DialogResult.OK))
        wizard.Close()
    End Sub
End Class
