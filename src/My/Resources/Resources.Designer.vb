Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("UpdateSchemaFromSnapshot.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property backup() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("backup", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Try
        '''IF NOT EXISTS(SELECT 1 FROM sys.databases WHERE name = &apos;$(DatabaseName)&apos; AND compatibility_level=100)
        '''    BEGIN
        '''        ALTER DATABASE [$(DatabaseName)]SET COMPATIBILITY_LEVEL = 100
        '''        PRINT &apos;Compatibility level updated to 100&apos;
        '''    End
        '''ELSE
        '''    PRINT &apos;Compatibility level already at 100&apos;
        '''    
        '''TRY
        '''    ALTER DATABASE [$(DatabaseName)] SET AUTO_CLOSE OFF
        '''END TRY
        '''BEGIN CATCH
        ''' 	DECLARE @ErrorMessage NVARCHAR(4000);
        '''	DECLARE @ErrorSeverity INT;
        '''	DECLARE @ErrorState INT;
        '''	DECLARE @ErrorNumber INT;
        '''	DECLARE @Err [rest of string was truncated]&quot;;.
        '''</summary>
        Friend ReadOnly Property CheckCompatibilityLevel() As String
            Get
                Return ResourceManager.GetString("CheckCompatibilityLevel", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to EXECUTE master.dbo.xp_restore_headeronly  @backupfile = &apos;{Path}&apos;/*, [@server=N&apos;servername&apos;,][ @mediapassword=N&apos;password&apos;,] [@password=N&apos;password&apos;] 
        '''drop table if exists  [tblSQLUpgradeRestoreFileList]
        '''create table [tblSQLUpgradeRestoreFileList] (
        '''    &apos;LogicalName&apos; nVarchar(128),                 -- Logical name of the file.
        '''    PhysicalName nVarchar(260),                -- Physical or operating-system name of the file.
        '''    Type char(1),                              -- Type of file. D = Rows data file. L = Log file. F = Full-text catalog. S = FILESTREAM data [rest of string was truncated]&quot;;.
        '''</summary>
        Friend ReadOnly Property GetBackupDetails() As String
            Get
                Return ResourceManager.GetString("GetBackupDetails", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to DROP TABLE IF EXISTS  [tblSQLUpgradeRestoreFileList]
        '''CREATE TABLE [tblSQLUpgradeRestoreFileList](
        '''	[LogicalName] [nvarchar](128) NOT NULL,
        '''	[PhysicalName] [nvarchar](260) NOT NULL,
        '''	[BackupDir] [nvarchar](260) NOT NULL,
        '''	[FileName] [nvarchar](260) NOT NULL
        ''')
        '''
        '''
        '''SELECT F.physical_name FROM sys.database_files F WHERE F.type=0;.
        '''</summary>
        Friend ReadOnly Property GetDataFilePath() As String
            Get
                Return ResourceManager.GetString("GetDataFilePath", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property green_tick() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("green tick", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NewSchemaUpdate() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NewSchemaUpdate", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property SchemaUpdateImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("SchemaUpdateImage", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Icon similar to (Icon).
        '''</summary>
        Friend ReadOnly Property SQL() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("SQL", resourceCulture)
                Return CType(obj, System.Drawing.Icon)
            End Get
        End Property
    End Module
End Namespace
