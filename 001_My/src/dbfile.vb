''' <summary>
''' Record for one database file: its path, size, owning database name and whether it is a log file
''' or backed up. DBase.Add copies FileName, FileSize and Logfile from such a record into a new one
''' carrying its own Database, sums FileSize into the database size and puts FileName in the attach
''' script; IsBackuped is not copied. The constructor starts both strings empty rather than Nothing.
''' </summary>
Public Class DBFile
    Private sFileName As String
    Private lFileSize As Long
    Private sDatabase As String
    Private bLogfile, bBackup As Boolean

    Public Sub New()
        sFileName = ""
        sDatabase = ""
        lFileSize = 0
        bLogfile = False
        bBackup = False
    End Sub
    Public Property FileName() As String
        Get
            FileName = sFileName
        End Get
        Set(ByVal Value As String)
            sFileName = Value
        End Set
    End Property

    Public Property Database() As String
        Get
            Database = sDatabase
        End Get
        Set(ByVal Value As String)
            sDatabase = Value
        End Set
    End Property

    Public Property FileSize() As Long
        Get
            FileSize = lFileSize
        End Get
        Set(ByVal Value As Long)
            lFileSize = Value
        End Set
    End Property

    Public Property Logfile() As Boolean
        Get
            Logfile = bLogfile
        End Get
        Set(ByVal Value As Boolean)
            bLogfile = Value
        End Set
    End Property
    Public Property IsBackuped() As Boolean
        Get
            IsBackuped = bBackup
        End Get
        Set(ByVal Value As Boolean)
            bBackup = Value
        End Set
    End Property
End Class
