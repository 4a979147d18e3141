' Reads the parameter template base_params.xml into a DataSet and hands out its tables: groups,
' the params of one group, radio options, enabled audio and video codecs, and in XmlParams2 list
' items and single param values. Every reader goes through XmlParamsReader.ReadTemplateXml, which
' loads the file from disk on each call, so edits to the file show up at once and edits to
' returned tables never reach the file. Only getGroups can ask for the template to be refreshed
' from App_Data first. overwriteParams and its helper work on "name=value" text lines and do not
' touch the file.
Imports System.Web
Imports System.IO

Namespace HelpersAutoprov

''' <summary>
''' Shared loader for both param classes; it keeps no state between calls.
''' </summary>
Friend Class XmlParamsReader

    ''' <summary>
    ''' Always returns a DataSet, empty if the file could not be read; failures are reported only
    ''' through err, and reading goes ahead even after a failed copy, with a read error replacing a
    ''' copy error. brandingIsEnabled only suppresses the refresh from App_Data.
    ''' </summary>
    Friend Shared Function ReadTemplateXml(ByVal brandingIsEnabled As Boolean, ByVal createXmlIfNotFound As Boolean, ByRef err As String) As DataSet

        Dim xmlFilePath As String = Path.Combine("C:\NinjaAutoprovAppData\", "base_params.xml")
        If createXmlIfNotFound And (Not brandingIsEnabled) Then
            'copy xml file from APP_DATA folder to AppData Folder
            Dim defaultXmlFilePath As String = Path.Combine(HttpContext.Current.Request.PhysicalApplicationPath, "App_Data", "base_params.xml")
            Dim xmlFile As New FileInfo(xmlFilePath)
            Dim defaultXmlFile As New FileInfo(defaultXmlFilePath)
            If defaultXmlFile.Exists Then
                ' The App_Data template wins when the working copy is missing or has an older
                ' write time; a newer working copy is kept, and File.Copy overwrites in place.
                If (Not xmlFile.Exists) OrElse (xmlFile.LastWriteTime < defaultXmlFile.LastWriteTime) Then
                    Try
                        File.Copy(defaultXmlFilePath, xmlFilePath, True)
                    Catch ex As Exception
                        err = String.Format("Cannot write file: {0}", xmlFilePath)
                    End Try
                End If
            Else
                err = String.Format("File {0} does not exist!", xmlFilePath)
            End If
        End If

        Dim paramsDS As New DataSet
        Try
            ' ReadXml infers the tables and nested-relation id columns such as xwcg_group_Id from
            ' the file's structure, which the lookups below depend on.
            paramsDS.ReadXml(xmlFilePath)
        Catch ex As Exception
            err = ex.Message
        End Try
        Return paramsDS


    End Function

End Class

''' <summary>
''' Read-only views of base_params.xml; XmlParams2 repeats these members and adds more.
''' </summary>
Public Class XmlParams

    ''' <summary>
    ''' Values of the type attribute of xwcg_param in base_params.xml. Params.GetXmlParams reads
    ''' the value attribute of the first five and the element text of Client_Controlled.
    ''' </summary>
    Public Enum PARAM_STATUS
        Prio0_Vor_Release_in_XML_notwendig = 1
        Prio2_Neue_Params_Neue_Features = 2
        Prio3_Besonderheiten_bei_bestimmten_Kunden_Konfigurationen = 3
        Prio4_Auto_Params_bei_unsauberer_Bestandsmigration = 4
        Vorversions_Konvertierung = 5
        Client_Controlled = 9
    End Enum

    ''' <summary>
    ''' Returns radio checkboxes options and default values, from XML params file.
    ''' </summary>
    Public Shared Function getRadios(ByRef err As String) As DataTable

        Dim retDT As DataTable = Nothing
        ' No refresh from App_Data; Nothing comes back when the file has no
        ' xwcg_baseparams_radiobox table, with err holding any read error.
        Dim paramsDS As DataSet = XmlParamsReader.ReadTemplateXml(False, False, err)
        If paramsDS IsNot Nothing AndAlso paramsDS.Tables.Contains("xwcg_baseparams_radiobox") Then
            retDT = paramsDS.Tables("xwcg_baseparams_radiobox")
        End If
        Return retDT

    End Function

    ''' <summary>
    ''' Returns the DataSet's xwcg_group table itself, with isBrand normalised: "1" or "true" in any
    ''' case give "1", anything else gives "0". An isBrand column added here exists only in the
    ''' returned table.
    ''' </summary>
    Public Shared Function getGroups(ByVal brandingIsEnabled As Boolean, ByVal creatXmlIfNotFound As Boolean, ByRef err As String) As DataTable

        Dim groupDT As DataTable = Nothing
        Dim paramsDS As DataSet = XmlParamsReader.ReadTemplateXml(brandingIsEnabled, creatXmlIfNotFound, err)
        If paramsDS IsNot Nothing AndAlso paramsDS.Tables.Contains("xwcg_group") Then
            groupDT = paramsDS.Tables("xwcg_group")
        End If
        If groupDT IsNot Nothing Then
            If Not groupDT.Columns.Contains("isBrand") Then
                groupDT.Columns.Add(New DataColumn("isBrand", GetType(String)))
            End If
            For Each dr As DataRow In groupDT.Rows
                Try
                    ' A DBNull isBrand makes this comparison throw, and the Catch turns it into
                    ' "0".
                    If (dr("isBrand") = "1") Or (CStr(dr("isBrand")).ToLower = "true") Then
                        dr("isBrand") = "1"
                    Else
                        dr("isBrand") = "0"
                    End If
                Catch ex As Exception
                    dr("isBrand") = "0"
                End Try
            Next
        End If
        Return groupDT

    End Function

    ''' <summary>
    ''' Uses the position of the first group row whose groupId matches as the xwcg_group_Id filter,
    ''' so it assumes a group's row position equals its xwcg_group_Id. Example: a match on the third
    ''' group row gives groupIdx 2 and the filter "xwcg_group_Id=2 AND enabled=1". An unknown
    ''' groupId keeps -1 and yields an empty table with the param schema; Nothing comes back when
    ''' the file lacks groups or params.
    ''' </summary>
    Public Shared Function getGroupParams(ByVal groupId As String) As DataTable

        Dim retDT As DataTable = Nothing
        Dim paramsDT As DataTable = Nothing
        Dim groupDT As DataTable
        Dim err As String = ""
        Dim paramsDS As DataSet = XmlParamsReader.ReadTemplateXml(False, False, err)
        If paramsDS IsNot Nothing AndAlso paramsDS.Tables.Contains("xwcg_param") Then
            paramsDT = paramsDS.Tables("xwcg_param")
        End If
        err = ""
        ' The file is read a second time inside getGroups, and err from the first read is
        ' discarded.
        groupDT = getGroups(False, False, err)
        Dim groupParamsDT As DataTable = Nothing
        If groupDT IsNot Nothing Then
            Dim groupIdx As Integer = -1
            For i As Integer = 0 To groupDT.Rows.Count - 1
                If groupDT.Rows(i).Item("groupId") = groupId Then
                    groupIdx = i
                    Exit For
                End If
            Next
            If paramsDT IsNot Nothing Then
                ' Clone copies only the schema, so ImportRow adds copies of the matching rows and
                ' the DataSet's own table is left untouched.
                groupParamsDT = paramsDT.Clone
                For Each foundDrow As DataRow In paramsDT.Select(String.Format("xwcg_group_Id={0} AND enabled=1", groupIdx))
                    groupParamsDT.ImportRow(foundDrow)
                Next
                ' Make sure the target columns exist
                For Each xwcgColumName As String In {"enabled", "type", "value", "label"}
                    ' Callers can read these columns even when no param in the file sets them;
                    ' imported rows hold DBNull in any column added here.
                    If Not groupParamsDT.Columns.Contains(xwcgColumName) Then
                        groupParamsDT.Columns.Add(New DataColumn(xwcgColumName, GetType(String)))
                    End If
                Next
            End If
        End If
        Return groupParamsDT

    End Function

    ''' <summary>
    ''' Returns a schema copy holding only rows with enabled=1, in ascending position order; Nothing
    ''' when the file has no xwcg_codec table.
    ''' </summary>
    Public Shared Function getAudioCodecs() As DataTable
        Dim xwcg_codec As DataTable = Nothing
        Dim err As String = ""
        Dim retDS As DataSet = XmlParamsReader.ReadTemplateXml(False, False, err)
        If retDS IsNot Nothing AndAlso retDS.Tables.Contains("xwcg_codec") Then
            Dim origCodecs As DataTable = retDS.Tables("xwcg_codec")
            xwcg_codec = origCodecs.Clone
            Dim foundCodecs As DataRow() = origCodecs.Select("enabled=1", "position ASC")
            For Each codec As DataRow In foundCodecs
                xwcg_codec.ImportRow(codec)
            Next
        End If
        Return xwcg_codec
    End Function

    ''' <summary>
    ''' Same filtering and ordering as getAudioCodecs, over the xwcg_video_codec table.
    ''' </summary>
    Public Shared Function getVideoCodecs() As DataTable
        Dim xwcg_codec As DataTable = Nothing
        Dim err As String = ""
        Dim retDS As DataSet = XmlParamsReader.ReadTemplateXml(False, False, err)
        If retDS IsNot Nothing AndAlso retDS.Tables.Contains("xwcg_video_codec") Then
            Dim origCodecs As DataTable = retDS.Tables("xwcg_video_codec")
            xwcg_codec = origCodecs.Clone
            Dim foundCodecs As DataRow() = origCodecs.Select("enabled=1", "position ASC")
            For Each codec As DataRow In foundCodecs
                xwcg_codec.ImportRow(codec)
            Next
        End If
        Return xwcg_codec
    End Function

End Class

''' <summary>
''' Repeats the XmlParams readers, also guaranteeing an xwcg_list column for group params, and adds
''' single-value lookup, list-item merging and merging of name=value text.
''' </summary>
Public Class XmlParams2

    ''' <summary>
    ''' Entries hold "name=value" in their value column. The first enabled entry whose text starts
    ''' with paramName and "=", ignoring case, wins, so "port" does not match "port2=...".
    ''' "SIP_PORT" against "sip_port=5060" returns "5060"; no match returns "".
    ''' </summary>
    Public Shared Function getParamValue(ByVal paramName As String) As String
        Dim paramValue As String = ""
        Dim err As String = ""
        Dim paramsDS As DataSet = XmlParamsReader.ReadTemplateXml(False, False, err)
        If paramsDS IsNot Nothing AndAlso paramsDS.Tables.Contains("xwcg_param") Then
            ' The filter drops disabled rows and rows whose value is null or empty before the
            ' prefix test.
            For Each param As DataRow In paramsDS.Tables("xwcg_param").Select("enabled=1 AND value>''")
                If CStr(param("value")).ToLower.StartsWith(paramName.ToLower & "=") Then
                    paramValue = CStr(param("value"))
                    Exit For
                End If
            Next
        End If
        If (paramValue > "") AndAlso (paramValue.IndexOf("=") > -1) Then
            ' Only the first "=" separates name from value, so "opts=a=b" gives "a=b".
            paramValue = paramValue.Substring(paramValue.IndexOf("=") + 1)
        End If
        Return paramValue
    End Function

    ''' <summary>
    ''' Returns radio checkboxes options and default values, from XML params file.
    ''' </summary>
    Public Shared Function getRadios(ByRef err As String) As DataTable

        Dim retDT As DataTable = Nothing
        Dim paramsDS As DataSet = XmlParamsReader.ReadTemplateXml(False, False, err)
        If paramsDS IsNot Nothing AndAlso paramsDS.Tables.Contains("xwcg_baseparams_radiobox") Then
            retDT = paramsDS.Tables("xwcg_baseparams_radiobox")
        End If
        Return retDT

    End Function

    Public Shared Function getGroups(ByVal brandingIsEnabled As Boolean, ByVal creatXmlIfNotFound As Boolean, ByRef err As String) As DataTable

        Dim groupDT As DataTable = Nothing
        Dim paramsDS As DataSet = XmlParamsReader.ReadTemplateXml(brandingIsEnabled, creatXmlIfNotFound, err)
        If paramsDS IsNot Nothing AndAlso paramsDS.Tables.Contains("xwcg_group") Then
            groupDT = paramsDS.Tables("xwcg_group")
        End If
        If groupDT IsNot Nothing Then
            If Not groupDT.Columns.Contains("isBrand") Then
                groupDT.Columns.Add(New DataColumn("isBrand", GetType(String)))
            End If
            For Each dr As DataRow In groupDT.Rows
                Try
                    If (dr("isBrand") = "1") Or (CStr(dr("isBrand")).ToLower = "true") Then
                        dr("isBrand") = "1"
                    Else
                        dr("isBrand") = "0"
                    End If
                Catch ex As Exception
                    dr("isBrand") = "0"
                End Try
            Next
        End If
        Return groupDT

    End Function

    ''' <summary>
    ''' Same group lookup as XmlParams.getGroupParams; here a failed column add is ignored.
    ''' </summary>
    Public Shared Function getGroupParams(ByVal groupId As String) As DataTable

        Dim retDT As DataTable = Nothing
        Dim paramsDT As DataTable = Nothing
        Dim groupDT As DataTable
        Dim err As String = ""
        Dim paramsDS As DataSet = XmlParamsReader.ReadTemplateXml(False, False, err)
        If paramsDS IsNot Nothing AndAlso paramsDS.Tables.Contains("xwcg_param") Then
            paramsDT = paramsDS.Tables("xwcg_param")
        End If
        err = ""
        groupDT = getGroups(False, False, err)
        Dim groupParamsDT As DataTable = Nothing
        If groupDT IsNot Nothing Then
            Dim groupIdx As Integer = -1
            For i As Integer = 0 To groupDT.Rows.Count - 1
                If groupDT.Rows(i).Item("groupId") = groupId Then
                    groupIdx = i
                    Exit For
                End If
            Next
            If paramsDT IsNot Nothing Then
                groupParamsDT = paramsDT.Clone
                For Each foundDrow As DataRow In paramsDT.Select(String.Format("xwcg_group_Id={0} AND enabled=1", groupIdx))
                    groupParamsDT.ImportRow(foundDrow)
                Next
                ' Make sure the target columns exist
                For Each xwcgColumName As String In {"enabled", "type", "value", "label", "xwcg_list"}
                    If Not groupParamsDT.Columns.Contains(xwcgColumName) Then
                        Try
                            groupParamsDT.Columns.Add(New DataColumn(xwcgColumName, GetType(String)))
                        Catch ex As Exception
                            ' DO NOTHING
                        End Try
                    End If
                Next
            End If
        End If
        Return groupParamsDT

    End Function

    Public Shared Function getAudioCodecs() As DataTable
        Dim xwcg_codec As DataTable = Nothing
        Dim err As String = ""
        Dim retDS As DataSet = XmlParamsReader.ReadTemplateXml(False, False, err)
        If retDS IsNot Nothing AndAlso retDS.Tables.Contains("xwcg_codec") Then
            Dim origCodecs As DataTable = retDS.Tables("xwcg_codec")
            xwcg_codec = origCodecs.Clone
            Dim foundCodecs As DataRow() = origCodecs.Select("enabled=1", "position ASC")
            For Each codec As DataRow In foundCodecs
                xwcg_codec.ImportRow(codec)
            Next
        End If
        Return xwcg_codec
    End Function

    Public Shared Function getVideoCodecs() As DataTable
        Dim xwcg_codec As DataTable = Nothing
        Dim err As String = ""
        Dim retDS As DataSet = XmlParamsReader.ReadTemplateXml(False, False, err)
        If retDS IsNot Nothing AndAlso retDS.Tables.Contains("xwcg_video_codec") Then
            Dim origCodecs As DataTable = retDS.Tables("xwcg_video_codec")
            xwcg_codec = origCodecs.Clone
            Dim foundCodecs As DataRow() = origCodecs.Select("enabled=1", "position ASC")
            For Each codec As DataRow In foundCodecs
                xwcg_codec.ImportRow(codec)
            Next
        End If
        Return xwcg_codec
    End Function

    ''' <summary>
    ''' Returns every list_item row with its xwcg_list_Id replaced by the name of the xwcg_list row
    ''' carrying that id, or "" when none matches. Example: an item with xwcg_list_Id 0 under a list
    ''' named "codecs" comes back with "codecs". Nothing is returned unless both tables exist.
    ''' </summary>
    Public Shared Function getLists() As DataTable

        Dim mergedDT As DataTable = Nothing
        Dim listDT As DataTable
        Dim listNames As ArrayList
        Dim foundParentListId As String
        Dim err As String = ""
        Dim paramsDS As DataSet = XmlParamsReader.ReadTemplateXml(False, False, err)
        If paramsDS IsNot Nothing AndAlso (paramsDS.Tables.Contains("xwcg_list") And paramsDS.Tables.Contains("list_item")) Then
            listNames = New ArrayList
            For Each dr As DataRow In paramsDS.Tables("xwcg_list").Rows
                listNames.Add(New String() {CStr(dr("xwcg_list_Id")), CStr(dr("name"))})
            Next
            listDT = paramsDS.Tables("list_item")
            mergedDT = listDT.Clone
            ' The cloned table is still empty, so the id column can be retyped to String to hold
            ' the list name instead of the id.
            mergedDT.Columns.Item("xwcg_list_Id").DataType = GetType(String)
            For Each listItem As DataRow In listDT.Rows
                foundParentListId = ""
                ' The loop does not stop at a match, so if several lists shared an id the last
                ' one's name would be used.
                For Each listName As String() In listNames
                    If listName(0) = listItem("xwcg_list_Id") Then
                        foundParentListId = listName(1)
                    End If
                Next
                mergedDT.ImportRow(listItem)
                ' The imported copy is the last row, so its id is overwritten right after
                ' ImportRow.
                mergedDT.Rows(mergedDT.Rows.Count - 1).Item("xwcg_list_Id") = foundParentListId
            Next
        End If
        Return mergedDT

    End Function

    ''' <summary>
    ''' Merges newline-separated "name=value" lines: names found in both take the new value in their
    ''' original position, and other new names are appended in order. Example: orig "a=1","b=2" and
    ''' new "b=3","c=4" give "a=1","b=3","c=4", each followed by Environment.NewLine. Lines without
    ''' "=" are dropped from both inputs.
    ''' </summary>
    Public Shared Function overwriteParams(ByVal origParams As String, ByVal newParams As String) As System.Text.StringBuilder

        Dim paramsSeparator As String = Environment.NewLine
        Dim origParamsAL As ArrayList = paramsToArrayList(origParams, paramsSeparator)
        Dim newParamsAL As ArrayList = paramsToArrayList(newParams, paramsSeparator)
        ' Find matching params
        Dim found As New ArrayList
        For Each origPair As String() In origParamsAL
            ' Every original pair with a matching name is updated, and a name repeated in
            ' newParams leaves the value of its last occurrence.
            For Each newPair As String() In newParamsAL
                If origPair(0) = newPair(0) Then
                    origPair(1) = newPair(1)
                    found.Add(newPair(0))
                End If
            Next
        Next
        ' Add non matching params
        For Each newPair As String() In newParamsAL
            ' found holds names, so a new name absent from origParams is appended once for each of
            ' its occurrences.
            If Not found.Contains(newPair(0)) Then
                origParamsAL.Add(newPair)
            End If
        Next
        ' Convert back to string format
        Dim ret As New System.Text.StringBuilder
        For Each pair As String() In origParamsAL
            ret.AppendFormat("{0}={1}{2}", pair(0), pair(1), paramsSeparator)
        Next
        Return ret

    End Function

    ''' <summary>
    ''' Keeps only lines containing "=", cutting at the first one: "x=a=b" gives {"x","a=b"} and
    ''' "=v" gives {"","v"}. Each pair is a two-element array so overwriteParams can change the
    ''' value in place.
    ''' </summary>
    Private Shared Function paramsToArrayList(ByVal params As String, ByVal paramsSeparator As String) As ArrayList

        Dim al As New ArrayList
        For Each kvp As String In Split(params, paramsSeparator)
            If (kvp > "") AndAlso kvp.IndexOf("=") > -1 Then
                Dim paramName As String = Left(kvp, kvp.IndexOf("="))
                Dim paramValue As String = Right(kvp, kvp.Length - paramName.Length - 1)
                al.Add(New String() {paramName, paramValue})
            End If
        Next
        Return al

    End Function

End Class

End Namespace
