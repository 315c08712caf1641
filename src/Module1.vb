Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.SqlServer.Management.Smo

Module Module1
    Public MainForm As frmMain 'Old style forms don't like to be instantiated from other forms (deadlock on .ShowDialog); this is used as a front

    ''' <summary>
    ''' Folder holding the executable, independent of the current working directory.
    ''' </summary>
    Function AppDir() As String
        Return AppDomain.CurrentDomain.BaseDirectory()
    End Function
End Module
