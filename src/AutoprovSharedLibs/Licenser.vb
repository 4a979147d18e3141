Namespace AutoprovSharedLibs
Public Class Licenser

    ''' <summary>
    ''' Result of a licence request: the key, whether the task was done, and the error if any.
    ''' </summary>
    Public Class RequestLicense
        Public Property LicenseKey As String
        Public Property TaskDone As Boolean
        Public Property Exception As OBJ_Exception

        Public Class OBJ_Exception
            Public Sub New(code As Enums.ErrorTypes.Licenseing)
                Me.Code = code
            End Sub
            Public Property Code As Enums.ErrorTypes.Licenseing
        End Class
    End Class

End Class
End Namespace
