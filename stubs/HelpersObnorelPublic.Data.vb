' Stand-in for the outside helper library HelpersObnorelPublic (Data): query-string parser,
' DataRow/DataTable to objects, XML serialization and the (optionally AES-encrypted) sync messages.
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Xml.Serialization

Namespace HelpersObnorelPublic

    Public Class Data

        ''' <summary>
        ''' Fills a new T from "name=value" pairs split at the separator (a leading "?" is dropped).
        ''' Names match T's properties ignoring case; values are unescaped and converted to the property type.
        ''' </summary>
        Public Shared Function QueryStringToObject(Of T As New)(queryString As String, separator As String) As T
            Dim ret As New T
            If String.IsNullOrEmpty(queryString) Then Return ret
            If queryString.StartsWith("?") Then queryString = queryString.Substring(1)
            For Each pair As String In queryString.Split(New String() {separator}, StringSplitOptions.RemoveEmptyEntries)
                Dim pos As Integer = pair.IndexOf("=")
                If pos < 1 Then Continue For
                SetProperty(ret, pair.Substring(0, pos), Uri.UnescapeDataString(pair.Substring(pos + 1)))
            Next
            Return ret
        End Function

        ''' <summary>A new T filled from the columns of the row that match its properties by name (ignoring case); DBNull is skipped.</summary>
        Public Shared Function DataRowToGeneric(Of T As New)(row As DataRow) As T
            Dim ret As New T
            If row Is Nothing Then Return ret
            For Each col As DataColumn In row.Table.Columns
                If Not IsDBNull(row(col)) Then SetProperty(ret, col.ColumnName, row(col))
            Next
            Return ret
        End Function

        Public Shared Function DataTableToList(Of T As New)(dt As DataTable) As List(Of T)
            Dim ret As New List(Of T)
            If dt Is Nothing Then Return ret
            For Each row As DataRow In dt.Rows
                ret.Add(DataRowToGeneric(Of T)(row))
            Next
            Return ret
        End Function

        ''' <summary>The object serialized (XmlSerializer) under the given root; ChildNodes(0) is the declaration.</summary>
        Public Shared Function GenericToXML(obj As Object, rootName As String) As XmlDocument
            Dim doc As New XmlDocument
            doc.Load(New IO.MemoryStream(Serialize(obj, obj.GetType, rootName)))
            Return doc
        End Function

        Public Shared Function XMLtoGeneric(Of T)(xml As String, rootName As String, ByRef ex As Exception) As T
            Try
                Dim ser As New XmlSerializer(GetType(T), New XmlRootAttribute(rootName))
                Using reader As New IO.StringReader(xml)
                    Return CType(ser.Deserialize(reader), T)
                End Using
            Catch e As Exception
                ex = e
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The object as UTF-8 XML bytes. With encrypt, the bytes are AES-encrypted with the key
        ''' (see AesEncrypt) and handed back as ASCII Base64 text.
        ''' </summary>
        Public Shared Function SerializeObject(Of T)(obj As T, encrypt As Boolean, key As String) As Byte()
            Dim bytes As Byte() = Serialize(obj, GetType(T), GetType(T).Name)
            If encrypt Then bytes = System.Text.Encoding.ASCII.GetBytes(Convert.ToBase64String(AesEncrypt(bytes, key)))
            Return bytes
        End Function

        ''' <summary>Reverses SerializeObject; Nothing when the bytes can't be read (wrong key, broken data).</summary>
        Public Shared Function DeserializeObject(Of T)(data As Byte(), encrypted As Boolean, key As String) As T
            Try
                If encrypted Then data = AesDecrypt(Convert.FromBase64String(System.Text.Encoding.ASCII.GetString(data)), key)
                Dim ser As New XmlSerializer(GetType(T), New XmlRootAttribute(GetType(T).Name))
                Using ms As New IO.MemoryStream(data)
                    Return CType(ser.Deserialize(ms), T)
                End Using
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Private Shared Function Serialize(obj As Object, objType As Type, rootName As String) As Byte()
            Dim ser As New XmlSerializer(objType, New XmlRootAttribute(rootName))
            Dim ns As New XmlSerializerNamespaces
            ns.Add("", "")
            Using ms As New IO.MemoryStream
                Using w As XmlWriter = XmlWriter.Create(ms, New XmlWriterSettings With {.Encoding = New System.Text.UTF8Encoding(False)})
                    ser.Serialize(w, obj, ns)
                End Using
                Return ms.ToArray
            End Using
        End Function

        ' AES-256-CBC, PKCS7; the key is SHA-256 of the UTF-8 key text; a random IV leads the cipher text.
        Private Shared Function AesEncrypt(plain As Byte(), key As String) As Byte()
            Using alg As Aes = Aes.Create(), sha As SHA256 = SHA256.Create()
                alg.Key = sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(key))
                alg.GenerateIV()
                Using enc As ICryptoTransform = alg.CreateEncryptor()
                    Dim cipher As Byte() = enc.TransformFinalBlock(plain, 0, plain.Length)
                    Return alg.IV.Concat(cipher).ToArray
                End Using
            End Using
        End Function

        Private Shared Function AesDecrypt(data As Byte(), key As String) As Byte()
            Using alg As Aes = Aes.Create(), sha As SHA256 = SHA256.Create()
                alg.Key = sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(key))
                alg.IV = data.Take(16).ToArray
                Using dec As ICryptoTransform = alg.CreateDecryptor()
                    Return dec.TransformFinalBlock(data, 16, data.Length - 16)
                End Using
            End Using
        End Function

        ' Sets the writable property whose name matches (ignoring case), converting the value; values that don't convert are skipped.
        Private Shared Sub SetProperty(target As Object, name As String, value As Object)
            Dim prop As PropertyInfo = target.GetType.GetProperty(name.Trim, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
            If prop Is Nothing OrElse Not prop.CanWrite Then Exit Sub
            Try
                prop.SetValue(target, ConvertValue(value, prop.PropertyType), Nothing)
            Catch ex As Exception
            End Try
        End Sub

        Private Shared Function ConvertValue(value As Object, targetType As Type) As Object
            Dim t As Type = If(Nullable.GetUnderlyingType(targetType), targetType)
            If t.IsInstanceOfType(value) Then Return value
            If t Is GetType(String) Then Return value.ToString
            If t.IsEnum Then
                If IsNumeric(value) Then Return [Enum].ToObject(t, CLng(value))
                Return [Enum].Parse(t, value.ToString, True)
            End If
            Return CTypeDynamic(value, t)
        End Function

    End Class

End Namespace
