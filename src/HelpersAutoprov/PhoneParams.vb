' Turns provisioning parameter strings made of name=value entries joined by "|" into lists of
' AprParam, merges up to three such sources, and writes lists back to the same format. Each string
' is cleaned by Params.GetCleanParams and parsed by StringToAprParams, with only the third source
' handled as group parameters. MergeParams then gives the third source priority over the second
' and the second over the first. GetAprParamValue and SetAprParamValue read and upsert single
' entries. SetAprSkipValue rewrites the "\SkipList" entry, whose value is a "::"-separated list of
' name=SKIPVALUE pairs parsed into AprSkipParam.
Imports System.Web
Imports System.Text
Imports HelpersObnorelPublic.Common


Namespace HelpersAutoprov
Public Class PhoneParams

    Public Shared Function GetDbAprParams(params01 As String, params02 As String, params03 As String) As List(Of AprParam)
        Return MergeParams(params01, params02, params03)
    End Function

    Public Shared Function GetDbAprParams(drParams01 As DataRow, drParams02 As DataRow, drParams03 As DataRow) As List(Of AprParam)
        Dim sParams01 As String = ""
        Dim sParams02 As String = ""
        Dim sParams03 As String = ""
        ' A missing row contributes an empty string, which parses to no entries.
        If drParams01 IsNot Nothing Then sParams01 = drParams01("params")
        If drParams02 IsNot Nothing Then sParams02 = drParams02("params")
        If drParams03 IsNot Nothing Then sParams03 = drParams03("params")

        Return MergeParams(sParams01, sParams02, sParams03)
    End Function

    Public Shared Function StringToAprParams(strParams As String, Optional isGroupParams As Boolean = False) As List(Of AprParam)
        Dim result As New List(Of AprParam)
        strParams = Params.GetCleanParams(strParams, isGroupParams)
        For Each tmpParam As String In Split(strParams, "|")
            ' Entries that are empty, have no "=", or start with ";" are dropped.
            If tmpParam > "" AndAlso (tmpParam.IndexOf("=") > -1 And Not tmpParam.StartsWith(";")) Then
                ' The split is at the first "=", so "a=b=c" yields name "a" and value "b=c"; "=x"
                ' yields an empty name, which GetAprParam never matches.
                Dim tmpParamName As String = tmpParam.Substring(0, tmpParam.IndexOf("="))
                Dim tmpParamValue As String = tmpParam.Substring(tmpParam.IndexOf("=") + 1)
                result.Add(New AprParam(tmpParamName, tmpParamValue))
            End If
        Next
        Return result
    End Function

    Public Shared Function MergeParams(params01 As String, params02 As String, params03 As String) As List(Of AprParam)
        Dim aprParams01 As List(Of AprParam) = StringToAprParams(params01)
        Dim aprParams02 As List(Of AprParam) = StringToAprParams(params02)
        Dim aprParams03 As List(Of AprParam) = StringToAprParams(params03, isGroupParams:=True)

        Return MergeParams(aprParams01, aprParams02, aprParams03)
    End Function

    ''' <summary>
    ''' Worked example: first "A=1|B=2", second "B=5|C=6", third "A=9|D=7" give A=9|B=5|D=7|C=6,
    ''' that is, the first source's names in its order, then names only in the third, then names
    ''' only in the second. Entries appended from the second and third lists are the same AprParam
    ''' objects, so later changes to them show in both lists.
    ''' </summary>
    Public Shared Function MergeParams(aprParams01 As List(Of AprParam), aprParams02 As List(Of AprParam), aprParams03 As List(Of AprParam)) As List(Of AprParam)
        Dim result As New List(Of AprParam)
        For Each tmpParam As AprParam In aprParams01
            Dim tmpParamValue As String = tmpParam.Value

            Dim tmpParam03 As AprParam = GetAprParam(aprParams03, tmpParam.Name)
            Dim tmpParam02 As AprParam = GetAprParam(aprParams02, tmpParam.Name)
            If tmpParam03 IsNot Nothing Then
                tmpParamValue = tmpParam03.Value
            ElseIf tmpParam02 IsNot Nothing Then
                tmpParamValue = tmpParam02.Value
            End If
            result.Add(New AprParam(tmpParam.Name, tmpParamValue))
        Next
        For Each tmpParam03 As AprParam In aprParams03
            ' Checking against result rather than the first list also keeps a repeated name in the
            ' third list from being added twice.
            If GetAprParam(result, tmpParam03.Name) Is Nothing Then
                result.Add(tmpParam03)
            End If
        Next
        For Each tmpParam02 As AprParam In aprParams02
            If GetAprParam(result, tmpParam02.Name) Is Nothing Then
                result.Add(tmpParam02)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns the first entry whose name matches case-insensitively via ToLower, or Nothing when
    ''' there is none.
    ''' </summary>
    Friend Shared Function GetAprParam(aprParams As List(Of AprParam), paramName As String) As AprParam
        Dim result As AprParam = Nothing
        For Each tmpParam As AprParam In aprParams
            If tmpParam.Name > "" AndAlso tmpParam.Name.ToLower = paramName.ToLower Then
                result = tmpParam
                Exit For
            End If
        Next
        Return result
    End Function

    Public Shared Function GetAprParamValue(aprParams As List(Of AprParam), paramName As String) As String
        Dim result As String = ""
        Dim tmpParam As AprParam = aprParams.Find(Function(x) StringsEqual(x.Name, paramName))
        If tmpParam IsNot Nothing Then
            result = tmpParam.Value
        End If
        If Not String.IsNullOrEmpty(result) Then
            ' Trim with the ':' char array removes every leading and trailing colon, so "::x:"
            ' becomes "x" and the loop ends after one pass; ":x" does not start with "::" and is
            ' returned unchanged.
            While result.StartsWith("::") Or result.EndsWith("::")
                result = result.Trim("::".ToCharArray())
            End While
        End If
        Return result
    End Function

    ''' <summary>
    ''' Updates the first matching entry in place, otherwise appends a new entry at the end.
    ''' </summary>
    Public Shared Sub SetAprParamValue(ByRef aprParams As List(Of AprParam), paramName As String, paramValue As String)
        Dim tmpParam As AprParam = aprParams.Find(Function(x) StringsEqual(x.Name, paramName))
        If tmpParam Is Nothing Then
            aprParams.Add(New AprParam(paramName, paramValue))
        Else
            tmpParam.Value = paramValue
        End If
    End Sub

    ''' <summary>
    ''' Values are written as they are, so a "|" inside a value turns into an entry separator when
    ''' the string is parsed again; an empty list gives "".
    ''' </summary>
    Public Shared Function SerializeAprParams(aprParams As List(Of AprParam)) As String
        Dim sb As New StringBuilder
        For Each tmpParam As AprParam In aprParams
            sb.AppendFormat("{0}={1}{2}", tmpParam.Name, tmpParam.Value, "|")
        Next
        If sb.Length > 0 Then
            sb.Remove(sb.Length - "|".Length, "|".Length)
        End If
        Return sb.ToString
    End Function

    Public Class AprParam
        Public Name As String
        Public Value As String
        Public Sub New(_name As String, _value As String)
            Name = _name
            Value = _value
            ' Removes one trailing "=" from the name, so "key=" is stored as "key".
            If Name > "" AndAlso Name.EndsWith("=") Then
                Name = Name.Substring(0, Name.Length - 1)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' The skip value text is matched case-insensitively against the SkipListValue names; unmatched
    ''' or empty text leaves SkipValueType at NotSet while SkipValueString keeps the raw text.
    ''' </summary>
    Public Class AprSkipParam
        Public Name As String
        Public SkipValueString As String
        Public SkipValueType As Enums.SkipListValue

        Public Sub New(_name As String, _value As String)
            Name = _name
            If Name > "" AndAlso Name.EndsWith("=") Then Name = Name.Substring(0, Name.Length - 1)
            SkipValueString = _value
            If SkipValueString > "" Then
                For Each tmpEnum In System.Enum.GetValues(GetType(Enums.SkipListValue))
                    If SkipValueString.ToUpper = System.Enum.GetName(GetType(Enums.SkipListValue), tmpEnum).ToUpper Then
                        SkipValueType = CInt(tmpEnum)
                        Exit For
                    End If
                Next
            End If
        End Sub
    End Class

    Friend Shared Function StringToAprSkipParams(SkipListValue As String) As List(Of AprSkipParam)
        Dim result As New List(Of AprSkipParam)
        For Each tmpParam As String In Split(SkipListValue, "::")
            ' Pairs without "=" are dropped here and so disappear when SetAprSkipValue writes the
            ' list back.
            If tmpParam > "" AndAlso tmpParam.IndexOf("=") > -1 Then
                Dim tmpParamName As String = tmpParam.Substring(0, tmpParam.IndexOf("="))
                Dim tmpParamValue As String = tmpParam.Substring(tmpParam.IndexOf("=") + 1)
                result.Add(New AprSkipParam(tmpParamName, tmpParamValue))
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' NotSet does nothing. Only pairs already in the skip list are changed, and a name that is not
    ''' there is not added. A matched value becomes the enum name in upper case, e.g. NEVER. The
    ''' list is stored again through SetAprParamValue, which creates "\SkipList" (possibly empty)
    ''' when it is missing.
    ''' </summary>
    Public Shared Sub SetAprSkipValue(ByRef aprParams As List(Of AprParam), paramName As String, skipValue As Enums.SkipListValue)
        If skipValue = Enums.SkipListValue.NotSet Then Exit Sub

        Dim curSkipList As String = GetAprParamValue(aprParams, "\SkipList")
        Dim SkipParams As List(Of AprSkipParam) = StringToAprSkipParams(curSkipList)
        Dim sb As New StringBuilder
        For Each tmpSkip As AprSkipParam In SkipParams
            If tmpSkip.Name = paramName Then
                tmpSkip.SkipValueString = System.Enum.GetName(GetType(Enums.SkipListValue), skipValue).ToUpper
                tmpSkip.SkipValueType = skipValue
            End If
            sb.AppendFormat("{0}={1}{2}", tmpSkip.Name, tmpSkip.SkipValueString, "::")
        Next
        If sb.Length > 0 Then
            sb.Remove(sb.Length - "::".Length, "::".Length)
        End If

        SetAprParamValue(aprParams, "\SkipList", sb.ToString)
    End Sub

End Class
End Namespace
