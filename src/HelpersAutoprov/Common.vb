' Helpers for the current web request and for customer checks: resolving relative file paths
' against the application folder, building the base URL that Services.BuildServiceURL extends,
' matching semicolon-separated id lists, and testing a customer GUID against a fixed list. The
' request-based methods read HttpContext.Current, so they work only while a request is being
' handled.
Imports HelpersObnorelPublic

Namespace HelpersAutoprov

Public Class Common

    Public Enum GetAutoprovUrlCaller
        NinjaAutoprov
        NinjaAutoprovEditor
    End Enum

    ''' <summary>
    ''' A path whose text from the second character starts with ":\", such as "C:\data\x.xml", is
    ''' returned as is; "App_Data\x.xml" becomes the physical application path plus that text.
    ''' Nothing, "" and strings of up to two characters come back unchanged.
    ''' </summary>
    Public Shared Function System_GetFilePath(ByVal defaultPath As String) As String
        Dim fullFilePath As String = defaultPath
        If (fullFilePath > "") AndAlso (fullFilePath.Length > 2) AndAlso Not fullFilePath.Substring(1).StartsWith(":\") Then
            Dim req As System.Web.HttpRequest = System.Web.HttpContext.Current.Request
            fullFilePath = req.PhysicalApplicationPath & fullFilePath
        End If
        Return fullFilePath
    End Function

    ''' <summary>
    ''' The result always ends with "/" so "services.aspx" can be appended directly. For
    ''' NinjaAutoprov the path is cut at its last "/", so "/app/sub/page.aspx" gives "/app/sub/";
    ''' the editor cuts right after the first case-insensitive "NinjaAutoprov".
    ''' </summary>
    Public Shared Function GetAutoprovURL(ByVal sender As GetAutoprovUrlCaller) As String
        Dim req As System.Web.HttpRequest = System.Web.HttpContext.Current.Request
        Dim hostName As String = req.ServerVariables("LOCAL_ADDR")
        Dim pageName As String = req.ServerVariables("URL")
        If (sender = GetAutoprovUrlCaller.NinjaAutoprov) Then
            pageName = pageName.Substring(0, pageName.LastIndexOf("/"))
        ElseIf (sender = GetAutoprovUrlCaller.NinjaAutoprovEditor) Then
            pageName = pageName.Substring(0, pageName.ToLower().IndexOf("NinjaAutoprov".ToLower()) + "NinjaAutoprov".Length)
        End If
        Return String.Format("http://{0}{1}/", hostName, pageName)
    End Function

    ''' <summary>
    ''' True when any entry of cpuId equals an entry of holderCpuId, e.g. "A;B" against "C;B"; empty
    ''' entries and the all-zero entry never match.
    ''' </summary>
    Public Shared Function IsValidCpuId(ByVal cpuId As String, ByVal holderCpuId As String) As Boolean
        Dim isValid As Boolean = False
        Dim macs As String() = Split(cpuId, ";")
        Dim holderMacs As String() = Split(holderCpuId, ";")
        For Each macItem As String In macs
            For Each holderMacItem As String In holderMacs
                If (macItem > "") And (holderMacItem > "") And (macItem <> "0000000000000000") And (holderMacItem <> "0000000000000000") And (macItem = holderMacItem) Then
                    isValid = True
                    Exit For
                End If
            Next
        Next
        Return isValid
    End Function

    Public Shared Function IsMelvaRex(ByVal customerGUID As String) As Boolean
        Dim melvaRexs As String() = {"melvarex", _
                                        "www.myprovisioning.com", _
                                        "www.myprovisioning.de", _
                                        "www.autoprovisioning.com", _
                                        "www.autoprovisioning.de", _
                                        "www.local.devbox.example", _
                                        "local_windows_10", _
                                        "7fec1696b10d4e4391bb32060342e503"}
        ' Whole-string, case-sensitive match, so Nothing or a differently cased value is not
        ' found.
        Dim index As Integer = Array.IndexOf(melvaRexs, customerGUID)
        Return (index > -1)
    End Function

    Public Shared Function IsMelvaRexSuperAdmin(ByVal customerGUID As String, ByVal agentType As Enums.AgentType) As Boolean
        Return ((agentType < Enums.AgentType.Dealer) And IsMelvaRex(customerGUID))
    End Function

End Class

End Namespace
