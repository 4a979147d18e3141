Imports System.IO.Compression
Imports System.Web
Imports HelpersAutoprov
Imports HelpersObnorelPublic.SQL2
Imports Common = HelpersObnorelPublic.Common
Imports libParams = AutoprovLibs.v2.libParams
Imports PackageType = AutoprovLibs.v2.Setup.SoftwarePackageType

''' <summary>
''' Scheme parameters, software package, system configuration file and contacts export,
''' in-process on the Primary's database. Tests that write files run in a fresh data folder laid by start.sh.
''' </summary>
Public Class ParamsAndFilesTests
    ''' <summary>
    ''' Joins parameter lines, which the code under test splits back into separate parameters.
    ''' </summary>
    Private Shared ReadOnly NL As String = Environment.NewLine

    Private Shared Sub AddParams(scheme As String, paramsType As AutoprovConsts.ParamsTypes, params As String)
        ' Adds an active, undeleted params row of the given type under a new GUID. params holds
        ' one \Path=value per line.
        SaveRow("ninja_params", New List(Of FieldValue) From {New FieldValue("SchemeGUID", scheme), New FieldValue("active", 1), New FieldValue("Deleted", 0),
            New FieldValue("paramsType", CInt(paramsType)), New FieldValue("messageType", 0), New FieldValue("params", params)}, "GUID", Common.NewGUID(), True)
    End Sub

    Private Shared Function License() As AutoprovLibs.ServerLicense.Lic
        ' The licence the site keeps in Application state. Tests read its autoprovURL to check
        ' placeholder replacement.
        Return HttpContext.Current.Application("AppVarName_License")
    End Function

    ''' <summary>Runs body with a new data folder, laid by `start.sh lay`, as the working directory.</summary>
    Private Shared Sub InNewDataFolder(body As Action)
        UseSite()
        Dim saved = Environment.CurrentDirectory
        Dim dir = Path.Combine(Path.GetTempPath(), "autoprov_" & Common.NewGUID(8))
        ' Runs start.sh lay under bash with DATA_DIR set to the new folder, and waits for it to
        ' exit before the folder is used.
        Dim psi As New Diagnostics.ProcessStartInfo("bash", Path.Combine(Root, "start.sh") & " lay") With {.UseShellExecute = False}
        psi.EnvironmentVariables("DATA_DIR") = dir
        Diagnostics.Process.Start(psi).WaitForExit()
        Environment.CurrentDirectory = dir
        Try
            body()
        Finally
            Environment.CurrentDirectory = saved
            Directory.Delete(dir, True)
        End Try
    End Sub

    ''' <summary>A setup template: an assembly whose file version is the given one.</summary>
    Private Shared Sub MakeTemplate(dir As String, name As String, version As String)
        Dim ab = AppDomain.CurrentDomain.DefineDynamicAssembly(New Reflection.AssemblyName(Path.GetFileNameWithoutExtension(name)) With {.Version = New Version(version)}, Reflection.Emit.AssemblyBuilderAccess.Save, dir)
        ab.DefineDynamicModule(name, name)
        ' Writes a Win32 version resource from the assembly's attributes, so the saved file
        ' carries the given file version.
        ab.DefineVersionInfoResource()
        ab.Save(name)
    End Sub

    <Fact>
    Public Sub SchemeParams_LayerEditorSchemeAndGroupParamsOverTheBaseParams()
        UseSite()
        Dim scheme = Common.NewGUID(), grp = Common.NewGUID()
        ' Editor params: a ";" line is a comment. \skiplist holds "::"-separated name=mode entries
        ' whose modes are expected back in upper case.
        AddParams(scheme, AutoprovConsts.ParamsTypes.EditorCustomParams, "\Settings\Language=de" & NL & ";\Comment=1" & NL & "\skiplist=\Settings\Language=always::\Audio\EchoCancellation=never" & NL & "\OnlyEditor=e")
        AddParams(scheme, AutoprovConsts.ParamsTypes.Params, "\Settings\Language=fr" & NL & "\Settings\Transport=tls" & NL & "\System\MaxProxies=2" & NL & "\Accounts\Account_1\Username=bob")
        ' A group of the same scheme whose Transport is expected to override the scheme's tls.
        SaveRow("ninja_groups", New List(Of FieldValue) From {New FieldValue("SchemeGUID", scheme), New FieldValue("active", 1), New FieldValue("Deleted", 0), New FieldValue("params", "\Settings\Transport=tcp")}, "GUID", grp, True)

        Dim lp = libParams.GetParams(scheme, grp)
        ' Expected order: the sorted skip list, "|", then params sorted by name. Language takes
        ' the scheme's fr over the editor's de, Transport takes the group's tcp, and the
        ' editor-only name is kept.
        Assert.Equal("\Audio\EchoCancellation=NEVER::\Settings\Language=ALWAYS|\Accounts\Account_1\Username=bob|\OnlyEditor=e|\Settings\Language=fr|\Settings\Transport=tcp|\System\MaxProxies=2", lp.ToString)
        ' Without a group, the scheme's Transport value stands.
        Assert.Equal("tls", libParams.GetParams(scheme).GetParamValue("\Settings\Transport"))
        ' \System\MaxProxies=2: the account template of base_params.xml becomes two numbered groups.
        Assert.Equal({"General", "Codecs", "SDKSettings", "AccountManagment_0", "AccountManagment_1"}, lp.BaseParams.Params.Groups.Select(Function(x) x.GroupId))
        ' The last base param is Proxy of the numbered Account_1.
        Assert.Equal("\Accounts\Account_1\Proxy", lp.BaseParams.AprParams.Last.Name)

        ' Rebuilt on the base params: other names dropped, missing ones take the base value and an ALWAYS skip.
        lp.ConcatXmlParamsAndSkips()
        Assert.Null(lp.AprParams.Find(Function(x) x.Name = "\OnlyEditor"))
        Assert.Equal("fr", lp.GetParamValue("\Settings\Language"))
        Assert.Equal("Welcome", lp.GetParamValue("\Settings\WelcomeText"))
        Assert.Equal(Enums.SkipListValue.ALWAYS, lp.AprSkipList.Find(Function(x) x.Name = "\Settings\WelcomeText").ValueType)
        ' Language has a value, so it gets no added skip entry, while the editor's skip entry for
        ' it is gone.
        Assert.Null(lp.AprSkipList.Find(Function(x) x.Name = "\Settings\Language"))
        ' An account group's params go by their numbered names.
        Assert.Equal("bob", lp.GetParamValue("\Accounts\Account_1\Username"))
        Assert.Null(lp.AprParams.Find(Function(x) x.Name = "\Accounts\Account\Username"))
    End Sub

    <Fact>
    Public Sub Params_KeepErrorParamsAndMergeSkipLists()
        UseSite()
        ' Error params alone; %AUTOPROVTERMINALURL% becomes the licence's autoprovURL.
        Dim errorOnly = Params.getParams("", "", "\Err=1" & NL & ";\Comment=1" & NL & "\Url=%AUTOPROVTERMINALURL%")
        ' The lookup is expected to ignore case: "\err" finds "\Err".
        Assert.Equal("1", Params.GetParamValue(errorOnly, "\err", Params.paramsListDelimiter.ParamsSeparator))
        Assert.Equal(License.autoprovURL, Params.GetParamValue(errorOnly, "\Url", Params.paramsListDelimiter.ParamsSeparator))
        Assert.DoesNotContain("Comment", errorOnly)

        ' Scheme params over editor params; both skip lists merged, then base params found in neither added as ALWAYS.
        Dim merged = Params.getParams("\SkipList=\Settings\Language=NEVER" & NL & "\Settings\Language=de" & NL & "\E=1", "\SkipList=\Audio\EchoCancellation=ALWAYS" & NL & "\Settings\Language=fr", "")
        ' The skip lists are merged with the scheme's entry before the editor's. AutoUpdate, a
        ' base param in neither list, follows as ALWAYS.
        Assert.StartsWith("\SkipList=\Audio\EchoCancellation=ALWAYS::\Settings\Language=NEVER::\Settings\AutoUpdate=ALWAYS::", merged)
        ' The scheme's fr wins over the editor's de, the editor-only \E=1 stays, and the string
        ' ends with "|".
        Assert.EndsWith("|\Settings\Language=fr|\E=1|", merged)

        ' serializeParams fills an empty value, keeps a set one, adds a missing name only when forced.
        Dim s = "\A=1" & NL & "\B="
        ' Traced: \B is empty and gets 2; \A keeps 1 although forced; \C is missing and not
        ' forced, so it is skipped; \D is missing and forced, so it is added. Lines come out
        ' joined by "|".
        Params.serializeParams(s, "\B=", "2", False, False)
        Params.serializeParams(s, "\A=", "3", False, True)
        Params.serializeParams(s, "\C=", "4", False, False)
        Params.serializeParams(s, "\D=", "5", False, True)
        Assert.Equal("\A=1|\B=2|\D=5", s)

        ' Three layers: the group layer (blank-separated) over the scheme layer over the first.
        Assert.Equal("\A=3|\B=2|\D=3|\C=2", PhoneParams.SerializeAprParams(PhoneParams.GetDbAprParams("\A=1" & NL & "\B=1", "\B=2" & NL & "\C=2", "\A=3 \D=3")))
    End Sub

    <Fact>
    Public Sub XmlParams_ReadBaseParamsInTheDataFolder()
        UseSite()
        Dim err = ""
        ' The groups of base_params.xml in file order. The error string is passed by reference and
        ' must stay empty.
        Assert.Equal({"General", "Codecs", "AccountManagment", "SDKSettings"}, XmlParams.getGroups(False, False, err).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("groupId"))))
        Assert.Equal("", err)
        Assert.Equal("Transport", XmlParams2.getGroupParams("General").Rows(2)("xwcg_list"))
        Assert.Equal(5, XmlParams.getRadios(err).Rows.Count)
        Assert.Equal({"PCMA", "PCMU"}, XmlParams.getAudioCodecs().Rows.Cast(Of DataRow).Select(Function(r) CStr(r("name"))))
        Assert.Equal("H264", XmlParams2.getVideoCodecs().Rows(0)("name"))
        ' Lists are sorted before comparing, so the test does not depend on their order in the
        ' file.
        Assert.Equal({"Transport=tcp", "Transport=tls", "Transport=udp"}, XmlParams2.getLists().Rows.Cast(Of DataRow).Select(Function(r) r("xwcg_list_Id") & "=" & r("value")).OrderBy(Function(x) x))
        Assert.Equal("udp", XmlParams2.getParamValue("\settings\transport"))
        ' A name that is only a prefix of a param gets an empty string, not that param's value.
        Assert.Equal("", XmlParams2.getParamValue("\Settings\Lang"))   ' not \Settings\Language's value
        ' The catalogue of Params: the value params of the enabled groups and a text area's text.
        Dim catalogue = Params.GetXmlParams().Cast(Of Params.STRUCT_PARAM).ToList
        ' Fifteen catalogue entries, which ties the test to the base_params.xml laid by start.sh.
        Assert.Equal(15, catalogue.Count)
        Assert.Contains(New Params.STRUCT_PARAM("\Settings\WelcomeText", "Welcome"), catalogue)
    End Sub

    <Fact>
    Public Sub SoftwarePackage_AprAndTheChosenSetupTemplate()
        InNewDataFolder(
            Sub()
                Dim scheme = Common.NewGUID()
                AddParams(scheme, AutoprovConsts.ParamsTypes.Params, "\Settings\Language=fr" & NL & "\M=0")
                ' isBrand without the licence's branding: built as a plain scheme.
                Dim sch As New AutoprovLibs.v2.Structures.DB.Scheme With {.GUID = scheme, .isBrand = True}
                Dim apr = SoftwareNEW.GenerateAPR(License, PackageType.AprOnly, 0, False, sch, "", "", "\M=1 \Url=%AUTOPROVTERMINALURL%", False)
                ' The blank-separated extra params override \M=0 and replace the placeholder.
                ' Lines are joined with CRLF in UTF-8.
                Assert.Equal("\Settings\Language=fr" & vbCrLf & "\M=1" & vbCrLf & "\Url=" & License.autoprovURL, Text.Encoding.UTF8.GetString(apr))

                ' Setups from the templates folder, named after the licence's brand: none, one below 6.5.3, then the highest.
                Assert.Null(SoftwareNEW.GenerateAPR(License, PackageType.SetupAndApr, 0, False, sch, "", "", "", False))
                Dim templates = Path.GetFullPath("C:\NinjaAutoprovAppData\Templates\")
                MakeTemplate(templates, "Autoprov_64.exe", "6.4.0.0")
                Assert.Null(SoftwareNEW.GenerateAPR(License, PackageType.SetupAndApr, 0, False, sch, "", "", "", False))
                ' A template below 6.5.3 is expected to be refused unless the fourth argument is
                ' True.
                Assert.NotNull(SoftwareNEW.GenerateAPR(License, PackageType.SetupAndApr, 0, True, sch, "", "", "", False))
                Assert.True(SoftwareNEW.EnableThisVersionToBeCompiled("6.5.3", False))
                MakeTemplate(templates, "Autoprov_71.exe", "7.1.0.0")
                MakeTemplate(templates, "Autoprov_69.exe", "6.9.0.0")
                MakeTemplate(templates, "MyPhone_65.exe", "6.5.4.0")
                ' A file with no version resource. It is expected to be passed over, since the
                ' package below holds only the 7.1 template.
                File.WriteAllText(Path.Combine(templates, "Autoprov_00.exe"), "a setup without a version resource")
                Using zip As New ZipArchive(New MemoryStream(SoftwareNEW.GenerateAPR(License, PackageType.SetupAndApr, 0, False, sch, "", "", "", False)))
                    ' Of the Autoprov_ templates the highest version, 7.1, goes into the zip with
                    ' key.apr. The MyPhone_ template is not picked under this brand name.
                    Assert.Equal({"Autoprov_71.exe", "key.apr"}, zip.Entries.Select(Function(x) x.Name))
                    Assert.StartsWith("\Settings\Language=fr", New StreamReader(zip.GetEntry("key.apr").Open()).ReadToEnd)
                End Using
                ' \CompilerValue\BrandFileName in the editor params names the template.
                Using zip As New ZipArchive(New MemoryStream(SoftwareNEW.GenerateAPR(License, PackageType.SetupAndApr, 0, False, sch, "\CompilerValue\BrandFileName=MyPhone", "", "", False)))
                    ' With BrandFileName set to MyPhone, MyPhone_65.exe (6.5.4, above 6.5.3) is
                    ' expected to be the first entry.
                    Assert.Equal("MyPhone_65.exe", zip.Entries(0).Name)
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub SystemConfig_CreatedWithDefaultsAndReadBack()
        InNewDataFolder(
            Sub()
                Dim cfg = Path.Combine("C:\NinjaAutoprovAppData\", "system.config")
                Dim folder = "", title = "", accounts = 0, agents = 0, allLogs = 0, groups = 0, logs = 0, schemes = 0
                ' With no system.config in the fresh folder, the call is expected to create one
                ' with defaults and return them through its ByRef arguments.
                Assert.True(Config.GetAppConfiguration(folder, title, accounts, agents, allLogs, groups, logs, schemes))
                Assert.Equal({"C:\NinjaAutoprovAppData\Setups\", "Ninja Autoprov"}, {folder, title})
                Assert.Equal({20, 20, 100, 20, 50, 20}, {accounts, agents, allLogs, groups, logs, schemes})
                Assert.True(File.Exists(cfg))

                ' Values edited in the file come back (countGroups); an empty software folder is written back.
                Dim doc As New XmlDocument
                ' The reader is closed before Save writes to the same path.
                Using r As New StreamReader(cfg)
                    doc.Load(r)
                End Using
                doc.SelectSingleNode("//field[id='recordset_count_groups']/value").InnerText = "7"
                doc.SelectSingleNode("//field[id='software_folder_path']/value").InnerText = ""
                doc.Save(cfg)
                ' Reset, so the assertion below tests the value written back for the emptied
                ' software folder and not a stale local.
                folder = ""
                Assert.True(Config.GetAppConfiguration(folder, title, accounts, agents, allLogs, groups, logs, schemes))
                Assert.Equal(7, groups)
                Assert.Equal("C:\NinjaAutoprovAppData\Setups\", folder)
                Dim softwareFolder = ""
                ' SetVariables reads the same file and is expected to see the written-back default
                ' folder.
                Assert.True(SystemConfig.SetVariables(softwareFolder, cfg))
                Assert.Equal("C:\NinjaAutoprovAppData\Setups\", softwareFolder)
            End Sub)
    End Sub

    <Fact>
    Public Sub Contacts_ExportedAsXmlByGroup()
        UseSite()
        Dim scheme = Common.NewGUID(), custom = Common.NewGUID()
        ' Each array holds row GUID, ExternGUID and Designation: a custom group with a fixed
        ' ExternGUID, and one using the first predefined group id.
        For Each g In {({custom, "{F0000000-0000-0000-0000-000000000001}", "Friends"}), ({Common.NewGUID(), Contacts.PredefGroups(0), "Favourites"})}
            SaveRow("ninja_contact_groups", New List(Of FieldValue) From {New FieldValue("SchemeGUID", scheme), New FieldValue("ExternGUID", g(1)), New FieldValue("Persistent", 1), New FieldValue("ReadOnly", 0), New FieldValue("Designation", g(2))}, "GUID", g(0), True)
        Next
        ' Each array holds last name, account slot and remark: Zeta has slot -1 and a two-line
        ' remark, Alpha has slot 2 and an empty remark.
        For Each c In {({"Zeta", "-1", "a" & NL & "b"}), ({"Alpha", "2", ""})}
            Dim f As New List(Of FieldValue) From {New FieldValue("SchemeGUID", scheme), New FieldValue("GroupGUID", custom), New FieldValue("ExternGUID", c(0)), New FieldValue("Lastname", c(0)),
                New FieldValue("AccountSlot", c(1)), New FieldValue("Remark", c(2)), New FieldValue("Persistent", 1), New FieldValue("ReadOnly", 0), New FieldValue("IsPresenceRelevant", 1), New FieldValue("Zip", "01234"), New FieldValue("SDI", 0)}
            ' The remaining text columns are set to empty strings.
            For Each col In "Firstname Company Position Email WebSite Street City Country Phone1 Phone2 Phone3 Phone4 Entity".Split(" "c)
                f.Add(New FieldValue(col, ""))
            Next
            SaveRow("ninja_contacts", f, "GUID", Common.NewGUID(), True)
        Next
        Dim ds As New DataSet
        For Each t In {"ninja_contact_groups", "ninja_contacts"}
            ' @p0 is bound to the scheme, so only this test's rows are read.
            Dim dt = GetDataTable("SELECT * FROM " & t & " WHERE SchemeGUID=@p0", {scheme})
            ' The table names are set to the names that Export.XML is given for finding the group
            ' and contact tables.
            dt.TableName = t
            ds.Tables.Add(dt)
        Next

        Dim doc As New XmlDocument
        doc.Load(New MemoryStream(Contacts.Export.XML(ds, "ninja_contact_groups", "ninja_contacts")))
        Dim groups = doc.SelectNodes("/Contacts/Group").Cast(Of XmlElement).ToList
        ' Sorted by ExternGUID; a predefined group has no designation; an empty group is not expanded.
        Assert.Equal({Contacts.PredefGroups(0) & "||0", "{F0000000-0000-0000-0000-000000000001}|Friends|1"}, groups.Select(Function(x) x.GetAttribute("ID") & "|" & x.GetAttribute("Designation") & "|" & x.GetAttribute("Expanded")))
        ' Contacts by last name; a negative account slot is -99; line breaks in the remark are "\n".
        Dim items = groups(1).SelectNodes("ContactItem").Cast(Of XmlElement).ToList
        Assert.Equal({"Alpha|2|", "Zeta|-99|a\nb"}, items.Select(Function(x) x.GetAttribute("LastName") & "|" & x.SelectSingleNode("BuddyInfo/@AccountSlot").Value & "|" & x.GetAttribute("Remark")))
        ' Zip keeps its leading zero as text.
        Assert.Equal("01234", items(0).GetAttribute("Zip"))
    End Sub
End Class
