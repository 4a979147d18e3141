' Synchronises phone-license data between primary and fallback provisioning servers over HTTP
' POST, with matching send and receive methods for full or single-license sync, license removal
' and license reset. Each sender builds a SyncRequest carrying requester and target server GUIDs,
' serializes it with the salt key, posts it to the target's services.aspx page, then deserializes
' the returned SyncResponse and turns it into a SyncResult. Each receiver deserializes the
' incoming bytes with its own salt key and checks target GUID, requester GUID and request type. It
' runs its query or action only when none of those checks added an error. Both servers must use
' the same salt key and serialization flag, or deserialization fails on either side. Failures are
' gathered into Errors lists rather than thrown, and exceptions are written to a timestamped log
' file.
Imports AutoprovLibs
Imports AutoprovLibs.v2.Structures
Imports HelpersObnorelPublic

Namespace HelpersAutoprov

    ''' <summary>
    ''' Groups the logging helper and the phone-license sync operations; all members are Shared, so
    ''' no instance state is kept between calls.
    ''' </summary>
    Public Class dbSync

        ''' <summary>
        ''' Synchronisation between direct autoprov servers.
        ''' </summary>

        Friend Class Log
            ''' <summary>
            ''' Makes a log file containing exception results
            ''' </summary>
            ''' <param name="exep">exception</param>
            Friend Shared Sub WriteSyncErrorLog(ByVal config As v2.Structures.Config, ByVal exep As Exception)
                ' Every caller in this file passes Nothing for config, so this built-in folder is
                ' the one used for all sync error logs written here.
                Dim logFolder As String = "C:\NinjaAutoprovAppData\logs\sync_phone_licenses"
                If config IsNot Nothing Then
                    ' With a config, the folder comes from its PhoneLicences ServerSyncs entry, so
                    ' that entry must exist; Find returns Nothing otherwise and reading
                    ' XmlResultsFolder would throw.
                    logFolder = config.ServerSyncs.Find(Function(x) x.Type = Enums.Sync.ServerSyncType.PhoneLicences).XmlResultsFolder
                End If

                ' The name carries the current time to the second, so two errors logged within the
                ' same second map to the same file name.
                Dim logfile As String = IO.Path.Combine(logFolder, String.Format("sync_error_{0:yyyyMMdd_HHmmss}.log", Now))
                Dim sb As New System.Text.StringBuilder()
                ' Walks the InnerException chain, writing one message line per level with the
                ' outermost first; stack traces and exception types are not recorded.
                While Not exep Is Nothing
                    sb.AppendLine(exep.Message)
                    exep = exep.InnerException
                End While

                ' The folder is created on demand so the first error on a fresh machine can still
                ' be written.
                Dim WorkingDir As New IO.DirectoryInfo(logFolder)
                If Not WorkingDir.Exists Then
                    WorkingDir.Create()
                End If

                ' ex is handed to WriteTextData and not inspected afterwards, so the outcome of
                ' writing the log is not checked here.
                Dim ex As Exception = Nothing
                InOut.WriteTextData(logfile, sb.ToString, ex)
            End Sub

        End Class

        ''' <summary>
        ''' Synchronisation between direct autoprov servers.
        ''' Primary sends phone license changes to fallback.
        ''' </summary>

        Public Class PhoneLicensing
            ''' <summary>
            ''' Check if there is an other server for synchronisation of phone ids
            ''' </summary>
            Public Shared Function HaveSyncServer(ByVal xLicense As ServerLicense.Lic) As Boolean

                ' A fallback server always counts as having a partner; a primary only when
                ' enableFallback is set; any other server type returns False.
                If xLicense.serverType = ServerLicense.Enums.ServerType.Fallback Then
                    Return True
                ElseIf xLicense.serverType = ServerLicense.Enums.ServerType.Primary Then
                    If xLicense.enableFallback Then
                        Return True
                    End If
                End If

                Return False
            End Function

            ''' <summary>
            ''' Request a syncronisation of license records.
            ''' Fallback: sends to primary.
            ''' Primary: sends to all active fallback servers.
            ''' </summary>
            ''' <param name="requestTimeout">timeout in seconds</param>
            ''' <param name="licenseKey">if licenseKey is specified, requestType is ignored.</param>
            Public Shared Function SyncLicenses(ByVal xLicense As ServerLicense.Lic, ByVal config As v2.Structures.Config, ByVal requestTimeout As Integer, ByVal requestType As Enums.Sync.RequestType, ByVal licenseKey As String) As List(Of v2.Structures.Sync.SyncResult)
                ' Callers always get a list, never Nothing; it stays empty when there is nothing
                ' to sync or no enabled primary exists.
                Dim results As New List(Of v2.Structures.Sync.SyncResult)

                ' A primary without a fallback returns before any request is built. Server types
                ' other than Primary or Fallback pass this check but match neither branch below,
                ' so they also get an empty list.
                If xLicense.serverType = ServerLicense.Enums.ServerType.Primary And Not xLicense.enableFallback Then
                    Return results
                End If

                ' get last timestamp
                Dim TimeStamp As Date = New Date(1899, 12, 31)
                ' For a full sync the sent timestamp is the last recorded sync time minus one
                ' background-task interval. Example: TimeStamp 10:30 and BgTaskTimerInMinutes 15
                ' send 10:15, so the receiver's GetLicenses covers everything since 10:15. Without
                ' a PhoneLicences entry the early default date is sent unchanged. A single-license
                ' request keeps that default and relies on licenseKey instead.
                If requestType = Enums.Sync.RequestType.SendLicensesSyncRequest Then
                    Dim Sync As v2.Structures.Config.ServerSync = config.ServerSyncs.Find(Function(x) (x.Type = Enums.Sync.ServerSyncType.PhoneLicences))
                    If Not Sync Is Nothing Then
                        TimeStamp = Sync.TimeStamp.AddMinutes(-Sync.BgTaskTimerInMinutes)    ' worst case scenario: timestamp of last task run as moment of last sync action.
                    End If
                ElseIf requestType = Enums.Sync.RequestType.SendOneLicenseSyncRequest Then
                End If

                Dim result As v2.Structures.Sync.SyncResult
                ' A primary sends exactly one request, to its single configured fallback; a
                ' fallback sends one request per enabled primary.
                If xLicense.serverType = ServerLicense.Enums.ServerType.Primary Then
                    result = SendSyncRequest(config, requestTimeout, xLicense.Licensing.UseInternRequest, xLicense.serverGUID, xLicense.fallbackServerGUID, requestType, TimeStamp, licenseKey, xLicense.saltKey, xLicense.fallbackAutoprovURL)
                    ' SendSyncRequest does not know server descriptions or its own URL, so the
                    ' requester and target details are attached here to tell the caller which pair
                    ' each result belongs to.
                    result.RequesterServer = New v2.Structures.Sync.SyncResult.Server() With {.GUID = xLicense.serverGUID, .URI = xLicense.autoprovURL}
                    result.TargetServer = New v2.Structures.Sync.SyncResult.Server() With {.GUID = xLicense.fallbackServerGUID, .Description = xLicense.fallbackDescription, .URI = xLicense.fallbackAutoprovURL}
                    results.Add(result)
                ElseIf xLicense.serverType = ServerLicense.Enums.ServerType.Fallback Then
                    ' Disabled primaries are skipped; requests run one after another, so total
                    ' time can reach the number of enabled primaries times the timeout.
                    For Each PrimaryServer In xLicense.PrimaryServers.FindAll(Function(x) x.Enabled)
                        result = SendSyncRequest(config, requestTimeout, xLicense.Licensing.UseInternRequest, xLicense.serverGUID, PrimaryServer.ServerGUID, requestType, TimeStamp, licenseKey, xLicense.saltKey, PrimaryServer.AutoprovURL)
                        result.RequesterServer = New v2.Structures.Sync.SyncResult.Server() With {.GUID = xLicense.serverGUID, .URI = xLicense.autoprovURL}
                        result.TargetServer = New v2.Structures.Sync.SyncResult.Server() With {.GUID = PrimaryServer.ServerGUID, .Description = PrimaryServer.Description, .URI = PrimaryServer.AutoprovURL}
                        results.Add(result)
                    Next
                End If

                ' Each entry carries its own Errors list; one failing server does not stop the
                ' requests to the others.
                Return results
            End Function

            ''' <summary>
            ''' Manual sync action
            ''' requestType is ignored if licenseKey is specified.
            ''' On fallback: sends to primary.
            ''' On primary: sends to all active fallback servers.
            ''' </summary>
            ''' <param name="licenseKey">if licenseKey is specified, requestType is ignored.</param>
            Public Shared Function SendSyncRequest(ByVal config As v2.Structures.Config, ByVal requestTimeout As Integer, ByVal licensingUseInternRequest As Boolean, ByVal requestServerGUID As String, ByVal targetServerGUID As String, ByVal requestType As Enums.Sync.RequestType, ByVal timeStamp As Date, ByVal licenseKey As String, ByVal saltKey As String, ByVal targetServerBaseURL As String) As v2.Structures.Sync.SyncResult
                ' Result is returned on every path. Errors accumulate in Result.Errors, and the
                ' counts stay at their defaults unless the remote data was saved.
                Dim Result As New v2.Structures.Sync.SyncResult
                Try
                    ' The receiver checks TargetServer against its own GUID and RequestServer
                    ' against its configured partners, so both GUIDs must match the other server's
                    ' license.
                    Dim _syncRequest As New v2.Structures.Sync.SyncRequest() With {.RequestType = requestType, .TimeStamp = timeStamp,
                                                                                   .LicenseKey = licenseKey, .RequestServer = requestServerGUID, .TargetServer = targetServerGUID}

                    ' serialize to byte array
                    Dim requestByteArray As Byte() = Data.SerializeObject(Of v2.Structures.Sync.SyncRequest)(_syncRequest, True, saltKey)

                    '  send to target autoprov
                    Dim targetURL As String = String.Format("{0}services.aspx?sync_lic", targetServerBaseURL)

                    ' Request
                    Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls11 Or Net.SecurityProtocolType.Tls12
                    ' The page name is appended directly to targetServerBaseURL, so the base must
                    ' already end with a slash. The SecurityProtocol assignment just above changes
                    ' the setting for every ServicePointManager connection in the process, not
                    ' just this request.
                    Dim req As System.Net.WebRequest = System.Net.WebRequest.Create(targetURL)
                    req.Method = "POST"
                    req.ContentType = "application/octet-stream"
                    ' ContentLength must equal the number of bytes written below and must be set
                    ' before GetRequestStream. requestTimeout is in seconds and is multiplied by
                    ' 1000 below; zero or a negative value leaves the WebRequest default in place.
                    req.ContentLength = requestByteArray.Length

                    ' Timeout
                    If requestTimeout > 0 Then req.Timeout = requestTimeout * 1000

                    ' The whole serialized request is written in one call; closing the stream
                    ' completes the body before GetResponse is called.
                    Dim reqDataStream As IO.Stream = req.GetRequestStream()
                    reqDataStream.Write(requestByteArray, 0, requestByteArray.Length)
                    reqDataStream.Flush()
                    reqDataStream.Close()

                    ' This moment becomes the new sync timestamp after a successful full sync. The
                    ' next full sync subtracts one timer interval from it again, which covers
                    ' changes made while the remote side was answering.
                    Dim ResponseDateTime As Date = Now

                    Dim responseBYTE As Byte() = Nothing
                    Dim responseContent As System.Net.WebResponse = Nothing
                    ' Network failures, timeouts and HTTP error statuses are caught here and
                    ' recorded, not rethrown. responseBYTE then stays Nothing, so No_data_received
                    ' is added as well, giving two errors for one failed call.
                    Try
                        ' GET RESPONSE FROM REQUEST
                        responseContent = req.GetResponse()
                    Catch ex As Exception
                        Result.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Exception, ex.Message))
                    End Try

                    If Not responseContent Is Nothing Then
                        ' READ RESPONSE DATA STREAM
                        Dim ReadStream As IO.Stream = responseContent.GetResponseStream()

                        ' READ RESPONSE DATA TO BYTE ARRAY AND CLOSE CONNECTIONS
                        Dim responseReader As IO.BinaryReader = New IO.BinaryReader(ReadStream)
                        ' Reading depends on the remote side declaring Content-Length; an
                        ' undeclared length is reported as -1, ReadBytes rejects it, and the
                        ' exception reaches the outer Catch.
                        Dim readResponseLength As Integer = Convert.ToInt32(responseContent.ContentLength)
                        ' ReadBytes returns fewer bytes if the stream ends early, and truncated
                        ' data then fails to deserialize.
                        responseBYTE = responseReader.ReadBytes(readResponseLength)
                        responseReader.Close()
                        ReadStream.Close()
                        responseContent.Close()
                    End If

                    ' A response with no body is treated the same as no response at all.
                    If Not responseBYTE Is Nothing AndAlso responseBYTE.Length > 0 Then

                        ' Uses the same flag and saltKey that serialized the request;
                        ' StreamSyncResponse on the other side serializes with matching settings,
                        ' so both servers need the same salt key.
                        Dim syncResponse As v2.Structures.Sync.SyncResponse = Data.DeserializeObject(Of v2.Structures.Sync.SyncResponse)(responseBYTE, True, saltKey)
                        If syncResponse Is Nothing Then
                            Result.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Sync_response_is_null, ""))
                        Else
                            ' Remote errors replace the local list as a whole, and nothing is
                            ' saved and no timestamp is changed when the remote side reported any
                            ' error.
                            If syncResponse.Errors.Count > 0 Then
                                Result.Errors = syncResponse.Errors
                            Else
                                ' All four Queries.Sync calls below share countUpdateErrors, so it
                                ' ends up as the total failure count across codes, params, phone
                                ' IDs and deletes. Records are saved in that order, and deletions
                                ' are applied last.
                                Dim countUpdateErrors As Integer = 0
                                Dim countLicenseCodes As Integer = 0
                                Dim countLicenseCodesParams As Integer = 0
                                Dim countLicenseCodesPhoneIDs As Integer = 0
                                Dim countLicenseCodesLogs As Integer = 0
                                Dim countLicenseCodesPhoneIDsDeletes As Integer = 0
                                Dim countUpdatePhoneNumbers As Integer = 0
                                Dim countUpdatePhoneProvisionings As Integer = 0

                                ' update LicenseCodes
                                Queries.Sync.SaveLicenseCodes(licensingUseInternRequest, syncResponse.LicenseCodes, countUpdateErrors, Nothing, countLicenseCodes)

                                ' update LicenseCodesParams
                                Queries.Sync.SaveLicenseCodesParams(syncResponse.LicenseCodesParams, countUpdateErrors, Nothing, countLicenseCodesParams)

                                ' update LicenseCodesPhoneIDs
                                Queries.Sync.SaveLicenseCodesPhoneIDs(syncResponse.LicenseCodesPhoneIDs, countUpdateErrors, Nothing, countLicenseCodesPhoneIDs)

                                ' process phoneIdsDeletes
                                Queries.Sync.DeletePhoneIDs(syncResponse.PhoneIdsDeletes, countUpdateErrors, countLicenseCodesPhoneIDsDeletes)

                                ' The counters are copied into Result only after all saves have
                                ' run, so a partial failure still reports how many records of each
                                ' kind went through.
                                Result.CountLicenseCodes = countLicenseCodes
                                Result.CountLicenseCodesParams = countLicenseCodesParams
                                Result.CountLicenseCodesPhoneIDs = countLicenseCodesPhoneIDs
                                Result.CountLicenseCodesLogs = countLicenseCodesLogs
                                Result.CountLicenseCodesPhoneIDsDeletes = countLicenseCodesPhoneIDsDeletes
                                Result.CountUpdateErrors = countUpdateErrors

                                ' update sync time stamp
                                If String.IsNullOrEmpty(licenseKey) Then
                                    ' Only a full sync (no licenseKey) moves the timestamp; a
                                    ' single-license sync leaves it, so the next full sync still
                                    ' covers the whole interval since the last one.
                                    Dim Sync As v2.Structures.Config.ServerSync = config.ServerSyncs.Find(Function(x) (x.Type = Enums.Sync.ServerSyncType.PhoneLicences))
                                    If Sync Is Nothing Then
                                        Result.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Could_not_find_server_sync_type_phone_licences, ""))
                                    Else
                                        ' The shared config object is changed before saving;
                                        ' SaveConfig's result decides whether TimeStampUpdatedTo
                                        ' is filled or an error is recorded.
                                        Sync.TimeStamp = ResponseDateTime
                                        If v2.Config.SaveConfig(config) Then
                                            Result.TimeStampUpdatedTo = ResponseDateTime
                                        Else
                                            Result.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Could_not_update_sync_time_stamp, ""))
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Else
                        Result.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.No_data_received, ""))
                    End If

                Catch ex As Exception
                    ' Any other exception, such as a serialization or stream failure, is logged to
                    ' the default folder and returned as an Exception error instead of being
                    ' thrown.
                    Log.WriteSyncErrorLog(Nothing, ex)
                    Result.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Exception, ex.Message))
                End Try

                Return Result
            End Function

            ''' <summary>
            ''' Receive a syncronisation request to be executed on this server.
            ''' requestType is ignored if licenseKey is specified.
            ''' </summary>
            Public Shared Function ReceiveSyncRequest(ByVal xlicense As ServerLicense.Lic, ByVal inputStream As IO.Stream, ByVal contentLength As Integer) As v2.Structures.Sync.SyncResponse
                ' Response is returned on every path; when checks fail, its Errors list tells the
                ' requester why no data came back.
                Dim Response As New v2.Structures.Sync.SyncResponse
                Try
                    If xlicense Is Nothing Then
                        Response.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Server_license_could_not_be_loaded, ""))
                        Return Response
                    End If

                    ' Only an exact zero length is rejected here; any other value is passed on to
                    ' StreamToByteArray.
                    If contentLength = 0 Then
                        Response.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Empty_input_stream_incomming, ""))
                        Return Response
                    End If

                    Dim dataBuffer As Byte() = InOut.StreamToByteArray(inputStream, contentLength)
                    If dataBuffer Is Nothing OrElse dataBuffer.Length = 0 Then
                        Response.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Empty_data_buffer_in_incoming_stream, ""))
                        Return Response
                    End If

                    Try

                        ' Set before deserializing so error responses still name this server.
                        ' Response is replaced wholesale by GetLicenses below, and this code does
                        ' not copy the value into the new object.
                        Response.ResponseServer = xlicense.serverGUID

                        ' Deserializes with this server's own salt key. A different key or corrupt
                        ' data throws, and the inner Catch turns that into
                        ' Could_not_convert_incoming_data_to_SyncRequest_object.
                        Dim SyncRequest As v2.Structures.Sync.SyncRequest = Data.DeserializeObject(Of v2.Structures.Sync.SyncRequest)(dataBuffer, True, xlicense.saltKey)

                        ' compare requestserver to target server
                        If SyncRequest.TargetServer <> xlicense.serverGUID Then Response.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Target_server_does_not_match, ""))

                        ' compare requestserver to primary server
                        If xlicense.serverType = ServerLicense.Enums.ServerType.Primary Then
                            ' A primary accepts sync requests only from the fallback GUID in its
                            ' own license.
                            If SyncRequest.RequestServer <> xlicense.fallbackServerGUID Then Response.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Request_server_does_not_match, ""))
                        ElseIf xlicense.serverType = ServerLicense.Enums.ServerType.Fallback Then
                            ' A fallback accepts any primary in its list; Find does not look at
                            ' the Enabled flag here, unlike the sender side.
                            Dim SyncServer As ServerLicense.LicPrimaryServer = xlicense.PrimaryServers.Find(Function(x) x.ServerGUID = SyncRequest.RequestServer)
                            If SyncServer Is Nothing Then Response.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Request_server_does_not_match, ""))
                        End If

                        ' empty request types not allowed
                        If SyncRequest.RequestType <> Enums.Sync.RequestType.SendLicensesSyncRequest And SyncRequest.RequestType <> Enums.Sync.RequestType.SendOneLicenseSyncRequest Then Response.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Wrong_request_type, ""))

                        ' All checks run before this point, so one response can carry several
                        ' errors. For example, a wrong target and an unknown request type give two
                        ' entries, and no query runs.
                        If Response.Errors.Count = 0 Then

                            If SyncRequest.RequestType = Enums.Sync.RequestType.SendLicensesSyncRequest Then
                                ' A full sync returns records changed since the sent timestamp; a
                                ' single-license request is looked up by LicenseKey alone.
                                Response = Queries.Sync.GetLicenses(SyncRequest.TimeStamp)
                            ElseIf SyncRequest.RequestType = Enums.Sync.RequestType.SendOneLicenseSyncRequest Then
                                Response = Queries.Sync.GetLicenses(SyncRequest.LicenseKey)
                            End If

                        End If

                    Catch ex As Exception
                        Log.WriteSyncErrorLog(Nothing, ex)
                        Response.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Could_not_convert_incoming_data_to_SyncRequest_object, ""))
                    End Try

                Catch ex As Exception
                    ' An exception outside the inner block, for example while reading the input
                    ' stream, is logged, and Response is returned without an error entry for it.
                    Log.WriteSyncErrorLog(Nothing, ex)
                End Try

                Return Response
            End Function

            ''' <summary>
            ''' Serializes with the same flag and saltKey that the senders use to deserialize, and
            ''' writes the bytes to the current HTTP response as an attachment named data.bin.
            ''' </summary>
            Public Shared Sub StreamSyncResponse(ByVal syncResponse As v2.Structures.Sync.SyncResponse, ByVal saltKey As String)
                Dim responseBYTE As Byte() = Data.SerializeObject(Of v2.Structures.Sync.SyncResponse)(syncResponse, True, saltKey)
                HTTP.ResponseBYTE(responseBYTE, "data.bin", HTTP.ResponseType.Attachment, Nothing)
            End Sub

            ''' <summary>
            ''' Send request to remove a license on fallback server.
            ''' </summary>
            Public Shared Function SendLicenseRemovalToFallback(ByVal requestTimeout As Integer, ByVal requestServerGUID As String, ByVal targetServerGUID As String, ByVal licenseGUID As String, ByVal licenseKey As String, ByVal saltKey As String, ByVal targetServerBaseURL As String) As v2.Structures.Sync.SyncResult
                ' Uses the same transport steps as SendSyncRequest, but sends a removal request
                ' with LicenseGUID and no timestamp. It saves nothing locally: an empty Errors
                ' list in the returned result means the target accepted the removal.
                Dim Result As New v2.Structures.Sync.SyncResult
                Try
                    Dim _syncRequest As New v2.Structures.Sync.SyncRequest() With {.RequestType = Enums.Sync.RequestType.SendLicenseRemovalRequest,
                                                                                   .LicenseKey = licenseKey, .LicenseGUID = licenseGUID, .RequestServer = requestServerGUID, .TargetServer = targetServerGUID}

                    ' serialize to byte array
                    Dim requestByteArray As Byte() = Data.SerializeObject(Of v2.Structures.Sync.SyncRequest)(_syncRequest, True, saltKey)

                    '  send to target autoprov
                    Dim targetURL As String = String.Format("{0}services.aspx?license_removal", targetServerBaseURL)

                    ' Applies process-wide, as in SendSyncRequest.
                    Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls11 Or Net.SecurityProtocolType.Tls12

                    ' Request
                    Dim req As System.Net.WebRequest = System.Net.WebRequest.Create(targetURL)
                    req.Method = "POST"
                    req.ContentType = "application/octet-stream"
                    req.ContentLength = requestByteArray.Length

                    ' Timeout
                    If requestTimeout > 0 Then req.Timeout = requestTimeout * 1000

                    Dim reqDataStream As IO.Stream = req.GetRequestStream()
                    reqDataStream.Write(requestByteArray, 0, requestByteArray.Length)
                    reqDataStream.Flush()
                    reqDataStream.Close()

                    ' Captured as in SendSyncRequest; this method does not store a timestamp
                    ' afterwards.
                    Dim ResponseDateTime As Date = Now

                    Dim responseBYTE As Byte() = Nothing
                    Dim responseContent As System.Net.WebResponse = Nothing
                    Try
                        ' GET RESPONSE FROM REQUEST
                        responseContent = req.GetResponse()
                    Catch ex As Exception
                        Result.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Exception, ex.Message))
                    End Try

                    ' The response is read exactly as in SendSyncRequest and needs a declared
                    ' Content-Length in the same way.
                    If Not responseContent Is Nothing Then
                        ' READ RESPONSE DATA STREAM
                        Dim ReadStream As IO.Stream = responseContent.GetResponseStream()

                        ' READ RESPONSE DATA TO BYTE ARRAY AND CLOSE CONNECTIONS
                        Dim responseReader As IO.BinaryReader = New IO.BinaryReader(ReadStream)
                        Dim readResponseLength As Integer = Convert.ToInt32(responseContent.ContentLength)
                        responseBYTE = responseReader.ReadBytes(readResponseLength)
                        responseReader.Close()
                        ReadStream.Close()
                        responseContent.Close()
                    End If

                    If Not responseBYTE Is Nothing AndAlso responseBYTE.Length > 0 Then

                        ' Only the remote Errors matter here; the receiving method returns no
                        ' license data.
                        Dim syncResponse As v2.Structures.Sync.SyncResponse = Data.DeserializeObject(Of v2.Structures.Sync.SyncResponse)(responseBYTE, True, saltKey)
                        If syncResponse Is Nothing Then
                            Result.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Sync_response_is_null, ""))
                        Else
                            ' Remote errors replace the local list; when there are none, the
                            ' result stays empty, which means success.
                            If syncResponse.Errors.Count > 0 Then
                                Result.Errors = syncResponse.Errors
                            Else
                            End If
                        End If
                    Else
                        Result.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.No_data_received, ""))
                    End If

                Catch ex As Exception
                    Log.WriteSyncErrorLog(Nothing, ex)
                    Result.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Exception, ex.Message))
                End Try

                Return Result

            End Function

            ''' <summary>
            ''' Receive a Send request to remove phone license on primary server
            ''' </summary>
            Public Shared Function ReceiveLicenseRemovalFromPrimary(ByVal xlicense As ServerLicense.Lic, ByVal inputStream As IO.Stream, ByVal contentLength As Integer) As v2.Structures.Sync.SyncResponse
                ' Only non-primary servers accept removals. The requester must be one of this
                ' server's listed primaries, and the request type must be a removal.
                Dim Response As New v2.Structures.Sync.SyncResponse
                Try
                    If xlicense Is Nothing Then
                        Response.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Server_license_could_not_be_loaded, ""))
                        Return Response
                    End If

                    If contentLength = 0 Then
                        Response.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Empty_input_stream_incomming, ""))
                        Return Response
                    End If

                    Dim dataBuffer As Byte() = InOut.StreamToByteArray(inputStream, contentLength)
                    If dataBuffer Is Nothing OrElse dataBuffer.Length = 0 Then
                        Response.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Empty_data_buffer_in_incoming_stream, ""))
                        Return Response
                    End If

                    Try

                        Response.ResponseServer = xlicense.serverGUID

                        Dim SyncRequest As v2.Structures.Sync.SyncRequest = Data.DeserializeObject(Of v2.Structures.Sync.SyncRequest)(dataBuffer, True, xlicense.saltKey)

                        ' compare requestserver to target server
                        If SyncRequest.TargetServer <> xlicense.serverGUID Then Response.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Target_server_does_not_match, ""))

                        ' compare requestserver to primary server
                        If xlicense.serverType = ServerLicense.Enums.ServerType.Primary Then
                            ' A primary rejects every removal request, whoever sent it.
                            Response.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.License_removal_request_not_allowd_on_primary_server, ""))
                        Else
                            ' Any server type other than Primary is checked against its
                            ' PrimaryServers list, enabled or not.
                            Dim SyncServer As ServerLicense.LicPrimaryServer = xlicense.PrimaryServers.Find(Function(x) x.ServerGUID = SyncRequest.RequestServer)
                            If SyncServer Is Nothing Then Response.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Request_server_does_not_match, ""))
                        End If

                        ' empty request types not allowed
                        If SyncRequest.RequestType <> Enums.Sync.RequestType.SendLicenseRemovalRequest Then Response.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Wrong_request_type, ""))

                        ' remove
                        If Response.Errors.Count = 0 Then
                            ' Runs only when every check above passed; the license is identified
                            ' by both LicenseGUID and LicenseKey from the request.
                            v2017.Queries.PhoneLicensing.SUPERADMIN_RemoveLicense(xlicense, SyncRequest.LicenseGUID, SyncRequest.LicenseKey, False)
                        End If

                    Catch ex As Exception
                        ' Any exception in this block, including one raised by the removal itself,
                        ' is reported as a conversion error; unlike ReceiveSyncRequest, it is not
                        ' written to the log.
                        Response.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Could_not_convert_incoming_data_to_SyncRequest_object, ""))
                    End Try

                Catch ex As Exception
                    ' Exceptions outside the inner block are only logged; Response goes back with
                    ' whatever errors it already holds.
                    Log.WriteSyncErrorLog(Nothing, ex)
                End Try

                Return Response
            End Function

            ''' <summary>
            ''' Send request to reset phone license on fallback server.
            ''' </summary>
            Public Shared Function SendLicenseReset(ByVal requestTimeout As Integer, ByVal requestServerGUID As String, ByVal targetServerGUID As String, ByVal schemeGUID As String, ByVal licenseKey As String, ByVal saltKey As String, ByVal targetServerBaseURL As String) As v2.Structures.Sync.SyncResult
                ' Same transport as SendLicenseRemovalToFallback, but it carries SchemeGUID
                ' instead of LicenseGUID and posts to the license_reset page. An empty Errors list
                ' means the target performed the reset.
                Dim Result As New v2.Structures.Sync.SyncResult
                Try
                    Dim _syncRequest As New v2.Structures.Sync.SyncRequest() With {.RequestType = Enums.Sync.RequestType.SendLicenseResetRequest, .LicenseKey = licenseKey, .SchemeGUID = schemeGUID, .RequestServer = requestServerGUID, .TargetServer = targetServerGUID}

                    ' serialize to byte array
                    Dim requestByteArray As Byte() = Data.SerializeObject(Of v2.Structures.Sync.SyncRequest)(_syncRequest, True, saltKey)

                    '  send to target autoprov
                    Dim targetURL As String = String.Format("{0}services.aspx?license_reset", targetServerBaseURL)

                    ' Applies process-wide, as in the other senders.
                    Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls11 Or Net.SecurityProtocolType.Tls12

                    ' Request
                    Dim req As System.Net.WebRequest = System.Net.WebRequest.Create(targetURL)
                    req.Method = "POST"
                    req.ContentType = "application/octet-stream"
                    req.ContentLength = requestByteArray.Length

                    ' Timeout
                    If requestTimeout > 0 Then req.Timeout = requestTimeout * 1000

                    Dim reqDataStream As IO.Stream = req.GetRequestStream()
                    reqDataStream.Write(requestByteArray, 0, requestByteArray.Length)
                    reqDataStream.Flush()
                    reqDataStream.Close()

                    ' Captured but not used further in this method.
                    Dim respDate As Date = Now

                    Dim responseBYTE As Byte() = Nothing
                    Dim responseContent As System.Net.WebResponse = Nothing
                    Try
                        ' GET RESPONSE FROM REQUEST
                        responseContent = req.GetResponse()
                    Catch ex As Exception
                        Result.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Exception, ex.Message))
                    End Try

                    ' Reading here also relies on a declared Content-Length.
                    If Not responseContent Is Nothing Then

                        ' READ RESPONSE DATA STREAM
                        Dim ReadStream As IO.Stream = responseContent.GetResponseStream()

                        ' READ RESPONSE DATA TO BYTE ARRAY AND CLOSE CONNECTIONS
                        Dim responseReader As IO.BinaryReader = New IO.BinaryReader(ReadStream)
                        Dim readResponseLength As Integer = Convert.ToInt32(responseContent.ContentLength)
                        responseBYTE = responseReader.ReadBytes(readResponseLength)
                        responseReader.Close()
                        ReadStream.Close()
                        responseContent.Close()
                    End If

                    If Not responseBYTE Is Nothing AndAlso responseBYTE.Length > 0 Then

                        ' Uses the same flag and saltKey as the request, matching
                        ' StreamSyncResponse on the receiver.
                        Dim syncResponse As v2.Structures.Sync.SyncResponse = Data.DeserializeObject(Of v2.Structures.Sync.SyncResponse)(responseBYTE, True, saltKey)
                        If syncResponse Is Nothing Then
                            Result.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Sync_response_is_null, ""))
                        Else
                            ' Remote errors replace local ones; no remote errors leaves Errors
                            ' empty, which means success.
                            If syncResponse.Errors.Count > 0 Then
                                Result.Errors = syncResponse.Errors
                            Else
                            End If
                        End If
                    Else
                        Result.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.No_data_received, ""))
                    End If

                Catch ex As Exception
                    Log.WriteSyncErrorLog(Nothing, ex)
                    Result.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Exception, ex.Message))
                End Try

                Return Result

            End Function

            ''' <summary>
            ''' Receive request to reset phone licenses on fallback server.
            ''' </summary>
            Public Shared Function ReceiveLicenseReset(ByVal xlicense As ServerLicense.Lic, ByVal inputStream As IO.Stream, ByVal contentLength As Integer) As v2.Structures.Sync.SyncResponse
                ' Both roles accept resets. A primary accepts only when enableFallback is set and
                ' the requester is its fallback; other server types accept any listed primary. The
                ' request's SchemeGUID must also equal one fixed value.
                Dim Response As New v2.Structures.Sync.SyncResponse
                Try
                    If xlicense Is Nothing Then
                        Response.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Server_license_could_not_be_loaded, ""))
                        Return Response
                    End If

                    If contentLength = 0 Then
                        Response.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Empty_input_stream_incomming, ""))
                        Return Response
                    End If

                    Dim dataBuffer As Byte() = InOut.StreamToByteArray(inputStream, contentLength)
                    If dataBuffer Is Nothing OrElse dataBuffer.Length = 0 Then
                        Response.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Empty_data_buffer_in_incoming_stream, ""))
                        Return Response
                    End If

                    Try

                        Response.ResponseServer = xlicense.serverGUID

                        ' After deserializing, the SchemeGUID comparison against the fixed value
                        ' comes first; a mismatch adds Request_type_not_allowed_for_this_scheme
                        ' but the other checks still run.
                        Dim SyncRequest As v2.Structures.Sync.SyncRequest = Data.DeserializeObject(Of v2.Structures.Sync.SyncRequest)(dataBuffer, True, xlicense.saltKey)

                        ' compare schemeGUID
                        If SyncRequest.SchemeGUID <> "6c5b17d5f660462cad2226eafe9c27c1" Then Response.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Request_type_not_allowed_for_this_scheme, ""))

                        ' compare requestserver to target server
                        If SyncRequest.TargetServer <> xlicense.serverGUID Then Response.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Target_server_does_not_match, ""))

                        ' compare requestserver to primary server
                        If xlicense.serverType = ServerLicense.Enums.ServerType.Primary Then
                            ' A primary without a fallback rejects every reset request with
                            ' Request_server_does_not_match.
                            If xlicense.enableFallback Then
                                If xlicense.fallbackServerGUID <> SyncRequest.RequestServer Then Response.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Request_server_does_not_match, ""))
                            Else
                                Response.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Request_server_does_not_match, ""))
                            End If
                        Else
                            ' Non-primary servers look up the requester among all listed
                            ' primaries, ignoring the Enabled flag.
                            Dim SyncServer As ServerLicense.LicPrimaryServer = xlicense.PrimaryServers.Find(Function(x) x.ServerGUID = SyncRequest.RequestServer)
                            If SyncServer Is Nothing Then Response.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Request_server_does_not_match, ""))
                        End If

                        ' empty request types not allowed
                        If SyncRequest.RequestType <> Enums.Sync.RequestType.SendLicenseResetRequest Then Response.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Wrong_request_type, ""))

                        ' reset
                        If Response.Errors.Count = 0 Then
                            ' Runs only when no check added an error; the scheme GUID passed on is
                            ' the one that matched the fixed value.
                            v2017.Queries.PhoneLicensing.ResetLicense(xlicense, SyncRequest.SchemeGUID, SyncRequest.LicenseKey)
                        End If

                    Catch ex As Exception
                        ' Failures in deserializing or in ResetLicense itself both come back as
                        ' this conversion error and are not logged.
                        Response.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Could_not_convert_incoming_data_to_SyncRequest_object, ""))
                    End Try

                Catch ex As Exception
                    ' Outer failures are only logged, and Response returns with the errors
                    ' gathered so far.
                    Log.WriteSyncErrorLog(Nothing, ex)
                End Try

                Return Response
            End Function

        End Class
    End Class

End Namespace
