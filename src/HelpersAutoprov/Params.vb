' Parses, merges and rewrites parameter strings made of name=value entries, where top-level
' entries are joined by "|" (or by line breaks) and one special \SkipList entry carries its own
' name=value list joined by "::". getParams is the entry point: GetCleanParams turns raw
' line-based text into a "|" string, OverwriteParams lays one set over another, and
' ReorderAndConcatSkipList separates the skip list, fills it with ALWAYS entries for XML parameter
' names missing from the input, and turns DEFAULTVALUE entries into NEVER while pulling in the XML
' default. GetParamsArray is the parser the merge routines share, and most builders write a
' delimiter after every entry. serializeParams, SetParamValue and SetSkipValue edit single entries
' through ByRef arguments.
Imports SharedLibraries.v2
Imports AutoprovLibs.v2.libParams

Namespace HelpersAutoprov
Public Class Params

#Region "STRUCT_PARAM"
    ''' <summary>
    ''' Name/value pair produced by GetParamsArray and GetXmlParams. The name keeps any leading
    ''' backslash. The value is everything after the first "=", so it may itself contain "=". Fields
    ''' declared with Dim in a Structure are public.
    ''' </summary>
    Public Structure STRUCT_PARAM
        Dim paramName As String
        Dim paramValue As String

        Public Sub New(ByVal inParamName As String, ByVal inParamValue As String)
            paramName = inParamName
            paramValue = inParamValue
        End Sub
    End Structure
#End Region

#Region "Params"

    ''' <summary>
    ''' Chooses the source set. errorParams is used only when both editorParams and params are
    ''' empty. Otherwise params is used alone, or editorParams is used with params laid over it so
    ''' that params wins on equal names. The chosen set then goes through ReorderAndConcatSkipList,
    ''' so an all-empty input yields "".
    ''' </summary>
    Public Shared Function getParams(ByVal editorParams As String, ByVal params As String, ByVal errorParams As String) As String
        Dim onlyParams As String = ""

        If editorParams = "" And params = "" Then

            If errorParams > "" Then

                onlyParams = GetCleanParams(errorParams)

            End If

        Else
            If editorParams = "" Then
                onlyParams = GetCleanParams(params)
            Else
                onlyParams = GetCleanParams(editorParams)

                If params <> "" Then

                    ' params is cleaned first because OverwriteParams expects "|"-joined entries,
                    ' not raw lines.
                    onlyParams = OverwriteParams(onlyParams, GetCleanParams(params))

                End If
            End If

        End If

        onlyParams = ReorderAndConcatSkipList(onlyParams)

        Return onlyParams
    End Function

    ''' <summary>
    ''' Turns raw text into a "|"-joined entry string. inParams is ByRef, so the caller's variable
    ''' also receives the "|" to "#" substitution and, for group input, the joined "::" lines.
    ''' </summary>
    Public Shared Function GetCleanParams(ByRef inParams As String, Optional ByVal isGroupParam As Boolean = False) As String

        'Schauen, ob in dem XML alles klappt. Falls nicht, aussortieren
        inParams = Replace(inParams, "|", "#")

        ' Pipes already in the input were turned into "#", so each kept line stays one entry once
        ' the output is joined with "|" and later split by GetParamsArray.
        Dim outParams As New ArrayList

        Dim aParams() As String
        If isGroupParam Then

            If inParams > "" Then

                ' A "::" at a line end is joined to the next line, so an entry continued after
                ' "::" becomes one piece.
                inParams = Replace(inParams, "::" & System.Environment.NewLine, "::")

                ' An empty separator array makes String.Split break on any white space. A value
                ' containing a space is therefore cut into separate pieces, and only pieces
                ' beginning with a backslash are kept.
                aParams = inParams.Split(New String() {}, StringSplitOptions.RemoveEmptyEntries)

                For Each Param As String In aParams

                    If Param > "" Then

                        If Param.StartsWith("\") AndAlso Not Param.StartsWith(";") Then

                            ReplaceParamsVariables(Param)
                            outParams.Add(Param)

                        End If

                    End If

                Next

            End If

        Else

            ' Plain input has one entry per line. Blank lines and lines starting with ";" are
            ' dropped. Every other line is kept whole, even without an "=", and GetParamsArray
            ' filters those later.
            aParams = Split(inParams, System.Environment.NewLine)

            For Each Param As String In aParams

                If Param > "" Then

                    If Not Param.StartsWith(";") Then

                        ' Placeholders are resolved before joining, so the returned string carries
                        ' substituted values.
                        ReplaceParamsVariables(Param)
                        outParams.Add(Param)
                    End If

                End If

            Next

        End If

        Return HelpersObnorelPublic.Common.ArrayToString(outParams, "|")

    End Function

    ''' <summary>
    ''' Selects the separator used by GetParamValue and SetParamValue: "|" for ParamsSeparator, the
    ''' platform line break for LineBreak.
    ''' </summary>
    Public Enum paramsListDelimiter
        ParamsSeparator
        LineBreak
    End Enum

    ''' <summary>
    ''' Returns the value of the first entry whose name matches paramName ignoring case. The name
    ''' must be given as stored, including any leading backslash and without "=". A missing entry
    ''' and an empty value both return "", so callers cannot tell them apart.
    ''' </summary>
    Public Shared Function GetParamValue(ByVal params As String, ByVal paramName As String, ByVal delimiter As paramsListDelimiter) As String

        Dim strDelimiter As String = System.Environment.NewLine
        If delimiter = paramsListDelimiter.ParamsSeparator Then strDelimiter = "|"

        For Each param As STRUCT_PARAM In GetParamsArray(params, strDelimiter)

            If String.Compare(paramName, param.paramName, True) = 0 Then
                Return param.paramValue
            End If

        Next

        Return ""

    End Function

    ''' <summary>
    ''' Rebuilds the whole text. params is ByRef and is replaced by a new StringBuilder, so other
    ''' references to the old builder keep the old text. Entries that GetParamsArray drops (empty,
    ''' no "=", starting with ";") disappear, and every written entry ends with the delimiter.
    ''' </summary>
    Public Shared Sub SetParamValue(ByRef params As System.Text.StringBuilder, ByVal paramName As String, ByVal paramValue As String, ByVal forceAddParam As Boolean, ByVal delimiter As paramsListDelimiter)

        Dim strDelimiter As String = System.Environment.NewLine
        If delimiter = paramsListDelimiter.ParamsSeparator Then strDelimiter = "|"

        Dim paramFound As Boolean = False
        Dim strParams As String = params.ToString
        params = New System.Text.StringBuilder

        For Each param As STRUCT_PARAM In GetParamsArray(strParams, strDelimiter)

            ' This name match uses the VB = operator, which follows Option Compare, whereas
            ' GetParamValue always ignores case. Every entry with that name is overwritten, not
            ' only the first.
            If param.paramName = paramName Then

                paramFound = True
                params.AppendFormat("{0}={1}{2}", param.paramName, paramValue, strDelimiter)
            Else

                'Eventuell irrtümlich hinzugenügte Gleichheitszeichen am Anfang des 2ten Parameters wieder entfernen 
                'Bugfix für [42]
                Do While param.paramValue > "" AndAlso param.paramValue.StartsWith("=")
                    ' Example: the piece "a==5" parses as name "a" with value "=5" and is written
                    ' back as "a=5". The matched parameter's new value is not stripped.
                    param.paramValue = param.paramValue.Substring(1)
                Loop
                params.AppendFormat("{0}={1}{2}", param.paramName, param.paramValue, strDelimiter)
            End If

        Next

        ' Appended at the end only when no entry matched, so forceAddParam never creates a
        ' duplicate.
        If Not paramFound And forceAddParam Then

            params.AppendFormat("{0}={1}{2}", paramName, paramValue, strDelimiter)

        End If

    End Sub

    ''' <summary>
    ''' Sets one entry inside a skip list and writes the rebuilt list back through the ByRef
    ''' skipParams. The result is always prefixed with "\SkipList=" and has "::" after each entry,
    ''' including the last. Entries without "=" are dropped by GetParamsArray.
    ''' </summary>
    Public Shared Sub SetSkipValue(ByRef skipParams As String, ByVal skipParamName As String, ByVal skipParamValue As String, ByVal forceAddParam As Boolean)

        Dim paramFound As Boolean = False
        Dim newSkipPrams As New System.Text.StringBuilder
        newSkipPrams.Append("\SkipList=")

        'Eventuell irrtümlich hinzugenügte "\SkipList=" am Anfang des Parameters wieder entfernen 
        'Bugfix für [42]
        If skipParams > "" Then
            If skipParams.StartsWith("\SkipList") Then
                ' Drops "\SkipList" plus the single character after it, taken to be the "=".
                ' Example: "\SkipList=a=1::b=2" becomes "a=1::b=2".
                skipParams = skipParams.Substring("\SkipList".Length + 1)
            End If
        End If

        For Each param As STRUCT_PARAM In Params.GetParamsArray(skipParams, "::")

            ' Only matching entries take skipParamValue. Every other entry is copied with its
            ' value unchanged.
            If param.paramName = skipParamName Then

                paramFound = True
                newSkipPrams.AppendFormat("{0}={1}{2}", param.paramName, skipParamValue, "::")
            Else
                newSkipPrams.AppendFormat("{0}={1}{2}", param.paramName, param.paramValue, "::")

            End If

        Next

        If Not paramFound And forceAddParam Then
            newSkipPrams.AppendFormat("{0}={1}{2}", skipParamName, skipParamValue, "::")
        End If

        skipParams = newSkipPrams.ToString

    End Sub

    ''' <summary>
    ''' Replaces %NAME% placeholders, where NAME is a member name of AutoprovConsts.paramsVariables.
    ''' Only AUTOPROVTERMINALURL has a handler: it reads the license object from the web application
    ''' state under "AppVarName_License" and substitutes its autoprovURL for every occurrence.
    ''' Outside a web request the placeholder stays as it is.
    ''' </summary>
    Private Shared Sub ReplaceParamsVariables(ByRef inParam As String)

        For Each variable As AutoprovConsts.paramsVariables In [Enum].GetValues(GetType(AutoprovConsts.paramsVariables))

            Dim paramName As String = String.Format("%{0}%", [Enum].GetName(GetType(AutoprovConsts.paramsVariables), variable))

            If inParam.IndexOf(paramName) > -1 Then

                Select Case variable

                    Case AutoprovConsts.paramsVariables.AUTOPROVTERMINALURL

                        If System.Web.HttpContext.Current IsNot Nothing Then
                            Dim lic As AutoprovLibs.ServerLicense.Lic = System.Web.HttpContext.Current.Application("AppVarName_License")
                            inParam = Replace(inParam, paramName, lic.autoprovURL)
                        End If

                        ' The loop stops once this member is handled, so members enumerated after
                        ' it are not checked for this entry.
                        Exit For

                End Select

            End If
        Next

    End Sub

    ''' <summary>
    ''' Merge zweier Paramstrings. inParams überschreibt Parameter, die auch in defaultParams enthalten sind. Resultat: neu zusammengesetzter String 
    ''' </summary>
    Public Shared Function OverwriteParams(ByVal origParams As String, ByVal newParams As String) As String

        'SkipParams gefunden?
        Dim origSkipParams As String = ""
        Dim newSkipParams As String = ""
        ' New entries are added first. On equal names the new value wins, and new entries lead the
        ' output, followed by original-only entries in their original order. Example: orig
        ' "a=1|b=2" and new "b=3|c=4" give "b=3|c=4|a=1|".
        Dim resultParams As New ArrayList

        'Alle DefaultParams durchgehen
        Dim listOfOrigParams As ArrayList = GetParamsArray(origParams, "|")

        'Alle in inParams direkt auslesen
        Dim listOfNewParams As ArrayList = GetParamsArray(newParams, "|")

        'Zuerst alle Params aus params übernehmen (um SkipList readonly zu setzen)
        For Each param As STRUCT_PARAM In listOfNewParams
            ' If an input holds more than one skip list entry, only the last one is kept.
            If param.paramName = "\SkipList" Then
                newSkipParams = param.paramValue
            Else
                resultParams.Add(param)
            End If
        Next

        For Each param As STRUCT_PARAM In listOfOrigParams

            Dim paramFound As Boolean = False

            If param.paramName = "\SkipList" Then

                origSkipParams = param.paramValue
            Else
                'Param darf nur übernommen werden, wenn er nicht ebenfalls in newParams enthalten ist!

                For Each newParam As STRUCT_PARAM In resultParams
                    ' The check runs against resultParams, which grows as original entries are
                    ' added. A name repeated in origParams is therefore kept once, while
                    ' duplicates inside newParams are all kept.
                    If param.paramName = newParam.paramName Then paramFound = True
                Next

                If Not paramFound Then resultParams.Add(param)

            End If
        Next

        Dim newSkips As New System.Text.StringBuilder

        ' ConcatSkipList runs only when at least one side has a skip list value. Its result
        ' already starts with "\SkipList=" and is written before all other entries.
        If origSkipParams > "" Or newSkipParams > "" Then

            Dim result As String = ConcatSkipList(origSkipParams, newSkipParams)
            newSkips.AppendFormat("{0}{1}", result, "|")
        End If

        For Each param As STRUCT_PARAM In resultParams
            newSkips.AppendFormat("{0}={1}{2}", param.paramName, param.paramValue, "|")
        Next

        ' Every entry, including the skip list, is followed by "|". The result is "" when neither
        ' input has a parsable entry.
        Return newSkips.ToString

    End Function

    ''' <summary>
    ''' Aus einem Parameterstring wird ein ArrayList erstellt. 
    ''' (Kein Parameterstring: Parameterstring zerlegen und als ArrayList zurückgeben)
    ''' </summary>
    Public Shared Function GetParamsArray(ByVal inParams As String, ByVal delimiter As String) As ArrayList

        ' Pieces come from StringToArrayList split on delimiter. A piece is kept only if it is
        ' non-empty, contains "=" and does not start with ";".
        Dim outList As New ArrayList

        For Each param As String In HelpersObnorelPublic.Common.StringToArrayList(inParams, delimiter, GetType(String))

            If param > "" Then
                If param.IndexOf("=") > -1 And Not param.StartsWith(";") Then

                    ' Any piece starting with "\SkipList" becomes the skip list entry, and its
                    ' value is everything after "\SkipList" plus one more character. Example:
                    ' "\SkipList=a=1::b=2" yields value "a=1::b=2", which is parsed again with
                    ' "::" as delimiter where needed.
                    If param.StartsWith("\SkipList") Then
                        outList.Add(New STRUCT_PARAM("\SkipList", Right$(param, param.Length - "\SkipList".Length - 1)))
                    Else
                        ' Other pieces are split at the first "=". So "x=y=z" gives name "x" and
                        ' value "y=z", and a piece starting with "=" gives an empty name.
                        Dim pName As String = Left(param, param.IndexOf("="))
                        Dim pValue As String = Right$(param, param.Length - param.IndexOf("=") - 1)
                        outList.Add(New STRUCT_PARAM(pName, pValue))
                    End If
                End If
            End If

        Next
        Return outList

    End Function

    ''' <summary>
    ''' Same flow as ReorderAndConcatSkipList. The difference is that reference names and default
    ''' values come from the AprParams returned by ReadBaseParams, which are handled by
    ''' AddSkipListFromXML_v2.
    ''' </summary>
    Public Shared Function ReorderAndConcatSkipList_v2(ByVal params As String) As String

        Dim outParams As String = ""

        If params > "" Then

            'Eine Liste aus dem Änderungen aus dem XML aufbauen (nur aktuell --> nicht nach Release-Datum sortiert)
            Dim maxProxies As Integer = 1
            Dim baseParamsFromXml As Structures.BaseParams = ReadBaseParams(maxProxies)

            Dim newParams As New System.Text.StringBuilder
            Dim skipParams As String = ""
            Dim listOfChangedParams As ArrayList = GetParamsArray(params, "|")

            'Alle Params auslesen, bei denen rein lokal eine Änderung durchgeführt wurde
            For Each param As STRUCT_PARAM In listOfChangedParams

                If param.paramName = "\SkipList" Then

                    skipParams = param.paramValue

                Else

                    newParams.AppendFormat("{0}={1}{2}", param.paramName, param.paramValue, "|")
                End If

            Next

            'SkipList aufgrund der Änderungen aus allen Params mit dem Defaultwert erstellen
            Dim newSkip As String = AddSkipListFromXML_v2(params, skipParams, baseParamsFromXml)

            ' No skip list results when the input has none and every reference name already
            ' appears in it. In that case only the non-skip entries are returned.
            If newSkip = "" Then

                'SkipList leer, ist somit keine Default-Sharewarelizenz >> Alle New-Params, die upgradeCheckVersion <= 42 haben, sollen keine Auswirkung am Skip haben
                Return newParams.ToString()

            Else

                'Es gibt eine SkipList und somit ist kein Newbie-User. Deshalb müssen alle New-Params aus dem Skip raus, die Check-Version <= 42 haben!

                Dim newSkipParams As New System.Text.StringBuilder
                Dim paramNamesWithDefaultValueToBeRemovedIfPresent As New ArrayList

                Dim skipParamsInSplittet As String() = Split(newSkip, "::")
                For Each skippedParam As String In skipParamsInSplittet

                    ' Each "::" piece must contain "=". Without one, IndexOf returns -1, Left$
                    ' receives a negative length and throws.
                    Dim paramName As String = Left$(skippedParam, skippedParam.IndexOf("="))
                    Dim paramValue As String = Right$(skippedParam, skippedParam.Length - skippedParam.IndexOf("=") - 1)

                    ' DEFAULTVALUE entries are rewritten to NEVER and their names are remembered,
                    ' so their reference default can be written into the parameters below. All
                    ' other pieces are copied verbatim.
                    If paramValue = "DEFAULTVALUE" Then

                        'New-Param in der SkipList eingetragen. Soll später - falls in nicht in der Liste geänderter Params enthalten - aus der Liste genommen werden.
                        paramNamesWithDefaultValueToBeRemovedIfPresent.Add(paramName)
                        newSkipParams.AppendFormat("{0}={1}{2}", paramName, "NEVER", "::")
                    Else
                        newSkipParams.AppendFormat("{0}{1}", skippedParam, "::")

                    End If

                Next

                If newSkipParams.Length > 0 Then
                    ' Drops the trailing "::" and inserts one copy of "\SkipList=" (Insert count
                    ' 1). The list is then ended with "|" like the other entries.
                    newSkipParams.Remove(newSkipParams.Length - "::".Length, "::".Length)
                    newSkipParams.Insert(0, "\SkipList=", 1)
                    newSkipParams.Append("|")
                End If

                'Jetzt noch die New-Params entfernen, die nicht "geändert" wurden
                Dim newNewParams As New System.Text.StringBuilder

                If paramNamesWithDefaultValueToBeRemovedIfPresent.Count > 0 Then

                    'Nun nur die Params auslesen, die noch in der Skip-Params als DEFAULT sind UND auch geändert wurden
                    For Each param As AprParam In baseParamsFromXml.AprParams
                        ' Only reference parameters whose names held DEFAULTVALUE contribute, each
                        ' with its reference value.
                        If paramNamesWithDefaultValueToBeRemovedIfPresent.Contains(param.Name) Then newNewParams.AppendFormat("{0}={1}{2}", param.Name, param.Value, "|")

                    Next

                End If

                ' The reference values are the overriding set. For those names they replace
                ' whatever value the input carried, and the skip list stays first.
                Return newSkipParams.ToString + OverwriteParams(newParams.ToString, newNewParams.ToString)

            End If

        End If

        Return outParams

    End Function

    ''' <summary>
    ''' Normalises a "|" parameter string around its skip list. The skip list is separated, extended
    ''' by AddSkipListFromXML, and its DEFAULTVALUE entries become NEVER; the XML value of each such
    ''' name is then laid over the remaining entries. Example:
    ''' "\SkipList=a=DEFAULTVALUE::b=ALWAYS|a=5|c=1" with XML entries a=7, b=2, c=3 gives
    ''' "\SkipList=a=NEVER::b=ALWAYS|a=7|c=1|". Empty input returns "".
    ''' </summary>
    Public Shared Function ReorderAndConcatSkipList(ByVal params As String) As String

        Dim outParams As String = ""

        If params > "" Then

            'SkipParams gefunden?
            Dim oldParams As New System.Text.StringBuilder
            ' GetXmlParams queries the group tables on each call, so it is read once before the
            ' loop.
            Dim xmlParams As ArrayList = GetXmlParams()
            Dim skipParams As String = ""

            Dim listOfChangedParams As ArrayList = GetParamsArray(params, "|")

            For Each param As STRUCT_PARAM In listOfChangedParams

                If param.paramName = "\SkipList" Then
                    skipParams = param.paramValue
                Else
                    oldParams.AppendFormat("{0}={1}{2}", param.paramName, param.paramValue, "|")

                End If
            Next

            ' The whole params string is searched, skip list included, so names already listed are
            ' not added again.
            Dim newSkip As String = AddSkipListFromXML(params, skipParams, xmlParams)

            If newSkip = "" Then
                'SkipList leer, ist somit keine Default-Sharewarelizenz >> Alle New-Params, die upgradeCheckVersion <= 42 haben, sollen keine Auswirkung am Skip haben
                Return oldParams.ToString()
            Else
                'Es gibt eine SkipList und somit ist kein Newbie-User. Deshalb müssen alle New-Params aus dem Skip raus, die Check-Version <= 42 haben!

                Dim newSkipParams As New System.Text.StringBuilder
                Dim paramNamesWithDefaultValueToBeRemovedIfPresent As New ArrayList

                Dim skipParamsInSplittet As String() = Split(newSkip, "::")
                For Each skippedParam As String In skipParamsInSplittet
                    ' Each piece must contain "="; otherwise IndexOf gives -1 and Left$ throws on
                    ' the negative length.
                    Dim paramName As String = Left$(skippedParam, skippedParam.IndexOf("="))
                    Dim paramValue As String = Right$(skippedParam, skippedParam.Length - skippedParam.IndexOf("=") - 1)

                    If paramValue = "DEFAULTVALUE" Then

                        'New-Param in der SkipList eingetragen. Soll später - falls in nicht in der Liste geänderter Params enthalten - aus der Liste genommen werden.
                        paramNamesWithDefaultValueToBeRemovedIfPresent.Add(paramName)
                        newSkipParams.AppendFormat("{0}={1}{2}", paramName, "NEVER", "::")
                    Else
                        newSkipParams.AppendFormat("{0}{1}", skippedParam, "::")
                    End If

                Next

                If newSkipParams.Length > 0 Then
                    newSkipParams.Remove(newSkipParams.Length - "::".Length, "::".Length)
                    newSkipParams.Insert(0, "\SkipList=", 1)
                    newSkipParams.Append("|")
                End If

                'Jetzt noch die New-Params entfernen, die nicht "geändert" wurden
                Dim newNewParams As New System.Text.StringBuilder

                If paramNamesWithDefaultValueToBeRemovedIfPresent.Count > 0 Then

                    'Nun nur die Params auslesen, die noch in der Skip-Params als DEFAULT sind UND auch geändert wurden
                    For Each xmlParam As STRUCT_PARAM In xmlParams
                        If paramNamesWithDefaultValueToBeRemovedIfPresent.Contains(xmlParam.paramName) Then newNewParams.AppendFormat("{0}={1}{2}", xmlParam.paramName, xmlParam.paramValue, "|")

                    Next
                End If

                ' OverwriteParams puts the XML values first and drops the input's entries of the
                ' same names, so "a=5|c=1|" overlaid with "a=7|" becomes "a=7|c=1|".
                Return newSkipParams.ToString + OverwriteParams(oldParams.ToString, newNewParams.ToString)

            End If

        End If

        Return outParams

    End Function

    ''' <summary>
    ''' Variant of the skip list normalisation. A skip list in the input is extended by
    ''' AddSkipListFromXML and written back as "\SkipList" directly followed by the list; an input
    ''' without one gets a list generated from the XML names. The returned value comes from the
    ''' final merge with the cleaned input.
    ''' </summary>
    Public Shared Function __________ReorderAndConcatSkipList_OLD(ByVal params As String) As String

        Dim outParams As String = ""

        Dim oldParams As New System.Text.StringBuilder

        If params > "" Then

            'SkipParams gefunden?
            Dim xmlParams As ArrayList = GetXmlParams()
            Dim skipParams As String = ""
            Dim isChanged As Boolean = False

            Dim listOfChangedParams As ArrayList = GetParamsArray(params, "|")

            For Each param As STRUCT_PARAM In listOfChangedParams

                If param.paramName = "\SkipList" Then

                    skipParams = AddSkipListFromXML(params, param.paramValue, xmlParams)

                    oldParams.AppendFormat("{0}{1}{2}", "\SkipList", skipParams, "|")
                    isChanged = True
                Else

                    oldParams.AppendFormat("{0}={1}{2}", param.paramName, param.paramValue, "|")
                End If

            Next

            If isChanged Then
                If skipParams > "" Then

                    ' In this variant DEFAULTVALUE entries are removed from the skip list rather
                    ' than rewritten, and the XML entries for those names are collected.
                    If skipParams.IndexOf("DEFAULTVALUE") > -1 Then

                        Dim newSkipParams As New System.Text.StringBuilder
                        Dim paramsWithDefaultValue As New ArrayList

                        Dim skipParamsInSplittet As String() = Split(skipParams, "::")
                        For Each skippedParam As String In skipParamsInSplittet
                            Dim paramName As String = Left$(skippedParam, skippedParam.IndexOf("="))
                            Dim paramValue As String = Right$(skippedParam, skippedParam.Length - skippedParam.IndexOf("=") - 1)

                            If paramValue = "DEFAULTVALUE" Then
                                paramsWithDefaultValue.Add(paramName)
                            Else
                                newSkipParams.AppendFormat("{0}{1}", skippedParam, "::")

                            End If

                        Next

                        If newSkipParams.Length > 0 Then
                            newSkipParams.Remove(newSkipParams.Length - "::".Length, "::".Length)
                            newSkipParams.Insert(0, "\SkipList", 1)
                            newSkipParams.Append("|")
                        End If

                        Dim newNewParams As New System.Text.StringBuilder
                        For Each param As STRUCT_PARAM In xmlParams
                            If paramsWithDefaultValue.Contains(param.paramName) Then
                                'Param "entfernen" aus der Defaultliste, da dieser User-Param im Skip schon enthalten ist
                                newNewParams.AppendFormat("{0}={1}{2}", param.paramName, param.paramValue, "|")
                            End If
                        Next

                        outParams = String.Format("{0}{1}", newSkipParams, newNewParams)
                        outParams = OverwriteParams(oldParams.ToString, GetCleanParams(outParams))

                    End If

                End If

            Else
                ' With no skip list in the input, one is generated from every XML name not found
                ' in params and placed first.
                skipParams = String.Format("{0}{1}{2}", "\SkipList", AddSkipListFromXML(params, "", xmlParams), "|")
                oldParams.Insert(0, skipParams)
            End If

        End If

        'Hier sind wir mittlerweil geändert und via Hinzufügen von Parametern in die Params-Zeile als Expert-User/Umsteiger identifiziert
        outParams = OverwriteParams(oldParams.ToString, GetCleanParams(params))

        Return outParams
    End Function

    ''' <summary>
    ''' Sets one entry in a "|" string held in the ByRef params. inParamName must include the
    ''' trailing "=", as GetParamString(…, True) produces, because each piece's name is compared
    ''' together with its first "=". A matching piece gets inParamValue when overwriteParam is set
    ''' or when it has no value yet. Example: "\A=1|\B=" with name "\B=", value "5" and
    ''' overwriteParam False gives "\A=1|\B=5".
    ''' </summary>
    Public Shared Sub serializeParams(ByRef params As String, ByVal inParamName As String, ByVal inParamValue As String, ByVal overwriteParam As Boolean, ByVal forceAddParam As Boolean)

        Dim paramString As New System.Text.StringBuilder

        ' Line breaks become "|", so line-based and pipe-based input are both accepted. The
        ' caller's string keeps this conversion even when no entry remains.
        params = Replace(params, System.Environment.NewLine, "|")

        Dim listParams() As String = Split(params, "|")
        Dim paramFound As Boolean = False

        For Each param As String In listParams

            If param > "" Then

                Dim pName As String = ""

                Dim pos = param.IndexOf("=")
                ' A piece without "=" gets an empty name and is normally copied through unchanged.
                If pos > -1 Then
                    pName = param.Substring(0, pos) + "="
                End If

                If pName <> inParamName Then

                    paramString.AppendFormat("{0}{1}", param, "|")
                Else

                    paramFound = True

                    If overwriteParam Or param.Length = inParamName.Length Then
                        ' The name part is taken from the stored piece. Every matching piece is
                        ' updated, not only the first.
                        paramString.AppendFormat("{0}{1}{2}", param.Substring(0, inParamName.Length), inParamValue, "|")
                    Else
                        paramString.AppendFormat("{0}{1}", param, "|")

                    End If
                End If

            End If

        Next

        ' Appended only when no piece matched.
        If forceAddParam And Not paramFound Then
            paramString.AppendFormat("{0}{1}{2}", inParamName, inParamValue, "|")
        End If

        If paramString.ToString <> "" Then
            ' Removes the final "|". If no piece survived, params keeps the converted text.
            params = Left$(paramString.ToString, paramString.ToString.Length - 1)
        End If

    End Sub

    ''' <summary>
    ''' Collects name/value pairs from each enabled group's parameter table. Rows of the five listed
    ''' statuses contribute their "name=value" value column, split at the first "=".
    ''' Client_Controlled rows contribute the name part of the value column, with the
    ''' xwcg_param_Text column as the value. Order follows the groups, with status rows before
    ''' Client_Controlled rows inside a group, and names repeated across groups are not merged.
    ''' </summary>
    Public Shared Function GetXmlParams() As ArrayList

        Dim outParamsArray As New ArrayList

        'Jeder Parameter hat aktuell genau einen Statuseinbtrag
        Dim ps() As String = {XmlParams.PARAM_STATUS.Prio3_Besonderheiten_bei_bestimmten_Kunden_Konfigurationen, XmlParams.PARAM_STATUS.Prio2_Neue_Params_Neue_Features, XmlParams.PARAM_STATUS.Prio4_Auto_Params_bei_unsauberer_Bestandsmigration, XmlParams.PARAM_STATUS.Prio0_Vor_Release_in_XML_notwendig, XmlParams.PARAM_STATUS.Vorversions_Konvertierung}
        ' The String() array is passed as the format arguments, filling {0} to {4} of a
        ' DataTable.Select filter.
        Dim versionStr As String = String.Format("type={0} OR type={1} OR type={2} OR type={3} OR type={4}", ps)

        'Jeder Parameter hat aktuell genau einen Excl-Versionseinbtrag
        Dim psExcl As String = String.Format("type={0}", CInt(XmlParams.PARAM_STATUS.Client_Controlled))

        Dim includingDisabledGroups As Boolean = False
        Dim includingDisabledParams As Boolean = False
        Dim errorMessage As String = ""
        ' Disabled groups and parameters are excluded. If no table comes back, the result is an
        ' empty list.
        Dim groupsTable As DataTable = XmlParams.getGroups(includingDisabledGroups, includingDisabledParams, errorMessage)

        If groupsTable IsNot Nothing Then

            'Alle enabled Groups durchgehen, um die Params zu erfassen
            For Each rowGroup As DataRow In groupsTable.Select("enabled=1")

                Dim groupParamsTable As DataTable = XmlParams.getGroupParams(rowGroup("groupId"))

                'Zuerst die "aktuellen" Parameter herausgreifen
                For Each row As DataRow In groupParamsTable.Select(versionStr)
                    'Nur Werte auswerten, die auch eine Value besitzen
                    Dim checkValue As String = row("value")
                    ' Rows with an empty value or no "=" are skipped.
                    If checkValue > "" Then
                        If checkValue.IndexOf("=") > -1 Then
                            Dim pName As String = Left$(checkValue, checkValue.IndexOf("="))
                            Dim pValue As String = Right$(checkValue, checkValue.Length - checkValue.IndexOf("=") - 1)
                            outParamsArray.Add(New STRUCT_PARAM(pName, pValue))
                        End If
                    End If
                Next

                'Nun die "Nicht änderbaren" Parameter herausgreifen
                For Each row As DataRow In groupParamsTable.Select(psExcl)
                    Dim pName As String = row("value")
                    Dim pValue As String = row("xwcg_param_Text")
                    ' Client_Controlled rows are added even when the name is empty. A value column
                    ' without "=" is used whole as the name.
                    If pName > "" Then
                        If pName.IndexOf("=") > -1 Then
                            pName = Left$(pName, pName.IndexOf("="))
                        End If
                    End If

                    outParamsArray.Add(New STRUCT_PARAM(pName, pValue))

                Next

            Next
        End If
        Return outParamsArray

    End Function

    ''' <summary>
    ''' Same as AddSkipListFromXML, but iterates the AprParams of the base parameters.
    ''' </summary>
    Private Shared Function AddSkipListFromXML_v2(ByVal params As String, ByVal skipList As String, ByVal baseParams As Structures.BaseParams) As String
        Dim newSkipParams As New System.Text.StringBuilder
        newSkipParams.Append(skipList)

        'XML-Params hinzufügen
        For Each param As AprParam In baseParams.AprParams
            If newSkipParams.ToString.IndexOf(param.Name) < 0 And params.IndexOf(param.Name) < 0 Then
                newSkipParams.AppendFormat("{0}{1}={2}", "::", param.Name, "ALWAYS")
            End If
        Next

        If newSkipParams.ToString.StartsWith("::") Then newSkipParams.Remove(0, "::".Length)

        Return newSkipParams.ToString
    End Function

    ''' <summary>
    ''' Appends "name=ALWAYS" for each XML name found neither in the skip list being built nor
    ''' anywhere in params. The test is a plain substring search, so a name contained in a longer
    ''' name or in a value counts as present. Because the builder grows, a name listed twice is
    ''' added once. Example: skipList "", params "\A=1" and names \A, \B, \C give
    ''' "\B=ALWAYS::\C=ALWAYS".
    ''' </summary>
    Private Shared Function AddSkipListFromXML(ByVal params As String, ByVal skipList As String, ByVal xmlParams As ArrayList) As String

        Dim newSkipParams As New System.Text.StringBuilder
        newSkipParams.Append(skipList)

        'XML-Params hinzufügen
        For Each param As STRUCT_PARAM In xmlParams

            If newSkipParams.ToString.IndexOf(param.paramName) < 0 And params.IndexOf(param.paramName) < 0 Then
                newSkipParams.AppendFormat("{0}{1}={2}", "::", param.paramName, "ALWAYS")
            End If
        Next

        ' A leading "::" appears only when skipList was empty, and it is stripped here.
        If newSkipParams.ToString.StartsWith("::") Then newSkipParams.Remove(0, "::".Length)

        Return newSkipParams.ToString
    End Function

    ''' <summary>
    ''' Merges two skip lists given without their "\SkipList=" prefix. Entries of newSkipList come
    ''' first and win, followed by origSkipList entries whose names are absent from it. Example:
    ''' orig "a=1::b=2" and new "b=3" give "\SkipList=b=3::a=1".
    ''' </summary>
    Public Shared Function ConcatSkipList(ByVal origSkipList As String, ByVal newSkipList As String) As String

        Dim listOrig As ArrayList = GetParamsArray(origSkipList, "::")
        Dim listNew As ArrayList = GetParamsArray(newSkipList, "::")

        For Each param As STRUCT_PARAM In listOrig

            Dim paramFound As Boolean = False
            For Each param2 As STRUCT_PARAM In listNew

                If param.paramName = param2.paramName Then

                    paramFound = True

                End If

            Next

            'inParam gefunden, aktuelle Param auslassen
            If Not paramFound Then listNew.Add(param)
        Next

        Dim outParams As New System.Text.StringBuilder
        outParams.Append("\SkipList=")

        For Each param As STRUCT_PARAM In listNew

            outParams.AppendFormat("{0}={1}{2}", param.paramName, param.paramValue, "::")
        Next

        ' At least one entry must survive parsing. With none, LastIndexOf returns -1 and Remove
        ' throws.
        outParams.Remove(outParams.ToString.LastIndexOf("::"), "::".Length)

        Return outParams.ToString
    End Function

    ''' <summary>
    ''' Builds the parameter name from the Parameter member name: each "__" becomes a backslash and
    ''' one more backslash goes in front. Example: System__Codecs__1080 becomes
    ''' "\System\Codecs\1080", plus "=" when appendEquals is set, which is the form serializeParams
    ''' compares against.
    ''' </summary>
    Public Shared Function GetParamString(ByVal param As Parameter, ByVal appendEquals As Boolean) As String

        Dim s As String = [Enum].GetName(GetType(Parameter), param)
        s = Replace(s, "__", "\")
        s = s.Insert(0, "\")
        If appendEquals Then s = s & "="
        Return s

    End Function


#End Region

#Region "Constants"
    ''' <summary>
    ''' Constant names match the Parameter members except NotSet.
    ''' </summary>
    Public Class DefaultValues
        '###### DefaultValues platt aufzählen. Verlust von der Struktur, dafür einfachere Übersetzbarkeit ######

        'Global -gültige Params aufzählen --> haben keine Parameter im Header
        Public Const OutlookPlugin__MaxVersion As Integer = 12
        Public Const OutlookPlugin__IsLicensed As Integer = 0

        Public Const Tapi__Enabled As Integer = 0

        Public Const P2PEncryption__Enabled As Integer = 0

        Public Const DesktopSharing__Enabled As Integer = 0

        Public Const System__Codecs__1080 As Integer = 0
        Public Const System__Codecs__1080LicenseCount As Integer = 2
        Public Const System__Videocodecs__1001 As Integer = 0
        Public Const System__Videocodecs__1002 As Integer = 0
    End Class
#End Region

#Region "Enumerator"
    ''' <summary>
    ''' Member names encode parameter paths for GetParamString, where each "__" stands for a
    ''' backslash. NotSet has no constant in DefaultValues.
    ''' </summary>
    Public Enum Parameter
        NotSet

        OutlookPlugin__MaxVersion
        OutlookPlugin__IsLicensed

        Tapi__Enabled

        P2PEncryption__Enabled

        DesktopSharing__Enabled

        System__Codecs__1080
        System__Codecs__1080LicenseCount
        System__Videocodecs__1001
        System__Videocodecs__1002
    End Enum

#End Region

End Class
End Namespace
