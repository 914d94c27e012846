' Holds one database's name, total size and list of files, and builds the T-SQL text to detach it
' and to attach it from those files. Setting Database rebuilds the detach script. Each Add stores
' a copy of the given file record, adds its size and rebuilds the whole attach script from every
' stored file. Database should be set before Add, because each copy and the attach script take the
' name current at that moment. Clear resets everything except the Vista and SQL 2005 flags.
Imports System
Imports System.Collections

Public Class DBase
    Private lDbSize As Long
    Private sDatabase As String
    Private sAttachScript, sDetachScript As String
    Private bBackup, bDetached As Boolean
    Private bVista, bSQL2005 As Boolean
    Public Files As ArrayList

    Public Sub New()
        sDatabase = ""
        lDbSize = 0
        Files = New ArrayList
        sAttachScript = ""
        sDetachScript = ""
        bBackup = False
        bDetached = False
        bVista = False
        bSQL2005 = False
    End Sub

    Public Property Database() As String
        Get
            Database = sDatabase
        End Get
        Set(ByVal Value As String)
            sDatabase = Value
            ' Rebuilt on every assignment, so the detach script always names the current database.
            sDetachScript = "exec sp_detach_db @dbname='" & sDatabase & "'"
        End Set
    End Property

    Public Property DbSize() As Long
        Get
            DbSize = lDbSize
        End Get
        Set(ByVal Value As Long)
            lDbSize = Value
        End Set
    End Property

    ''' <summary>
    ''' Stores a new DBFile rather than the passed object, so later changes to _file do not reach
    ''' Files; the copy's Database comes from this instance, not from _file.
    ''' </summary>
    Public Sub Add(ByRef _file As DBFile)
        Dim oDbFile As New DBFile
        Dim nCount As Integer
        oDbFile.Database = Database
        oDbFile.FileName = _file.FileName
        oDbFile.FileSize = _file.FileSize
        oDbFile.Logfile = _file.Logfile
        Files.Add(oDbFile)
        lDbSize = lDbSize + _file.FileSize
        nCount = 0
        ' Example: database Sales with files a.mdf and b.ldf gives exec sp_attach_db
        ' @dbname='Sales', @filename1='a.mdf',@filename2='b.ldf' once the trailing comma is cut
        ' below.
        sAttachScript = "exec sp_attach_db @dbname='" & Database & "', "
        For Each aFile As DBFile In Files
            nCount = nCount + 1
            ' Numbering starts at 1 and follows list order; single quotes in a file name are
            ' doubled so they stay inside the T-SQL literal.
            sAttachScript = sAttachScript & String.Format("@filename{0}='{1}',", nCount, aFile.FileName.Replace("'", "''"))
        Next
        ' Files holds at least the file just added, so after the loop the text always ends with
        ' the comma of the last entry.
        If sAttachScript.EndsWith(",") Then
            sAttachScript = sAttachScript.Substring(0, sAttachScript.Length - 1)
        End If
    End Sub

    Public Sub Clear()
        Files.Clear()
        sDatabase = ""
        lDbSize = 0
        sAttachScript = ""
        sDetachScript = ""
        bDetached = False
        bBackup = False
    End Sub

    Public ReadOnly Property AttachScript() As String
        Get
            AttachScript = sAttachScript
        End Get
    End Property

    Public ReadOnly Property DetachScript() As String
        Get
            DetachScript = sDetachScript
        End Get
    End Property

    Public Property IsBackuped() As Boolean
        Get
            IsBackuped = bBackup
        End Get
        Set(ByVal Value As Boolean)
            bBackup = Value
        End Set
    End Property


    Public Property IsDetached() As Boolean
        Get
            IsDetached = bDetached
        End Get
        Set(ByVal Value As Boolean)
            bDetached = Value
        End Set
    End Property


    Public Property IsVistaDb() As Boolean
        Get
            IsVistaDb = bVista
        End Get
        Set(ByVal Value As Boolean)
            bVista = Value
        End Set
    End Property


    Public Property IsSQL2005() As Boolean
        Get
            IsSQL2005 = bSQL2005
        End Get
        Set(ByVal Value As Boolean)
            bSQL2005 = Value
        End Set
    End Property
End Class
