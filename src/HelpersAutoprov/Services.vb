' Builds query URLs for the services.aspx page under a base URL and calls the reload service over
' HTTP, treating only an OK status as success. The base URL is expected to end with "/", as
' GetAutoprovURL produces.
Namespace HelpersAutoprov

Public Class Services

    ''' <summary>
    ''' The service type's enum name becomes the first query key, as in
    ''' "services.aspx?Name&amp;server_guid=g&amp;x=1". For the reload type moreQueryString is the
    ''' whole query and the other arguments are ignored. Otherwise a leading "?" is dropped and a
    ''' missing "&amp;" added, so "?x=1" and "x=1" both append "&amp;x=1".
    ''' </summary>
    Public Shared Function BuildServiceURL(ByVal autoprovURL As String, _
                                    ByVal serviceType As AutoprovSharedLibs.Enums.Services.ServiceType, _
                                    ByVal sessionid As String, _
                                    ByVal serverGUID As String, _
                                    ByVal moreQueryString As String) As String
        Dim sbUrl As New System.Text.StringBuilder
        sbUrl.Append(autoprovURL)
        sbUrl.Append("services.aspx")
        If (serviceType = AutoprovSharedLibs.Enums.Services.ServiceType.ReloadAutoprovAppicationData) Then
            sbUrl.AppendFormat("?{0}", moreQueryString)
        Else
            sbUrl.AppendFormat("?{0}", System.Enum.GetName(GetType(AutoprovSharedLibs.Enums.Services.ServiceType), serviceType))
            If (sessionid > "") Then
                sbUrl.AppendFormat("&sessionid={0}", HelpersObnorelPublic.Common.NewGUID(32).ToLower)
            End If
            If (serverGUID > "") Then
                sbUrl.AppendFormat("&server_guid={0}", serverGUID)
            End If
            If (moreQueryString > "") Then
                If (moreQueryString.StartsWith("?")) Then
                    moreQueryString = moreQueryString.Substring(1)
                End If
            End If
            If (moreQueryString > "") Then
                If Not moreQueryString.StartsWith("&") Then
                    moreQueryString = moreQueryString.Insert(0, "&")
                End If
                sbUrl.Append(moreQueryString)
            End If
        End If
        Return sbUrl.ToString
    End Function

    Public Shared Function ReloadAutoprovAppicationData___OBSOLETE(ByVal autoprovURL As String, _
                                 ByVal ServiceType As AutoprovSharedLibs.Enums.Services.ServiceType) As Boolean
        Dim serviceUrl As String = BuildServiceURL(autoprovURL, ServiceType, "", "", "")
        Dim statusCode As System.Net.HttpStatusCode = Net.HttpStatusCode.OK
        ' The response text is not examined; success depends only on the status code left in
        ' statusCode after the call.
        Dim responseText As String = HelpersObnorelPublic.HTTP.ReadFromURL(statusCode, serviceUrl, 30)
        Return (statusCode = System.Net.HttpStatusCode.OK)
    End Function

End Class

End Namespace
