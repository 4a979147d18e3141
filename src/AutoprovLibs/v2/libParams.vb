' Holds autoprovisioning parameters as name/value pairs plus a skip list, merges them from several
' text sources, and loads the base parameter definition from an XML file. Text sources are parsed
' line by line: a line starting with "\skiplist=" carries "::"-separated name=value skip entries,
' and every other line becomes one AprParam split at its first "=". GetParams(scheme, group)
' layers editor custom params, then scheme params, then group params, with later layers
' overwriting earlier values by name, and then attaches the base definition from ReadBaseParams
' sized by "\System\MaxProxies". The instance methods then read, set, merge or rebuild AprParams
' and AprSkipList, and ToString sorts both lists and flattens them into one "|"-separated string.
Imports HelpersAutoprov
Imports HelpersObnorelPublic
Imports Common = HelpersObnorelPublic.Common
Imports System.ComponentModel
Imports System.Xml.Serialization

Namespace AutoprovLibs.v2
Public Class libParams
    Public Class Structures
        Public Class BaseParams
            Public Class Enums
                ''' <summary>
                ''' The XmlEnum texts match the numeric values, but ReadBaseParams fills Type from
                ''' the raw integer attribute tempType, not through these mappings.
                ''' </summary>
                Public Enum xwcg_baseparams_radiobox_type
                    <XmlEnum("1")> Always = 1
                    <XmlEnum("2")> DontUseIfExists = 2
                    <XmlEnum("3")> UseIfDoesNotExists = 3
                    <XmlEnum("4")> PhoneValue = 4
                    <XmlEnum("5")> DefaultValue = 5
                End Enum
                Public Enum xwcg_param_data_type
                    <XmlEnum("0")> NotSet = 0 'Neu definieren ist Nothing (kein Datentyp)
                    <XmlEnum("1")> [String] = 1
                    <XmlEnum("2")> [Integer] = 2
                    <XmlEnum("3")> [Boolean] = 3
                End Enum
                ''' <summary>
                ''' Values 6 to 8 are not defined. ReadBaseParams turns only TextBox, Password,
                ''' CheckBox, DropDownList, TextBoxFile and TextArea params into AprParams, so the
                ''' other members never produce a parameter value.
                ''' </summary>
                Public Enum xwcg_param_type
                    <XmlEnum("0")> NotSet = 0 'Neu definieren ist Nothing (kein Datentyp)
                    <XmlEnum("1")> TextBox = 1
                    <XmlEnum("2")> CheckBox = 2
                    <XmlEnum("3")> DropDownList = 3
                    <XmlEnum("4")> Password = 4
                    <XmlEnum("5")> TextBoxFile = 5
                    <XmlEnum("9")> TextArea = 9
                    <XmlEnum("10")> DoesNotShowTheForObject = 10
                    <XmlEnum("11")> EmptySeparatorRow = 11
                    <XmlEnum("12")> LineSeparatorRow = 12
                    <XmlEnum("13")> TextSeperator = 13
                End Enum
            End Class
            Public Class xwcg_params
                <XmlArray("xwcg_baseparams"), XmlArrayItem("xwcg_baseparams_radiobox")>
                Public Property RadioBoxes As List(Of xwcg_baseparams_radiobox)
                <XmlElement("xwcg_group")>
                Public Property Groups As List(Of xwcg_group)
            End Class
            Public Class xwcg_baseparams_radiobox
                <XmlAttribute("enabled")>
                Public Property Enabled As Boolean
                <XmlAttribute("type")>
                Public Property tempType As Integer
                ''' <summary>
                ''' Has no XmlAttribute, so it is not filled from the "type" attribute; it stays at
                ''' its default until ReadBaseParams derives it from tempType.
                ''' </summary>
                Public Property Type As Enums.xwcg_baseparams_radiobox_type
            End Class
            Public Class xwcg_group
                Implements ICloneable
                ''' <summary>
                ''' Has no XmlAttribute. ReadBaseParams overwrites it with a new 16-character id for
                ''' every group whose GroupId is not "AccountManagment".
                ''' </summary>
                Public Property ID As String
                <XmlAttribute("enabled")>
                Public Property Enabled As Boolean
                <XmlAttribute("isBrand")>
                Public Property IsBrand As Boolean
                <XmlAttribute("groupId")>
                Public Property GroupId As String
                <XmlAttribute("groupLabel")>
                Public Property GroupLabel As String
                <XmlElement("xwcg_param")>
                Public Property Params As List(Of xwcg_param)
                <XmlArray("xwcg_codecs"), XmlArrayItem("xwcg_codec")>
                Public Property AudioCodecs As List(Of xwcg_codec)
                <XmlArray("xwcg_video_codecs"), XmlArrayItem("xwcg_video_codec")>
                Public Property VideoCodecs As List(Of xwcg_codec)
                ''' <summary>
                ''' Set only on the copies that ReadBaseParams clones from the "AccountManagment"
                ''' template; groups read from XML keep False.
                ''' </summary>
                Public Property IsAccountManagment As Boolean
                ''' <summary>
                ''' Zero-based copy number, used to rewrite "\Accounts\Account\..." names into
                ''' "\Accounts\Account_{index}\...".
                ''' </summary>
                Public Property AccountManagmentIndex As Integer
                Public Function Clone() As Object Implements ICloneable.Clone
                    ' MemberwiseClone is shallow, so every clone shares the same Params,
                    ' AudioCodecs and VideoCodecs list objects with the template. Changing a param
                    ' in one account group therefore changes it in all of them; only the scalar
                    ' properties are copied per clone.
                    Return Me.MemberwiseClone()
                End Function
                Public Class xwcg_param
                    Public Property ID As String
                    <XmlAttribute("enabled")>
                    Public Property Enabled As Boolean
                    <XmlAttribute("type")>
                    Public Property tempType As UInt16
                    <XmlAttribute("data_type")>
                    Public Property tempDataType As Integer
                    <XmlAttribute("disable_radio")>
                    Public Property DisableRadio As Integer
                    <XmlAttribute("xwcg_list")>
                    Public Property XWCGList As String
                    <XmlAttribute("label")>
                    Public Property Label As String
                    <XmlAttribute("value")>
                    Public Property Value As String
                    <XmlAttribute("BitPattern")>
                    Public Property BitPattern As String
                    ''' <summary>
                    ''' Receives the element's text content; for TextArea params ReadBaseParams uses
                    ''' it as ParamValue instead of the part after "=" in Value.
                    ''' </summary>
                    <XmlText>
                    Public Property CDATA As String
                    <XmlAttribute("width")>
                    Public Property Width As Integer
                    <XmlAttribute("height")>
                    Public Property Height As Integer
                    <XmlAttribute("maxLength")>
                    Public Property MaxLength As Integer
                    ''' <summary>
                    ''' Derived by ReadBaseParams from Value; ParamName and ParamValue are not read
                    ''' from the XML.
                    ''' </summary>
                    Public Property ParamName As String
                    Public Property ParamValue As String
                    Public Property Type As Enums.xwcg_param_type
                    Public Property DataType As Enums.xwcg_param_data_type
                End Class
                Public Class xwcg_codec
                    <XmlAttribute("enabled")>
                    Public Property Enabled As Boolean
                    <XmlAttribute("position")>
                    Public Property Position As Integer
                    <XmlAttribute("code")>
                    Public Property Code As Integer
                    <XmlAttribute("name")>
                    Public Property Name As String
                End Class
            End Class
            Public Class xwcg_list
                <XmlAttribute("name")>
                Public Property Name As String
                <XmlElement("list_item")>
                Public Property ListItems As List(Of xwcg_list_item)
                Public Class xwcg_list_item
                    <XmlAttribute("value")>
                    Public Property Value As String
                    <XmlAttribute("text")>
                    Public Property Text As String
                End Class
            End Class
            <XmlElement("xwcg_params")>
            Public Property Params As xwcg_params
            <XmlArray("xwcg_lists"), XmlArrayItem("xwcg_list")>
            Public Property Lists As List(Of xwcg_list)
            ''' <summary>
            ''' Filled by ReadBaseParams from enabled params of enabled groups; a base definition
            ''' loaded any other way leaves it as read.
            ''' </summary>
            Public Property AprParams As List(Of AprParam)
        End Class
    End Class

    ''' <summary>
    ''' Set only by GetParams(schemeGUID, groupGUID) with a non-empty scheme;
    ''' ConcatXmlParamsAndSkips needs it to be set.
    ''' </summary>
    Public Property BaseParams As Structures.BaseParams
    Public Property AprParams As New List(Of AprParam)
    Public Property AprSkipList As New List(Of AprSkip)
    Public Class AprParam
        Public Property Name As String
        Public Property Value As String
        Public Property Type As Structures.BaseParams.Enums.xwcg_param_type
        Public Sub New()
        End Sub
        Public Sub New(dbParamLine As String)
            ' In Visual Basic, Nothing compares equal to "", so this test skips both empty and
            ' Nothing input and leaves Name and Value as Nothing.
            If dbParamLine > "" Then
                ' The split happens at the first "=": "\SIP\Port=5060" gives Name "\SIP\Port" and
                ' Value "5060", and "a=b=c" gives Name "a" and Value "b=c". A line without "="
                ' becomes a name with Value Nothing.
                If dbParamLine.IndexOf("=") > -1 Then
                    Name = dbParamLine.Substring(0, dbParamLine.IndexOf("="))
                    Value = dbParamLine.Substring(dbParamLine.IndexOf("=") + 1)
                Else
                    Name = dbParamLine
                End If
            End If
        End Sub
    End Class
    ''' <summary>
    ''' Carries per-entry merge rules for ConcatParams: whether to overwrite an existing value and
    ''' whether to append a missing name.
    ''' </summary>
    Public Class AprParamExtended
        Public Property Name As String
        Public Property Value As String
        Public Property OverwiteExistingValue As Boolean
        Public Property AppendParamIfNotExists As Boolean
        Public Sub New(_name As String, _value As String, _overwiteExistingValue As Boolean, _appendParamIfNotExists As Boolean)
            Me.Name = _name
            Me.Value = _value
            Me.OverwiteExistingValue = _overwiteExistingValue
            Me.AppendParamIfNotExists = _appendParamIfNotExists
        End Sub
    End Class
    Public Class AprSkip
        Public Property Name As String
        Public Property Value As String
        ''' <summary>
        ''' Kept consistent with Value: whenever Value parses as a SkipListValue, Value is replaced
        ''' by that member's name in upper case.
        ''' </summary>
        Public Property ValueType As Enums.SkipListValue
        Public Sub New(_name As String, _value As String)
            Me.Name = _name
            Me.Value = _value
            ' Enum.TryParse here ignores case, so "always" becomes Value "ALWAYS" with the
            ' matching ValueType. Text that does not parse stays as given, and ValueType keeps the
            ' enum's zero value.
            If [Enum].TryParse(Me.Value, True, Me.ValueType) Then Me.Value = [Enum].GetName(GetType(Enums.SkipListValue), Me.ValueType).ToUpper
        End Sub
        Public Sub New(_name As String, _valueType As Enums.SkipListValue)
            Me.Name = _name
            Me.Value = [Enum].GetName(GetType(Enums.SkipListValue), _valueType).ToUpper
            Me.ValueType = _valueType
        End Sub
        Public Sub New(dbParamSkipLine As String)
            If dbParamSkipLine > "" Then
                ' Entries without "=" are ignored entirely, so Name and Value both stay Nothing;
                ' the callers in this class filter these out before constructing.
                If dbParamSkipLine.IndexOf("=") > -1 Then
                    Name = dbParamSkipLine.Substring(0, dbParamSkipLine.IndexOf("="))
                    Value = dbParamSkipLine.Substring(dbParamSkipLine.IndexOf("=") + 1)
                    If [Enum].TryParse(Me.Value, True, Me.ValueType) Then Me.Value = [Enum].GetName(GetType(Enums.SkipListValue), Me.ValueType).ToUpper
                End If
            End If
        End Sub
    End Class
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Unlike the GetParams overloads, this constructor does not skip lines starting with ";", so
    ''' such lines become parameters.
    ''' </summary>
    Public Sub New(dbParams As String)
        Dim Lines() As String = Split(dbParams, Environment.NewLine)
        For Each line In Lines
            If line > "" Then
                If line.StartsWith("\skiplist=", StringComparison.InvariantCultureIgnoreCase) Then
                    Dim SkipString = line.Substring("\skiplist=".Length)
                    ' A skip line such as "\skiplist=\A=ALWAYS::\B=x" yields two AprSkip entries,
                    ' "\A" and "\B". Empty items and items without "=" are dropped.
                    For Each SkipItem In Split(SkipString, "::")
                        If SkipItem > "" Then
                            If SkipItem.IndexOf("=") > -1 Then
                                AprSkipList.Add(New AprSkip(SkipItem))
                            End If
                        End If
                    Next
                Else '\skiplist=
                    AprParams.Add(New AprParam(line))
                End If 'Nicht skiplist
            End If
        Next
    End Sub
    Public Sub New(PhoneParams_AprParams As List(Of PhoneParams.AprParam))
        For Each P In PhoneParams_AprParams
            ' Here the skip list arrives as one parameter named "\SkipList" whose value holds the
            ' "::"-separated entries. Every other entry is copied as a new AprParam, so later
            ' changes here do not touch the PhoneParams objects.
            If P.Name = "\SkipList" Then
                For Each SkipItem In Split(P.Value, "::")
                    If SkipItem > "" Then
                        If SkipItem.IndexOf("=") > -1 Then
                            AprSkipList.Add(New AprSkip(SkipItem))
                        End If
                    End If
                Next
            Else '\skiplist=
                AprParams.Add(New AprParam With {.Name = P.Name, .Value = P.Value})
            End If 'Nicht skiplist
        Next
    End Sub
    Public Shared Function ReadBaseParams(maxProxies As Integer) As Structures.BaseParams
        ' Only these types carry a value into AprParams below; separators, NotSet and
        ' DoesNotShowTheForObject are left out.
        Dim valueParamTypes = {Structures.BaseParams.Enums.xwcg_param_type.TextBox, Structures.BaseParams.Enums.xwcg_param_type.Password, Structures.BaseParams.Enums.xwcg_param_type.CheckBox, Structures.BaseParams.Enums.xwcg_param_type.DropDownList, Structures.BaseParams.Enums.xwcg_param_type.TextBoxFile, Structures.BaseParams.Enums.xwcg_param_type.TextArea}
        Dim XMLText As String = InOut.ReadTextData(IO.Path.Combine("C:\NinjaAutoprovAppData\", "base_params.xml"), Nothing)
        Dim xwcgParams = [Data].XMLtoGeneric(Of Structures.BaseParams)(XMLText, "xwcg", Nothing)
        ' TryParse on a failed conversion sets the enum to its zero value, so an unknown type
        ' number ends up as NotSet for params and 0 for radio boxes.
        For Each radio In xwcgParams.Params.RadioBoxes
            [Enum].TryParse(radio.tempType, radio.Type)
        Next
        For Each xwcgGroup In xwcgParams.Params.Groups
            For Each xwcgParam In xwcgGroup.Params
                [Enum].TryParse(xwcgParam.tempType, xwcgParam.Type)
                [Enum].TryParse(xwcgParam.tempDataType, xwcgParam.DataType)
                ' Value has the form "name=value", so "\Foo\Bar=1" gives ParamName "\Foo\Bar" and
                ' ParamValue "1"; a value holding "=" is kept whole. Without "=", ParamValue stays
                ' Nothing unless the type is TextArea.
                Dim strParts = Split(xwcgParam.Value, "=", 2)
                xwcgParam.ParamName = strParts(0)
                If xwcgParam.Type = Structures.BaseParams.Enums.xwcg_param_type.TextArea Then
                    xwcgParam.ParamValue = xwcgParam.CDATA
                Else
                    If strParts.Length > 1 Then xwcgParam.ParamValue = strParts(1)
                End If
            Next
        Next
        ' Fresh ids are generated on every call, so group IDs differ between two loads of the same
        ' file. The template is excluded because it is removed below and replaced by numbered
        ' copies.
        For Each xwcgGroup In xwcgParams.Params.Groups.FindAll(Function(x) x.GroupId <> "AccountManagment")
            xwcgGroup.ID = Common.NewGUID(16)
        Next
        Dim AccountManagment = xwcgParams.Params.Groups.Find(Function(x) Common.StringsEqual(x.GroupId, "AccountManagment"))
        If AccountManagment IsNot Nothing Then
            Dim backupGroupId = AccountManagment.GroupId
            Dim backupGroupLabel = AccountManagment.GroupLabel
            ' With maxProxies 2 and the template labelled "Account", this adds groups
            ' "AccountManagment_0"/"Account0" and "AccountManagment_1"/"Account1" at the end of
            ' the list. With maxProxies 0 or less, no copies are made but the template is still
            ' removed.
            For i As Integer = 0 To maxProxies - 1
                Dim accountGroup = CType(AccountManagment.Clone, Structures.BaseParams.xwcg_group)
                accountGroup.GroupId = $"{backupGroupId}_{i}"
                accountGroup.GroupLabel = $"{backupGroupLabel}{i}"
                accountGroup.IsAccountManagment = True
                accountGroup.AccountManagmentIndex = i
                xwcgParams.Params.Groups.Add(accountGroup)
            Next
            ' The template goes only after cloning, because each copy reads its id and label from
            ' the saved backups.
            xwcgParams.Params.Groups.Remove(AccountManagment)
        End If
        For Each xwcgGroup In xwcgParams.Params.Groups.FindAll(Function(x) x.Enabled)
            'Zu xwcgParams.AprParams hinzufügen
            For Each xwcgParam In xwcgGroup.Params.FindAll(Function(x) x.Enabled And x.ParamName > "" And Array.IndexOf(valueParamTypes, x.Type) > -1)
                Dim ParamName = xwcgParam.ParamName
                If xwcgGroup.IsAccountManagment Then
                    ' Account group param names are expected to start with "\Accounts\Account\";
                    ' that many characters are cut off. For index 1, "\Accounts\Account\User"
                    ' becomes "\Accounts\Account_1\User".
                    ParamName = $"\Accounts\Account_{xwcgGroup.AccountManagmentIndex}\" & xwcgParam.ParamName.Substring("\Accounts\Account\".Length)
                End If
                ' ParamValue may be Nothing for a param without "=" in its value, so the resulting
                ' AprParam can have no value.
                xwcgParams.AprParams.Add(New AprParam With {.Name = ParamName, .Value = xwcgParam.ParamValue, .Type = xwcgParam.Type})
            Next
        Next
        Return xwcgParams
    End Function
    ''' <summary>
    ''' Each override either updates the first entry with an equal name or is appended itself, so
    ''' the list then holds the same AprParam object as overrideParams. If overrideParams repeats a
    ''' name, its last entry wins.
    ''' </summary>
    Public Shared Sub OverrideParams(
                ByRef params As List(Of AprParam),
                overrideParams As List(Of AprParam))
        For Each OP In overrideParams
            Dim Find = params.Find(Function(x) Common.StringsEqual(x.Name, OP.Name))
            If Find Is Nothing Then
                params.Add(OP)
            Else
                Find.Value = OP.Value
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns "" when the name is missing, but Nothing when the entry exists without a value, for
    ''' example a line without "=".
    ''' </summary>
    Public Shared Function GetParamValue(params As List(Of AprParam), paramName As String) As String 'Von Queries.Params.GetParams
        Dim Find = params.Find(Function(x) Common.StringsEqual(x.Name, paramName))
        If Find IsNot Nothing Then
            Return Find.Value
        Else
            Return ""
        End If
    End Function
    Public Shared Function ParamValueIsTrue(params As List(Of AprParam), paramName As String) As Boolean 'Von Queries.Params.GetParams
        Dim Find = params.Find(Function(x) Common.StringsEqual(x.Name, paramName))
        If Find IsNot Nothing Then
            ' Only "1" or "true" (compared with StringsEqual) count as true: "\X=1" gives True,
            ' while "\X=yes" or a missing name gives False.
            Return Find.Value = "1" Or Common.StringsEqual(Find.Value, "true")
        Else
            Return False
        End If
    End Function
    Public Function GetParamValue(paramName As String) As String 'Von Queries.Params.GetParams
        Dim Find = AprParams.Find(Function(x) Common.StringsEqual(x.Name, paramName))
        If Find IsNot Nothing Then
            Return Find.Value
        Else
            Return ""
        End If
    End Function
    Public Function ParamValueIsTrue(paramName As String) As Boolean 'Von Queries.Params.GetParams
        Dim Find = AprParams.Find(Function(x) Common.StringsEqual(x.Name, paramName))
        If Find IsNot Nothing Then
            Return Find.Value = "1" Or Common.StringsEqual(Find.Value, "true")
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Changes only an existing entry and never appends; use the four-argument overload to add
    ''' missing names.
    ''' </summary>
    Public Sub SetParamValue(paramName As String, value As String) 'Von Queries.Params.GetParams
        Dim Find = AprParams.Find(Function(x) Common.StringsEqual(x.Name, paramName))
        If Find IsNot Nothing Then
            Find.Value = value
        End If
    End Sub
    ''' <summary>
    ''' appendIfNotExists adds a new entry when the name is missing; overwiteIfExists replaces the
    ''' value of the first match. With both flags False, the call does nothing.
    ''' </summary>
    Public Sub SetParamValue(paramName As String, value As String, overwiteIfExists As Boolean, appendIfNotExists As Boolean) 'Von Queries.Params.GetParams
        Dim Find = AprParams.Find(Function(x) Common.StringsEqual(x.Name, paramName))
        If Find Is Nothing Then
            If appendIfNotExists Then
                AprParams.Add(New AprParam With {.Name = paramName, .Value = value})
            End If
        Else
            If overwiteIfExists Then
                Find.Value = value
            End If
        End If
    End Sub
    Public Sub SetSkipValue(paramName As String, skipValueType As Enums.SkipListValue,
                            overwiteIfExists As Boolean, appendIfNotExists As Boolean) 'Von Queries.Params.GetParams
        Dim Find = AprSkipList.Find(Function(x) Common.StringsEqual(x.Name, paramName))
        If Find Is Nothing Then
            If appendIfNotExists Then
                AprSkipList.Add(New AprSkip(paramName, skipValueType))
            End If
        Else
            If overwiteIfExists Then
                Find.ValueType = skipValueType
                ' Value is rewritten together with ValueType so that ToString emits the new
                ' upper-case member name.
                Find.Value = [Enum].GetName(GetType(Enums.SkipListValue), skipValueType).ToUpper
            End If
        End If
    End Sub
    Public Sub RemoveSkipItem(paramName As String, skipValueType As Enums.SkipListValue) 'Von Queries.Params.GetParams
        ' An entry is removed only when both the name and the type match; the same name with
        ' another type stays.
        AprSkipList.RemoveAll(Function(x) x.ValueType = skipValueType And Common.StringsEqual(x.Name, paramName))
    End Sub
    Public Shared Function GetParams(messageType As AutoprovConsts.MessageTypes) As libParams
        ' Fills only the two lists from the error parameter text; BaseParams stays Nothing.
        Dim libParams As New libParams With {.AprParams = New List(Of AprParam), .AprSkipList = New List(Of AprSkip)}
        Dim Data = Queries.Params.GetParams("", "", AutoprovConsts.ParamsTypes.ErrorParams, messageType)
        Dim Lines() As String = Split(Data, Environment.NewLine)
        For Each line In Lines
            ' Lines starting with ";" are treated as comments and skipped.
            If line > "" AndAlso Not line.StartsWith(";") Then
                If line.StartsWith("\skiplist=", StringComparison.InvariantCultureIgnoreCase) Then
                    Dim SkipString = line.Substring("\skiplist=".Length)
                    For Each SkipItem In Split(SkipString, "::")
                        If SkipItem > "" Then
                            If SkipItem.IndexOf("=") > -1 Then
                                libParams.AprSkipList.Add(New AprSkip(SkipItem))
                            End If
                        End If
                    Next
                Else '\skiplist=
                    libParams.AprParams.Add(New AprParam(line))
                End If 'Nicht skiplist
            End If
        Next
        Return libParams
    End Function
    Public Shared Function GetParams(schemeGUID As String) As libParams
        Return GetParams(schemeGUID, "")
    End Function
    Public Shared Function GetParams(schemeGUID As String, groupGUID As String) As libParams
        Dim libParams As New libParams With {.AprParams = New List(Of AprParam), .AprSkipList = New List(Of AprSkip)}
        ' An empty scheme returns empty lists and no BaseParams, and skips every query.
        If schemeGUID = "" Then Return libParams
        ' Only this first layer is scanned for "\skiplist=" lines; in the two override layers
        ' below, such a line is parsed as an ordinary parameter named "\skiplist".
        Dim editorCustomParams = Queries.Params.GetParams(schemeGUID, "", AutoprovConsts.ParamsTypes.EditorCustomParams, AutoprovConsts.MessageTypes.NotSet)
        For Each editorCustomParam In Split(editorCustomParams, Environment.NewLine)
            If editorCustomParam > "" AndAlso Not editorCustomParam.StartsWith(";") Then
                If editorCustomParam.StartsWith("\skiplist=", StringComparison.InvariantCultureIgnoreCase) Then
                    Dim SkipString = editorCustomParam.Substring("\skiplist=".Length)
                    For Each SkipItem In Split(SkipString, "::")
                        If SkipItem > "" Then
                            If SkipItem.IndexOf("=") > -1 Then
                                libParams.AprSkipList.Add(New AprSkip(SkipItem))
                            End If
                        End If
                    Next
                Else '\skiplist=
                    libParams.AprParams.Add(New AprParam(editorCustomParam))
                End If 'Nicht skiplist
            End If
        Next
        Dim overrideParamsScheme As New List(Of AprParam)
        Dim Params = Queries.Params.GetParams(schemeGUID, "", AutoprovConsts.ParamsTypes.Params, AutoprovConsts.MessageTypes.NotSet)
        For Each Param In Split(Params, Environment.NewLine)
            If Param > "" AndAlso Not Param.StartsWith(";") Then
                overrideParamsScheme.Add(New AprParam(Param))
            End If
        Next
        ' Scheme params override editor custom params by name, and group params are applied
        ' afterwards, so the group value wins over both.
        OverrideParams(libParams.AprParams, overrideParamsScheme)
        If groupGUID > "" Then
            Dim overrideParamsGroup As New List(Of AprParam)
            Dim ParamsGroup = Queries.Params.GetGroupParams(groupGUID)
            For Each Param In Split(ParamsGroup, Environment.NewLine)
                If Param > "" AndAlso Not Param.StartsWith(";") Then
                    overrideParamsGroup.Add(New AprParam(Param))
                End If
            Next
            OverrideParams(libParams.AprParams, overrideParamsGroup)
        End If
        ' Defaults to one account group. A value that does not parse makes TryParse set 0, and
        ' Math.Max lifts it back to 1; "3" gives 3, "-2" gives 1.
        Dim MaxProxies As Integer = 1
        Dim MaxProxiesAprParam = libParams.AprParams.Find(Function(x) Common.StringsEqual(x.Name, "\System\MaxProxies"))
        If MaxProxiesAprParam IsNot Nothing Then
            Integer.TryParse(MaxProxiesAprParam.Value, MaxProxies)
            MaxProxies = Math.Max(MaxProxies, 1)
        End If
        libParams.BaseParams = ReadBaseParams(MaxProxies)
        Return libParams
    End Function
    ''' <summary>
    ''' Each entry follows its own flags, like the four-argument SetParamValue; existing entries are
    ''' updated in place and missing ones are added as new AprParam objects.
    ''' </summary>
    Public Sub ConcatParams(paramsExtended As List(Of AprParamExtended))
        For Each ParamExtended In paramsExtended
            Dim Find = AprParams.Find(Function(x) Common.StringsEqual(x.Name, ParamExtended.Name))
            If Find Is Nothing Then
                If ParamExtended.AppendParamIfNotExists Then
                    AprParams.Add(New AprParam With {.Name = ParamExtended.Name, .Value = ParamExtended.Value})
                End If
            Else
                If ParamExtended.OverwiteExistingValue Then Find.Value = ParamExtended.Value
            End If
        Next
    End Sub
    ''' <summary>
    ''' Unlike ConcatParams there are no flags: a matching name is always overwritten and a missing
    ''' one always added. The Value is rebuilt from ValueType, so the incoming Value text is not
    ''' used.
    ''' </summary>
    Public Sub ConcatSkips(skips As List(Of AprSkip))
        For Each SkipItem In skips
            Dim Find = AprSkipList.Find(Function(x) Common.StringsEqual(x.Name, SkipItem.Name))
            If Find Is Nothing Then
                AprSkipList.Add(New AprSkip(SkipItem.Name, SkipItem.ValueType))
            Else
                Find.ValueType = SkipItem.ValueType
                Find.Value = [Enum].GetName(GetType(Enums.SkipListValue), SkipItem.ValueType).ToUpper
            End If
        Next
    End Sub
    ''' <summary>
    ''' Rebuilds both lists in base definition order, walking every group including disabled ones.
    ''' Parameters not in the base definition are dropped. The old skip list is replaced entirely,
    ''' and each base parameter missing from AprParams gets its base value plus an ALWAYS skip
    ''' entry. An account group's parameters go by their numbered names, as in ReadBaseParams.
    ''' </summary>
    Public Sub ConcatXmlParamsAndSkips()
        ' New lists are built and swapped in at the end, so each lookup below still searches the
        ' full old AprParams.
        Dim AprParamsNew As New List(Of AprParam)
        Dim AprSkipListNew As New List(Of AprSkip)
        For Each Group In BaseParams.Params.Groups
            For Each xwcgParam In Group.Params
                Dim ParamName = xwcgParam.ParamName
                ' Unlike ReadBaseParams, names without the "\Accounts\Account\" prefix are kept
                ' unchanged here. Since clones share one Params list, each account copy walks the
                ' same params under its own index.
                If Group.IsAccountManagment AndAlso ParamName.StartsWith("\Accounts\Account\") Then ParamName = $"\Accounts\Account_{Group.AccountManagmentIndex}\" & ParamName.Substring("\Accounts\Account\".Length)
                Dim Find = AprParams.Find(Function(x) Common.StringsEqual(x.Name, ParamName))
                If Find Is Nothing Then
                    ' A missing "\Accounts\Account_1\User" is added with the base ParamValue and
                    ' gets an ALWAYS skip entry; the skip entries of existing params are not
                    ' carried over.
                    AprParamsNew.Add(New AprParam With {.Name = ParamName, .Value = xwcgParam.ParamValue})
                    AprSkipListNew.Add(New AprSkip(ParamName, Enums.SkipListValue.ALWAYS))
                Else
                    ' The existing AprParam object is reused, so its value survives. If a name
                    ' occurs in several groups, it is added once per occurrence.
                    AprParamsNew.Add(Find)
                End If
            Next
        Next
        AprParams = AprParamsNew
        AprSkipList = AprSkipListNew
    End Sub

    Public Overrides Function ToString() As String
        ' Sorting replaces the stored lists, so calling ToString also reorders AprSkipList and
        ' AprParams for later use.
        Me.AprSkipList = Me.AprSkipList.OrderBy(Function(x) x.Name).ToList
        Me.AprParams = Me.AprParams.OrderBy(Function(x) x.Name).ToList
        Dim RetSkipString As New ArrayList
        For Each SkipItem In AprSkipList
            RetSkipString.Add($"{SkipItem.Name}={SkipItem.Value}")
        Next
        Dim RetList As New ArrayList
        ' All skip entries form the first element, joined with "::", and each parameter then adds
        ' one "name=value" element, with "|" between elements. The skip element is added even when
        ' the skip list is empty.
        RetList.Add(Common.ArrayToString(RetSkipString, "::"))
        For Each Param In Me.AprParams
            RetList.Add($"{Param.Name}={Param.Value}")
        Next
        Return Common.ArrayToString(RetList, "|")
    End Function
End Class
End Namespace
