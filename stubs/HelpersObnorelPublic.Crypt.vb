' Stand-in for the outside helper library HelpersObnorelPublic (Crypt.MD5): MD5 hashes of text,
' written from the callers in src/.
Namespace HelpersObnorelPublic.Crypt

    Public Class MD5

        Public Enum MD5Format
            Hex
        End Enum

        ''' <summary>The MD5 hash of the UTF-8 text as 32 lower-case hex digits.</summary>
        Public Shared Function MD5Hash(text As String, Optional format As MD5Format = MD5Format.Hex) As String
            Using hasher As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
                Dim hash As Byte() = hasher.ComputeHash(System.Text.Encoding.UTF8.GetBytes(If(text, String.Empty)))
                Return String.Concat(hash.Select(Function(b) b.ToString("x2")))
            End Using
        End Function

    End Class

End Namespace
