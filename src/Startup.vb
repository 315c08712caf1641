Imports System.IO
Imports RedGate.SQLCompare.Engine
Imports Microsoft.Win32
Imports System.Windows.Forms
Imports Telerik.WinControls

Module Startup

	Public Sub Main()
		Dim argProps As New clsFormProps

		Try
			' Switches are case-insensitive and take a - or / prefix. A value switch given last
			' has no following argument, so reading t + 1 throws and the message below is shown.
			For t As Int16 = 0 To My.Application.CommandLineArgs.Count - 1
				Select Case My.Application.CommandLineArgs(t).ToUpper
					Case "-S", "/S"     'Server
						argProps.Server = My.Application.CommandLineArgs(t + 1)
					Case "-D", "/D"     'Database
						argProps.Database = My.Application.CommandLineArgs(t + 1)
					Case "-PT", "/PT"   'Port Number
						' CInt throws on a non-numeric port, and UsePort is set only after a port
						' parses.
						argProps.PortNumber = CInt(My.Application.CommandLineArgs(t + 1))
						argProps.UsePort = True
					Case "-U", "/U"     'Username
						argProps.UserName = My.Application.CommandLineArgs(t + 1)
					Case "-P", "/P"     'Password
						argProps.Password = My.Application.CommandLineArgs(t + 1)
					Case "-A", "/A"     'Use Windows Credentials
						' CBool accepts True, False or a number; other text throws.
						argProps.WindowsAuth = CBool(My.Application.CommandLineArgs(t + 1))
					Case "-C", "/C"      'Caption
						argProps.Caption = My.Application.CommandLineArgs(t + 1)
					Case "-E", "/E"     'Encrypted password
						' This switch takes no value and only marks the password as encrypted.
						argProps.DecryptString = True
					Case "-CC", "/CC"   'ClosingCaption
						argProps.ClosingCaption = My.Application.CommandLineArgs(t + 1)
					Case "-POSTSQL", "/POSTSQL"   'Path to the location of the Post-Update SQL file
						argProps.PostUpdateSQLFilePath = My.Application.CommandLineArgs(t + 1)
					Case "-PRESQL", "/PRESQL"   'Path to the location of the Pre-Update SQL file
						argProps.PreUpdateSQLFilePath = My.Application.CommandLineArgs(t + 1)
					Case "-REGPATH", "/REGPATH"	'the path to the registry key holding Redgate product information
						argProps.RegKeyPath = My.Application.CommandLineArgs(t + 1)
					Case "-REGFIELD", "/REGFIELD" 'the field holding the installation folder in the registry key
						argProps.RegKeyField = My.Application.CommandLineArgs(t + 1)
				End Select
			Next

			' Only Nothing counts as missing, so a server or database given as an empty argument
			' still skips the wizard.
			If argProps.Server Is Nothing OrElse argProps.Database Is Nothing Then
				' Show wizard
				Application.Run(New FrmStartup)
			Else
				'set up the main window directly from the command-line specified parameters
				MainForm = New frmMain()
				MainForm.Props = CType(argProps.Clone(), clsFormProps)
				MainForm.Props.SetDatabaseDetails()
				Application.Run(MainForm)
			End If
		Catch ex As Exception
			' Exceptions that escape the wizard or the main window also end here and are reported
			' as command-line errors.
			RadMessageBox.Show("There was a problem with the command-line arguments you specified." & vbCrLf & ex.Message, "Command-Line Error", MessageBoxButtons.OK, Telerik.WinControls.RadMessageIcon.Error)
		End Try

	End Sub

End Module
