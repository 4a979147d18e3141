' Stand-in for the outside helper library HelpersObnorelPublic (Common, Enums):
' string, list, GUID, random and date-literal helpers, written from the callers in src/.
Imports System.Globalization

Namespace HelpersObnorelPublic.Enums

    Public Enum RamdomType
        Alphabetical
    End Enum

End Namespace

Namespace HelpersObnorelPublic

    Public Class Common

        Public Enum Base64Coding
            Base64
        End Enum

        ''' <summary>Joins the items, each wrapped in prefix and suffix, with the delimiter.</summary>
        Public Shared Function ArrayToString(list As ArrayList, delimiter As String, Optional prefix As String = "", Optional suffix As String = "") As String
            Dim items As New List(Of String)
            For Each item As Object In list
                items.Add(prefix & CStr(item) & suffix)
            Next
            Return String.Join(delimiter, items)
        End Function

        ''' <summary>Splits the text at the delimiter and converts each part to the given type.</summary>
        Public Shared Function StringToArrayList(text As String, delimiter As String, itemType As Type) As ArrayList
            Dim ret As New ArrayList
            If String.IsNullOrEmpty(text) Then Return ret
            For Each part As String In text.Split(New String() {delimiter}, StringSplitOptions.None)
                ret.Add(CTypeDynamic(part, itemType))
            Next
            Return ret
        End Function

        Public Shared Function StringsEqual(a As String, b As String) As Boolean
            Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>The value converted to the type; Nothing and DBNull give the type's empty value ("" for String).</summary>
        Public Shared Function NotNullValue(value As Object, valueType As Type) As Object
            If value Is Nothing OrElse IsDBNull(value) Then
                If valueType Is GetType(String) Then Return String.Empty
                If valueType.IsValueType Then Return Activator.CreateInstance(valueType)
                Return Nothing
            End If
            If valueType Is GetType(String) Then Return value.ToString
            Return CTypeDynamic(value, valueType)
        End Function

        ''' <summary>A new GUID as hex digits without dashes, cut to the given length.</summary>
        Public Shared Function NewGUID(Optional length As Integer = 32) As String
            Dim s As String = Guid.NewGuid.ToString("N")
            While s.Length < length
                s &= Guid.NewGuid.ToString("N")
            End While
            Return s.Substring(0, length)
        End Function

        Public Shared Function GetRandomString(length As Integer, kind As Enums.RamdomType) As String
            Const letters As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
            Dim bytes(length - 1) As Byte
            Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider
                rng.GetBytes(bytes)
            End Using
            Dim sb As New System.Text.StringBuilder
            For Each b As Byte In bytes
                sb.Append(letters(b Mod letters.Length))
            Next
            Return sb.ToString
        End Function

        ''' <summary>MySQL date text, to be put between quotes: yyyy-MM-dd[ HH:mm:ss].</summary>
        Public Shared Function MySqlDate(value As Date, withTime As Boolean) As String
            Return value.ToString(If(withTime, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd"), CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Access (OLE DB) date text, to be put between #: MM/dd/yyyy[ HH:mm:ss].</summary>
        Public Shared Function OleDbDate(value As Date, withTime As Boolean) As String
            Return value.ToString(If(withTime, "MM/dd/yyyy HH:mm:ss", "MM/dd/yyyy"), CultureInfo.InvariantCulture)
        End Function

        ''' <summary>A quoted SQLite date literal: 'yyyy-MM-dd HH:mm:ss'.</summary>
        Public Shared Function SQLiteDate(value As Date) As String
            Return "'" & value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
        End Function

        ''' <summary>The UTF-8 bytes of the text as Base64.</summary>
        Public Shared Function Base64Encode(text As String, coding As Base64Coding) As String
            If text Is Nothing Then text = String.Empty
            Return Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(text))
        End Function

    End Class

End Namespace
