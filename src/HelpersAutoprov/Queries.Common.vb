Namespace HelpersAutoprov
Partial Public Class Queries

#Region "PRIVATE CLASS"
    Partial Private Class Common

    End Class
#End Region
End Class
End Namespace
