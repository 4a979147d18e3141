Imports System.Xml.Serialization

Namespace AutoprovLibs.v2

''' <summary>
''' Reads and writes the server's settings (Structures.Config) in an XML file. The file is read on
''' every call, so an interaction stamp that another process saved is seen by the next reader.
''' </summary>
Public Class Config

    Private Const ConfigFilePath As String = "C:\NinjaAutoprovAppData\config.xml"

    Private Shared ReadOnly SaveLock As New Object

    ''' <summary>
    ''' The settings in the file. A missing file gives the defaults, which are written back. There
    ''' is one file and no cache, so neither argument changes what is read.
    ''' </summary>
    Public Shared Function GetConfig(forceReload As Boolean, index As Integer) As Global.AutoprovLibs.v2.Structures.Config
        If Not File.Exists(ConfigFilePath) Then
            Dim config As New Global.AutoprovLibs.v2.Structures.Config
            config.ServerSyncs.Add(New Global.AutoprovLibs.v2.Structures.Config.ServerSync With {.Type = Global.HelpersAutoprov.Enums.Sync.ServerSyncType.PhoneLicences})
            SaveConfig(config)
            Return config
        End If
        Using fs As FileStream = File.OpenRead(ConfigFilePath)
            Return CType(New XmlSerializer(GetType(Global.AutoprovLibs.v2.Structures.Config)).Deserialize(fs), Global.AutoprovLibs.v2.Structures.Config)
        End Using
    End Function

    ''' <summary>
    ''' Writes a temporary file and renames it over the config file, so a reader never finds a
    ''' half-written file. True on success.
    ''' </summary>
    Public Shared Function SaveConfig(config As Global.AutoprovLibs.v2.Structures.Config) As Boolean
        Dim tmpFile As String = ConfigFilePath & "." & Guid.NewGuid.ToString("N") & ".tmp"
        Try
            SyncLock SaveLock
                Dim folder As String = Path.GetDirectoryName(ConfigFilePath)
                If folder > "" AndAlso Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)
                Using fs As FileStream = File.Create(tmpFile)
                    Call New XmlSerializer(GetType(Global.AutoprovLibs.v2.Structures.Config)).Serialize(fs, config)
                End Using
                If File.Exists(ConfigFilePath) Then
                    File.Replace(tmpFile, ConfigFilePath, Nothing)
                Else
                    File.Move(tmpFile, ConfigFilePath)
                End If
            End SyncLock
            Return True
        Catch ex As Exception
            If File.Exists(tmpFile) Then File.Delete(tmpFile)
            Return False
        End Try
    End Function

    Public Class GenericConverters
        ''' <summary>
        ''' The config's database as the one connection SQL2 uses. forceReset comes from
        ''' SetDbConnectionsII; the file is read anew on every call anyway.
        ''' </summary>
        Public Shared Function ConvertDbConnections(forceReset As Boolean) As List(Of HelpersObnorelPublic.SQL2.DB_Connection)
            Dim config = GetConfig(forceReset, 0)
            Dim cs As New System.Data.Common.DbConnectionStringBuilder
            If config.DbType = HelpersObnorelPublic.SQL2.dbTypes.MySql Then
                cs("Server") = config.DbServer
                cs("Port") = config.DbPort
                cs("Database") = config.DbName
                cs("User ID") = config.DbUser
                cs("Password") = config.DbPassword
            Else
                ' SQLite, and the OleDB stand-in that keeps its tables in a SQLite file.
                cs("Data Source") = config.DbName
            End If
            Return New List(Of HelpersObnorelPublic.SQL2.DB_Connection) From {
                New HelpersObnorelPublic.SQL2.DB_Connection With {.Name = config.DbName, .DbType = config.DbType, .ConnectionString = cs.ConnectionString}
            }
        End Function
    End Class

End Class

End Namespace
