' Holds the settings for one SQL Server connection and turns them into a connection string, either
' for SqlClient or for an ODBC driver. GetSQLConnectionString reads the stored properties on every
' call, so changes take effect on the next call. TestConnection builds a SqlClient string from the
' current settings and tries to open it. It keeps offering a retry until an attempt succeeds or
' the user declines.
Imports System.Data.SqlClient

Public Class clsSQLServerDetails
    Private intID As Integer
    Private intArrayIndex As Integer
    Private booIncludePort As Boolean
    Private strShortDescription As String
    Private strLongDescription As String
    Private strDatabase As String
    Private booUseIntegratedSecurity As Boolean
    Private strPassword As String
    Private strUserName As String
    Private intPort As Integer
    Private strLocation As String

    Public Property LongDescription() As String
        Get
            Return strLongDescription
        End Get
        Set(ByVal value As String)
            strLongDescription = value
        End Set
    End Property

    Public Property Database() As String
        Get
            Return strDatabase
        End Get
        Set(ByVal value As String)
            strDatabase = value
        End Set
    End Property

    Public Property Location() As String

        Get
            Return strLocation
        End Get
        Set(ByVal value As String)
            strLocation = value
        End Set
    End Property

    Public Property Port() As Integer
        Get

            Return intPort
        End Get
        Set(ByVal value As Integer)
            intPort = value
        End Set
    End Property

    Public Property UserName() As String
        Get
            Return strUserName
        End Get
        Set(ByVal value As String)
            strUserName = value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return strPassword
        End Get
        Set(ByVal value As String)
            strPassword = value
        End Set
    End Property

    Public Property UseIntegratedSecurity() As Boolean
        Get
            Return booUseIntegratedSecurity
        End Get
        Set(ByVal value As Boolean)
            booUseIntegratedSecurity = value
        End Set
    End Property

    
    Public Property ShortDescription() As String
        Get
            Return strShortDescription
        End Get
        Set(ByVal value As String)
            strShortDescription = value
        End Set
    End Property


    ''' <summary>
    ''' Builds the string from scratch on each call. For example, SqlClient with Location "srv",
    ''' IncludePort True, Port 1433, Database "db" and integrated security gives "Data
    ''' Source=srv,1433;Initial Catalog=db;Integrated Security=SSPI;". A ReturnType outside the two
    ''' enum members matches no case and returns an empty string.
    ''' </summary>
    Public Function GetSQLConnectionString(Optional ReturnType As SQLStringTypeEnum = SQLStringTypeEnum.SQLClient) As String

        Dim GetSQLConnectionStringRet As String = ""

        Select Case ReturnType
            Case SQLStringTypeEnum.SQLClient    ' ... use SQLClient connection type (System.Data.SqlClient)
                ' The port follows the server after a comma only when IncludePort is set; Port is
                ' appended as is, so a Port of 0 still yields ",0".
                GetSQLConnectionStringRet = "Data Source=" & Location & IIf(IncludePort, "," & Port, "") & _
                    ";Initial Catalog=" & Database

                If UseIntegratedSecurity Then
                    GetSQLConnectionStringRet = GetSQLConnectionStringRet & ";Integrated Security=SSPI;"
                Else
                    ' KeyValue supplies the leading semicolons, so a password holding ";" or "="
                    ' is quoted rather than splitting into extra keywords.
                    GetSQLConnectionStringRet = GetSQLConnectionStringRet & _
                        KeyValue("User ID", UserName) & KeyValue("Pwd", Password) & ";Trusted_Connection=False;"
                End If

            Case SQLStringTypeEnum.SQLODBC     ' ... use odbc connection type (System.Data.ODBC)
                If UseIntegratedSecurity Then
                    GetSQLConnectionStringRet = "Driver={SQL Native Client};Server=" & Location & IIf(IncludePort, "," & Port, "") & _
                        ";Database=" & Database & ";Trusted_Connection=Yes;"
                Else
                    ' The ODBC form passes useOdbcRules, so values with a semicolon are wrapped in
                    ' braces instead of quotes.
                    GetSQLConnectionStringRet = "Driver={SQL Native Client};Server=" & Location & IIf(IncludePort, "," & Port, "") & _
                        ";Database=" & Database & KeyValue("Uid", UserName, True) & KeyValue("Pwd", Password, True) & ";"
                End If
        End Select

        Return GetSQLConnectionStringRet

    End Function

    ''' <summary>
    ''' ";keyword=value", the value quoted when it holds a semicolon, an equals sign, a quote or a
    ''' space (ODBC: braces when it holds a semicolon), so it cannot end the entry early.
    ''' </summary>
    Private Shared Function KeyValue(keyword As String, value As String, Optional useOdbcRules As Boolean = False) As String
        ' Starting the builder with ";" lets the result be appended directly after the previous
        ' entry, giving for example ";Uid=x".
        Dim builder As New System.Text.StringBuilder(";")
        System.Data.Common.DbConnectionStringBuilder.AppendKeyValuePair(builder, keyword, value, useOdbcRules)
        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Closes the connection if it is not already closed and ignores every exception, including the
    ''' one raised when PassedConnection is Nothing.
    ''' </summary>
    Public Sub CloseConnection(PassedConnection As SqlConnection)
        Try
            If Not PassedConnection.State = System.Data.ConnectionState.Closed Then
                PassedConnection.Close()
            End If

            Exit Sub
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Returns True once a connection opens. After each failed attempt it shows the error and tries
    ''' again only when the user picks Retry; otherwise it returns False.
    ''' </summary>
    Public Function TestConnection() As Boolean
        Dim TestConnectionRet As Boolean = False

        Dim conn As New SqlConnection
        Dim strErr As String = ""
        Do
            Try
                CloseConnection(conn)

                ' Uses the default SqlClient form, so ODBC settings are not exercised here.
                conn.ConnectionString = GetSQLConnectionString
                conn.Open()

                TestConnectionRet = True
            Catch ex As Exception
                strErr = ex.Message
            End Try

            If TestConnectionRet Then
                Telerik.WinControls.RadMessageBox.Show(MainForm, "Connection Successful.", "Succeeded", MessageBoxButtons.OK, Telerik.WinControls.RadMessageIcon.Info)
                Exit Do
            Else
                ' Cancel, or any result other than Retry, ends the loop with TestConnectionRet
                ' still False.
                If Not Telerik.WinControls.RadMessageBox.Show(MainForm, "Connection Failed. " + strErr, "Failure", MessageBoxButtons.RetryCancel, Telerik.WinControls.RadMessageIcon.Exclamation) = Windows.Forms.DialogResult.Retry Then
                    Exit Do
                End If
            End If
        Loop

        ' Errors while closing are ignored; Dispose in Finally runs whether Close succeeded or
        ' not.
        Try
            conn.Close()
        Catch
        Finally

            conn.Dispose()

        End Try

        Return TestConnectionRet

    End Function

    Public Property IncludePort() As Boolean
        Get
            Return booIncludePort
        End Get
        Set(ByVal value As Boolean)
            booIncludePort = value
        End Set
    End Property

    Public Property ArrayIndex() As Integer
        Get
            Return intArrayIndex
        End Get
        Set(value As Integer)
            intArrayIndex = value
        End Set
    End Property

    Public Property ID() As Integer
        Get
            Return intID
        End Get
        Set(value As Integer)
            intID = value
        End Set
    End Property

    ''' <summary>
    ''' Numbered from 1, so an uninitialised variable of this type, holding 0, matches neither case
    ''' in GetSQLConnectionString.
    ''' </summary>
    Public Enum SQLStringTypeEnum
        SQLClient = 1
        SQLODBC = 2
    End Enum

End Class
