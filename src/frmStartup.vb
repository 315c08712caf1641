' A startup form that lets the user pick a snapshot file and connect to a SQL Server, using either
' Windows authentication or the user name and password typed into the form. Connecting lists every
' database on the server. Only online databases that contain a dbo.globalconfig table, except one
' excluded by name, are checked and selectable. GetConnString builds a connection string from the
' same server and credential fields.
Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.SqlServer.Management.Smo
Imports Telerik.WinControls
Imports Telerik.WinControls.UI
Imports System.Data.SqlClient

Public Class FrmStartup

    Private Sub btnBrowseSnapshotPath_Click(sender As Object, e As EventArgs) Handles btnBrowseSnapshotPath.Click
        Using openDialog As New OpenFileDialog
            With openDialog
                .Title = "Select the file to import."
                .Filter = "Snapshot Files (*.snp)|*.snp"
                .Multiselect = False
                .ShowReadOnly = False
                .CheckFileExists = True

                If .ShowDialog = DialogResult.OK Then
                    Me.txtSnapshotPath.Text = .FileName
                End If
            End With
        End Using
    End Sub

    ''' <summary>
    ''' The user name and password are set only when Windows authentication is unchecked; otherwise
    ''' IntegratedSecurity supplies the login.
    ''' </summary>
    Function GetConnString() As String
        Dim sb = New SqlConnectionStringBuilder
        sb.DataSource = txtServer.Text
        sb.IntegratedSecurity = chkWindowsAuthentication.Checked
        If Not chkWindowsAuthentication.Checked Then
            sb.UserID = txtUser.Text
            sb.Password = txtPassword.Text
        End If
        Return sb.ConnectionString
    End Function

    Private Sub btnConnect_Click(sender As Object, e As EventArgs) Handles btnConnect.Click
        ' Saved so the Finally block restores the original cursor even if connecting or querying
        ' fails.
        Dim mouse As Cursor = Cursor.Current
        Dim databaseNames As New List(Of String)

        Try
            Cursor.Current = Cursors.WaitCursor

            Dim connection As ServerConnection
            If chkWindowsAuthentication.Checked Then
                connection = New ServerConnection(txtServer.Text)
            Else
                connection = New ServerConnection(txtServer.Text, txtUser.Text, txtPassword.Text)
            End If

            Dim server As Microsoft.SqlServer.Management.Smo.Server = New Microsoft.SqlServer.Management.Smo.Server(connection)

            lstDatabases.Items.Clear()

            ' Any database works as the context for this query because sys.databases is
            ' server-wide; if the server reports no databases, the list stays empty.
            If server.Databases.Count > 0 Then
                ' OBJECT_ID is evaluated only for ONLINE databases, so databases in any other
                ' state get NULL and are never probed; a NULL ObjectID also means the table is
                ' absent.
                Using ds = server.Databases(0).ExecuteWithResults("SELECT name AS DBName, " & _
                                                                  "CASE WHEN state_desc = 'ONLINE' " & _
                                                                    "THEN OBJECT_ID(QUOTENAME(name) + '.[dbo].[globalconfig]', 'U') " & _
                                                                  "END AS ObjectID " & _
                                                                  "FROM sys.databases ")
                    Dim item As ListViewDataItem
                    For Each dt As DataTable In ds.Tables
                        For Each row As DataRow In dt.Rows
                            item = New ListViewDataItem(row("DBName"))
                            ' Items start disabled and unchecked. For example, an online database
                            ' with dbo.globalconfig gets a non-null ObjectID and becomes checked
                            ' and enabled.
                            item.Enabled = False
                            If Not row("ObjectID").Equals(DBNull.Value) AndAlso item.Text.ToUpper <> "ESKIMOMASTER" Then
                                item.CheckState = Enumerations.ToggleState.On
                                item.Enabled = True
                            End If
                            lstDatabases.Items.Add(item)
                        Next
                        ' Only the first result table is read.
                        Exit For
                    Next
                End Using
            End If


        Catch ex As Exception
            ' Shows the outer message and, when present, the inner exception's message after a
            ' blank line.
            RadMessageBox.Show(Me, ex.Message & If(ex.InnerException IsNot Nothing, vbCrLf & vbCrLf & ex.InnerException.Message, ""), "Connection to SQL Server Failed", MessageBoxButtons.OK, RadMessageIcon.Error)
        Finally
            Cursor.Current = mouse
        End Try


    End Sub

End Class
