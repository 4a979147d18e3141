Imports System.Xml.Serialization

Namespace AutoprovLibs

''' <summary>
''' The server licence: the server's own configuration (type, GUIDs, partner URLs, salt, trial days)
''' and the licensed features (branding, modules). It is a plain XML file (XmlSerializer of Lic).
''' </summary>
Public Class ServerLicense

    Private Const LicenseFilePath As String = "C:\NinjaAutoprovAppData\server_license.xml"

    Public Class Enums
        Public Enum ServerType
            Primary = 0
            Fallback = 1
        End Enum

        Public Enum Modules
            ACS_Provisioning = 1
        End Enum
    End Class

    Public Class LicLicensing
        Public TrialDays As Integer
        Public UseInternRequest As Boolean
    End Class

    Public Class LicPrimaryServer
        Public Enabled As Boolean
        Public ServerGUID As String
        Public AutoprovURL As String
        Public Description As String
    End Class

    Public Class LicBrand
        Public BrandID As Integer
        Public BrandName As String
        Public Enabled As Boolean
    End Class

    Public Class Lic
        Public Licensing As New LicLicensing
        Public customerGUID As String
        Public serverType As Enums.ServerType
        Public serverGUID As String
        Public autoprovURL As String
        Public saltKey As String
        ''' <summary>Primary: its fallback server.</summary>
        Public enableFallback As Boolean
        Public fallbackServerGUID As String
        Public fallbackAutoprovURL As String
        Public fallbackDescription As String
        ''' <summary>Fallback: the primary servers it pulls from.</summary>
        Public PrimaryServers As New List(Of LicPrimaryServer)
        Public Brands As New List(Of LicBrand)
        Public enableBranding As Boolean
        Public Modules As New List(Of Enums.Modules)

        ''' <summary>For XmlSerializer.</summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' With readFile, the values of the licence file (filePath, or LicenseFilePath when empty);
        ''' a missing or unreadable file throws. The first argument is not used.
        ''' </summary>
        Public Sub New(unused As Boolean, readFile As Boolean, filePath As String)
            If Not readFile Then Return
            If String.IsNullOrEmpty(filePath) Then filePath = LicenseFilePath
            Dim l As Lic
            Using fs As FileStream = File.OpenRead(filePath)
                l = CType(New XmlSerializer(GetType(Lic)).Deserialize(fs), Lic)
            End Using
            Licensing = l.Licensing
            customerGUID = l.customerGUID
            serverType = l.serverType
            serverGUID = l.serverGUID
            autoprovURL = l.autoprovURL
            saltKey = l.saltKey
            enableFallback = l.enableFallback
            fallbackServerGUID = l.fallbackServerGUID
            fallbackAutoprovURL = l.fallbackAutoprovURL
            fallbackDescription = l.fallbackDescription
            PrimaryServers = l.PrimaryServers
            Brands = l.Brands
            enableBranding = l.enableBranding
            Modules = l.Modules
        End Sub
    End Class

    ''' <summary>Whether the licence lists the module.</summary>
    Public Shared Function ModuleIsenabled(lic As Lic, [module] As Enums.Modules) As Boolean
        Return lic.Modules.Contains([module])
    End Function

End Class

End Namespace
