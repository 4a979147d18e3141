' Formats dates as hyphen-separated text, substituting a fixed date when the date is unset.
Namespace HelpersAutoprov
Public Class Formatting

    Public Shared Function AprDate(inDate As Date) As String
        If inDate = Nothing Then
            inDate = New Date(1899, 12, 31)
        End If
        Return Format(inDate, "yyyy-MM-ddTHH-mm-ss")
    End Function

End Class
End Namespace
