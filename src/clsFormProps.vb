''' <summary>
''' Holds one form's connection and update settings and turns them into a clsSQLServerDetails object
''' when SetDatabaseDetails is called; DatabaseDetails stays Nothing until then unless assigned
''' directly.
''' </summary>
Public Class clsFormProps
    Implements ICloneable
    Public Property Server As String
    Public Property Database As String
    Public Property WindowsAuth As Boolean
    Public Property UserName As String
    Public Property Password As String
    Public Property PortNumber As Integer
    Public Property UsePort As Boolean
    Public Property DecryptString As Boolean
    Public Property Caption As String
    Public Property ClosingCaption As String
    Public Property PostUpdateSQLFilePath As String
    Public Property PreUpdateSQLFilePath As String
    Public Property RegKeyPath As String
    Public Property RegKeyField As String
    Public Property DatabaseDetails As clsSQLServerDetails

    Public Sub SetDatabaseDetails()
        '--get a details collection object and populate it for this dB
        DatabaseDetails = New clsSQLServerDetails
        With DatabaseDetails
            .Database = Database
            .Location = Server
            .UserName = UserName
            ' When DecryptString is True the password goes through the XOR routine, which undoes
            ' its own output, so a password stored in that form comes back as plain text.
            .Password = If(DecryptString, EncryptString(Password), Password)
            .IncludePort = UsePort
            .Port = PortNumber
            .UseIntegratedSecurity = WindowsAuth
        End With
    End Sub
    Private Function EncryptString(sRaw As String) As String
        Dim sCypher As String = ""
        Dim iCount As Integer
        ' Each character is XORed with the key character at the same position, so input must not
        ' be longer than the key string, since Mid past its end returns an empty string, which Asc
        ' rejects; Len of Nothing is 0, giving an empty result.
        For iCount = 1 To Len(sRaw)
            sCypher = sCypher & Chr(Asc(Mid(sRaw, iCount, 1)) Xor Asc(Mid("ENCRYPTION_KEY_PLACEHOLDER_0000000000000", iCount, 1)))
        Next
        EncryptString = sCypher
    End Function

    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' The copy shares the same DatabaseDetails object, but SetDatabaseDetails on either one
        ' assigns a fresh object, leaving the other untouched.
        Return Me.MemberwiseClone ' Shallow copy
    End Function
End Class
