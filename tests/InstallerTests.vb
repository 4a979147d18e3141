Imports System.DirectoryServices
Imports HelpersAutoprov

''' <summary>
''' The application-pool installer on the IIS metabase stand-in, in a temporary working folder (the metabase
''' file is C:\NinjaAutoprovAppData\/iis_metabase.xml relative to it).
''' </summary>
Public Class InstallerTests

    ''' <summary>
    ''' These are the ADSI paths the installer writes under. Pools are created below AppPools, and
    ''' the root virtual directory is assigned to a pool.
    ''' </summary>
    Private Const AppPools As String = "IIS://localhost/W3SVC/AppPools"
    Private Const RootVDir As String = "IIS://localhost/W3SVC/1/Root"

    <Fact>
    Public Sub CreatesPoolOnceAndAssignsVDirToIt()
        ' The working folder is switched to a new temporary folder, because the metabase file is
        ' found relative to it. The previous folder is kept so Finally can restore it.
        Dim previous = Environment.CurrentDirectory
        Dim dir = Path.Combine(Path.GetTempPath(), "installer_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(dir)
        Environment.CurrentDirectory = dir
        Try
            Dim pool = "Pool_" & Guid.NewGuid.ToString("N")
            Installer.CreateApplicationPool(AppPools, pool)
            ' The second call for the same name must not add a second pool entry.
            Installer.CreateApplicationPool(AppPools, pool)
            Dim metabase = File.ReadAllText(Path.Combine("C:\NinjaAutoprovAppData\", "iis_metabase.xml"))
            ' Splitting on the pool's path followed by a quote and subtracting 1 counts its
            ' occurrences: exactly 1.
            Assert.Equal(1, metabase.Split({AppPools & "/" & pool & """"}, StringSplitOptions.None).Length - 1)

            Installer.AssignVDirToAppPool(RootVDir, pool)
            Assert.Equal(pool, New DirectoryEntry(RootVDir).Properties("AppPoolId")(0))

            ' A virtual directory path is refused as a pool parent. The message is wrapped with
            ' the method's prefix.
            Dim ex = Assert.Throws(Of Exception)(Sub() Installer.CreateApplicationPool(RootVDir, pool))
            Assert.StartsWith("Failed in CreateAppPool with the following exception: Application pools can only be created", ex.Message)

            ex = Assert.Throws(Of Exception)(Sub() Installer.AssignVDirToAppPool(AppPools & "/" & pool, pool))
            Assert.Equal("Failed in AssignVDirToAppPool with the following exception: Only virtual directories can be assigned to application pools", ex.Message)
        Finally
            ' The working folder is restored before deleting, since the temporary folder cannot be
            ' deleted while it is still current.
            Environment.CurrentDirectory = previous
            Directory.Delete(dir, True)
        End Try
    End Sub

End Class
