' Keeps shared objects in ASP.NET application state under string names so every request reuses
' them. SetApplicationGlobalVariable builds each named value (lists, the license object, config
' settings, query results) under the application lock and returns False when building fails, while
' GetApplicationGlobalVariable reads an entry and builds a value when it is missing. The nested v2
' class decides when a reload is due: ReloadAutoprovAppicationData saves a timestamped interaction
' record per reload type into the config, and v2.SetApplicationGlobalVariable compares that stamp
' with a companion "_TimeStamp" entry and rebuilds the value only when the config is newer.
' SetDbConnectionsII caches the database connection list the same way.
Imports HelpersObnorelPublic
Imports System.Web
Namespace HelpersAutoprov
Public Class Application

    ''' <summary>
    ''' Loads the connection list only when none is cached or forceReset is set; any exception is
    ''' caught and discarded, so the cached list stays as it was.
    ''' </summary>
    Public Shared Sub SetDbConnectionsII(forceReset As Boolean)
        Try
            Dim ctx As HttpContext = HttpContext.Current
            Dim appState As HttpApplicationState = ctx.Application
            If appState("AppDbConnections") Is Nothing Or forceReset Then
                Dim connections As List(Of HelpersObnorelPublic.SQL2.DB_Connection) = AutoprovLibs.v2.Config.GenericConverters.ConvertDbConnections(forceReset)
                ' The list is built before the lock is taken, so only the store itself holds up
                ' other requests.
                appState.Lock()
                appState.Set("AppDbConnections", connections)
                appState.UnLock()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Class v2
        ''' <summary>
        ''' Maps the interaction type to an application variable name; a type without a case leaves
        ''' varName empty and the method does nothing.
        ''' </summary>
        Public Shared Sub SetApplicationGlobalVariable( _
                                        config As AutoprovLibs.v2.Structures.Config, _
                                        interactionType As AutoprovLibs.v2.Structures.Config.Enums.InteractionType, _
                                        forceReload As Boolean)
            Dim varName As String = ""
            Select Case interactionType
                Case AutoprovLibs.v2.Structures.Config.Enums.InteractionType.ReloadLicense : varName = "AppVarName_License"
                Case AutoprovLibs.v2.Structures.Config.Enums.InteractionType.ReloadProfiles : varName = "AppVarName_Profiles"
                Case AutoprovLibs.v2.Structures.Config.Enums.InteractionType.ReloadPollData : varName = "AppVarName_PollData"
                Case AutoprovLibs.v2.Structures.Config.Enums.InteractionType.ReloadBrandParamSalts : varName = "AppVarName_BrandParamSalts"
            End Select
            If varName > "" Then
                Dim reloadValue As Boolean = False
                Dim varNameTimeStamp As String = varName & "_TimeStamp"
                ' Without forceReload, a reload is due only when the config holds a newer
                ' interaction stamp than the one kept in application state.
                If Not forceReload Then
                    Dim varNameTimeStampDate As Date = GetAppVarNameTimeStamp(varNameTimeStamp)
                    Dim createVarFromDbRecord As AutoprovLibs.v2.Structures.Config.Interaction = config.Interactions.Find(Function(x) x.Type = interactionType)
                    ' Example: on first use no stamp exists, GetAppVarNameTimeStamp returns the
                    ' 12/31/1899 sentinel, and with no config record the year test makes
                    ' reloadValue True.
                    If createVarFromDbRecord Is Nothing Then
                        reloadValue = (varNameTimeStampDate.Year = 1899) 'First Time Need to create these variables. Least to pick from db. 
                    Else
                        'If database setting is borigger than the one in config then create from db.
                        reloadValue = (createVarFromDbRecord.TimeStamp > varNameTimeStampDate)
                    End If
                Else
                    reloadValue = True
                End If
                ' Example: a config stamp of 10:05 against a stored stamp of 10:00 makes
                ' reloadValue True; after the reload stores Now, say 10:06, the same record no
                ' longer triggers one.
                If reloadValue Then
                    'This will create a variable. If already exists then update existing one.
                    ' The stamp is written only after a reload that succeeded, so a failed one is
                    ' tried again, and uses Now, the same clock ReloadAutoprovAppicationData writes
                    ' into the config, so the two can be compared.
                    If Application.SetApplicationGlobalVariable(varName, True) Then SetAppVarNameTimeStamp(varNameTimeStamp)
                End If
            End If
        End Sub
        ''' <summary>
        ''' Returns the stored stamp, or the sentinel when the entry is missing or holds something
        ''' other than a Date; in those two cases the sentinel is also written back so later reads
        ''' find a Date.
        ''' </summary>
        Private Shared Function GetAppVarNameTimeStamp(varName As String) As Date
            Dim value As Date = #12/31/1899# 'Invalid Database Datetime (Sql is 1/1/1900)
            Dim appState As HttpApplicationState = HttpContext.Current.Application
            Try
                If appState(varName) Is Nothing Then
                    appState(varName) = value
                Else
                    If TypeOf appState(varName) Is Date Then
                        value = appState(varName)
                    Else
                        appState(varName) = value
                    End If
                End If
            Catch ex As Exception

            End Try
            Return value
        End Function
        Private Shared Sub SetAppVarNameTimeStamp(varName As String)
            Dim appState As HttpApplicationState = HttpContext.Current.Application
            appState(varName) = Now()
        End Sub

        ''' <summary>
        ''' Records a reload request: the service type is mapped to an interaction type, the
        ''' config's record for that type is replaced by one stamped with Now, and the config is
        ''' saved. Returns SaveConfig's result, or False when no interaction record was written.
        ''' </summary>
        Public Shared Function ReloadAutoprovAppicationData(
                                            ServiceType As AutoprovSharedLibs.Enums.Services.ServiceType
                                            ) As Boolean
            Dim conf As AutoprovLibs.v2.Structures.Config = AutoprovLibs.v2.Config.GetConfig(False, Nothing)
            Dim interaction As AutoprovLibs.v2.Structures.Config.Interaction = Nothing
            Dim updateNeeded As Boolean = False

            Dim interactionType As AutoprovLibs.v2.Structures.Config.Enums.InteractionType = AutoprovLibs.v2.Structures.Config.Enums.InteractionType.NotSet
            Select Case ServiceType
                Case = AutoprovSharedLibs.Enums.Services.ServiceType.ReloadLicense : interactionType = AutoprovLibs.v2.Structures.Config.Enums.InteractionType.ReloadLicense
                Case = AutoprovSharedLibs.Enums.Services.ServiceType.ReloadProfiles : interactionType = AutoprovLibs.v2.Structures.Config.Enums.InteractionType.ReloadProfiles
                Case = AutoprovSharedLibs.Enums.Services.ServiceType.ReloadDataPoll : interactionType = AutoprovLibs.v2.Structures.Config.Enums.InteractionType.ReloadPollData
                Case = AutoprovSharedLibs.Enums.Services.ServiceType.ReloadBrandsParamsSalts : interactionType = AutoprovLibs.v2.Structures.Config.Enums.InteractionType.ReloadBrandParamSalts
            End Select
            If interactionType > 0 Then
                interaction = New AutoprovLibs.v2.Structures.Config.Interaction() With {.Type = interactionType, .TimeStamp = Now()}

                ' Removing before adding replaces the record rather than adding a second one, so
                ' the Find in SetApplicationGlobalVariable sees the new stamp.
                Dim existing As AutoprovLibs.v2.Structures.Config.Interaction = conf.Interactions.Find(Function(x) x.Type = interactionType)
                If existing IsNot Nothing Then conf.Interactions.Remove(existing)
                conf.Interactions.Add(interaction)
                updateNeeded = True
            End If

            If updateNeeded Then
                Return AutoprovLibs.v2.Config.SaveConfig(conf)
            End If
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Reads an entry and, when it is missing, builds a value for the known names; unknown names
    ''' return Nothing. The list and token names also get their entry created through
    ''' SetApplicationGlobalVariable, while the other names return the built value without storing
    ''' it.
    ''' </summary>
    Public Shared Function GetApplicationGlobalVariable(varName As String) As Object
        Dim result As Object = HttpContext.Current.Application.Item(varName)
        If result Is Nothing Then
            Select Case varName
                Case = "Application_NinjaToolsHelper"
                    result = New NinjaTools.NinjaComTools
                Case = "AppVarName_License"
                    ' Makes sure the tools helper entry exists before the license object is built.
                    SetApplicationGlobalVariable("Application_NinjaToolsHelper")
                    result = New AutoprovLibs.ServerLicense.Lic(False, True, "")
                Case = "Application_AutoBackup"
                    result = AutoprovLibs.v2.Config.GetConfig(False, Nothing).AutoBackup
                Case = "Application_AutoBackupTimer"
                    result = AutoprovLibs.v2.Config.GetConfig(False, Nothing).AutoBackupTimer
                Case = "Application_PollCounterTimer"
                    result = AutoprovLibs.v2.Config.GetConfig(False, Nothing).PollCounterTimer
                Case = "Application_HTTPIncomingRequests_Polls"
                    SetApplicationGlobalVariable("Application_HTTPIncomingRequests_Polls", True)
                    result = New List(Of AutoprovLibs.v2.Structures.Application.HttpIncomingRequest)
                Case = "Application_HTTPIncomingRequests_QuickValidation"
                    SetApplicationGlobalVariable("Application_HTTPIncomingRequests_QuickValidation", True)
                    result = New List(Of AutoprovLibs.v2.Structures.Application.HttpIncomingRequest)
                Case = "Application_HTTPIncomingRequests_Page"
                    SetApplicationGlobalVariable("Application_HTTPIncomingRequests_Page", True)
                    result = New List(Of AutoprovLibs.v2.Structures.Application.HttpIncomingRequest)
                Case = "Application_TokenList"
                    SetApplicationGlobalVariable("Application_TokenList", True)
                    result = New List(Of AutoprovLibs.v2.Structures.Application.Token)

            End Select

        End If
        Return result
    End Function
    ''' <summary>
    ''' Builds the value only when reloadValue is set or the entry is missing; otherwise the cached
    ''' value is kept. Returns False when building the value failed.
    ''' </summary>
    Public Shared Function SetApplicationGlobalVariable(varName As String, Optional reloadValue As Boolean = False) As Boolean
        Dim app As HttpApplicationState = HttpContext.Current.Application
        Try
            ' Poll data is checked before the reload test: a DataSet with fewer than six tables,
            ' or with any table that has no columns, is cleared so the Is Nothing test below
            ' rebuilds it. Example: a cached set of 5 tables is dropped and GetPollData runs again
            ' even without reloadValue.
            If varName = "AppVarName_PollData" Then
                If app(varName) IsNot Nothing AndAlso TypeOf app(varName) Is DataSet Then
                    Dim ds As DataSet = app(varName)
                    If ds.Tables.Count < 6 Then
                        app(varName) = Nothing
                    Else
                        For Each tbl As DataTable In ds.Tables
                            If tbl.Columns.Count = 0 Then
                                app(varName) = Nothing
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If
            If reloadValue OrElse app(varName) Is Nothing Then
                Dim val As Object = Nothing
                ' The lock is held while the value is built, including the database queries below,
                ' and is released at the end of this block or in the Catch.
                app.Lock()
                Select Case varName
                    Case = "Application_NinjaToolsHelper"
                        val = New NinjaTools.NinjaComTools
                    Case = "Application_HTTPIncomingRequests_Polls"
                        ' val is still Nothing at this point, so each list case stores a new empty
                        ' list and the entries of the old one are dropped.
                        If val Is Nothing Then val = New List(Of AutoprovLibs.v2.Structures.Application.HttpIncomingRequest)
                    Case = "Application_HTTPIncomingRequests_QuickValidation"
                        If val Is Nothing Then val = New List(Of AutoprovLibs.v2.Structures.Application.HttpIncomingRequest)
                    Case = "Application_HTTPIncomingRequests_Page"
                        If val Is Nothing Then val = New List(Of AutoprovLibs.v2.Structures.Application.HttpIncomingRequest)
                    Case = "Application_TokenList"
                        If val Is Nothing Then val = New List(Of AutoprovLibs.v2.Structures.Application.Token)
                    Case = "AppVarName_License"
                        val = New AutoprovLibs.ServerLicense.Lic(False, True, "")
                    Case = "AppAllowCloseDbConnection"
                        val = True

                    Case = "Application_AutoBackup" : val = AutoprovLibs.v2.Config.GetConfig(False, Nothing).AutoBackup
                    Case = "Application_AutoBackupTimer" : val = AutoprovLibs.v2.Config.GetConfig(False, Nothing).AutoBackupTimer
                    Case = "Application_PollCounterTimer" : val = AutoprovLibs.v2.Config.GetConfig(False, Nothing).PollCounterTimer

                    Case = "Application_Context" : val = HttpContext.Current
                    Case = "AppVarName_PollData" : val = Queries.GlobalQueries.GetPollData()
                    Case = "AppVarName_BrandParamSalts" : val = Queries.GlobalQueries.GetBrandsParamSalts()
                    Case = "AppVarName_Profiles" : val = Queries.GlobalQueries.GetAllProfiles()

                End Select
                ' A name with no case stores Nothing.
                app(varName) = val
                app.UnLock()
            End If
        Catch ex As Exception
            ' Errors are logged and not rethrown; the lock is released and the result tells
            ' callers that the value was not refreshed.
            app.UnLock()
            Log.WriteLog("SetApplicationGlobalVariable", String.Format("Application({0}). Error: {1}", varName, ex.Message))
            Return False
        End Try
        Return True
    End Function

End Class
End Namespace
