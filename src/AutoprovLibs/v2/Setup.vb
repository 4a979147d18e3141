Namespace AutoprovLibs.v2

Public Class Setup

    ''' <summary>What HelpersAutoprov.Software.GenerateAPR packs.</summary>
    Public Enum SoftwarePackageType
        ''' <summary>The APR alone (key.apr).</summary>
        AprOnly = 0
        ''' <summary>A zip of the setup template that SoftwareNEW.GetVersionInfo chooses, with key.apr beside it.</summary>
        SetupAndApr = 1
    End Enum

End Class

End Namespace
