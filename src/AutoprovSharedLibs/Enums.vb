Namespace AutoprovSharedLibs
Public Class Enums

    Public Class Services
        ''' <summary>
        ''' Service.GetServiceType parses the first query-string value of services.aspx by member
        ''' name, and BuildServiceURL writes the name, so the names are the protocol.
        ''' </summary>
        Public Enum ServiceType
            general = 0
            unknown = 1
            ReloadAutoprovAppicationData = 11
            ReloadLicense = 12
            ReloadProfiles = 13
            ReloadDataPoll = 14
            ReloadBrandsParamsSalts = 15
            sync_lic = 21
            license_removal = 22
            license_reset = 23
        End Enum
    End Class

    Public Class ErrorTypes
        Public Enum Licenseing
            PhoneLicenseIsNotCorrect_101 = 101
        End Enum
    End Class

End Class
End Namespace
