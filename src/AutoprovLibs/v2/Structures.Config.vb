Namespace AutoprovLibs.v2.Structures

''' <summary>
''' The server's settings, kept as XML (XmlSerializer) in the file that v2.Config reads and writes.
''' The initial values are the defaults that a missing file gets (v2.Config adds the PhoneLicences sync).
''' </summary>
Public Class Config

    Public Class Enums
        ''' <summary>
        ''' The mapped types are above zero: Application.v2.ReloadAutoprovAppicationData tests "> 0".
        ''' </summary>
        Public Enum InteractionType
            NotSet = 0
            ReloadLicense = 1
            ReloadProfiles = 2
            ReloadPollData = 3
            ReloadBrandParamSalts = 4
        End Enum
    End Class

    ''' <summary>A reload that a process asked for, stamped with the time it asked.</summary>
    Public Class Interaction
        Public Property Type As Enums.InteractionType
        Public Property TimeStamp As Date
    End Class

    ''' <summary>A background sync with the partner server and the time it last got an answer.</summary>
    Public Class ServerSync
        Public Property Type As Global.HelpersAutoprov.Enums.Sync.ServerSyncType
        Public Property TimeStamp As Date = #12/31/1899#
        Public Property BgTaskTimerInMinutes As Integer = 15
        Public Property XmlResultsFolder As String = "C:\NinjaAutoprovAppData\logs\sync_phone_licenses"
    End Class

    ''' <summary>A licence key (and optionally a phone id or its MD5) whose calls TraceLog writes down.</summary>
    Public Class LogEntry
        Public Property LicenseKey As String
        Public Property PhoneID As String
    End Class

    Public Property Interactions As New List(Of Interaction)
    ' The lists start empty: XmlSerializer adds the file's entries to the list it finds.
    Public Property ServerSyncs As New List(Of ServerSync)
    Public Property Logging As New List(Of LogEntry)

    Public Property AutoBackup As Boolean
    Public Property AutoBackupTimer As Integer
    Public Property PollCounterTimer As Integer

    ''' <summary>
    ''' The database. MySql: the parts of the connection string. SQLite and OleDB: DbName is the
    ''' database file.
    ''' </summary>
    Public Property DbType As HelpersObnorelPublic.SQL2.dbTypes = HelpersObnorelPublic.SQL2.dbTypes.MySql
    Public Property DbServer As String = "127.0.0.1"
    Public Property DbPort As Integer = 3306
    Public Property DbName As String = "autoprov"
    Public Property DbUser As String = "root"
    Public Property DbPassword As String = ""

End Class

End Namespace
