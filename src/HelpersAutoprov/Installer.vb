' Creates IIS application pools and binds virtual directories to them through metabase entries
' reached with DirectoryServices. CreateApplicationPool accepts only an AppPools node path, asks
' AppPoolExists whether a child of that name is already there, and adds an IIsApplicationPool
' child only when it is absent. AssignVDirToAppPool accepts only an entry whose schema class ends
' in VirtualDir, makes it an application in the named pool and sets its isolation mode. Both
' methods wrap every exception, including their own validation errors, in a plain Exception whose
' message embeds the inner message.
Imports System.Web
Imports System.DirectoryServices
Namespace HelpersAutoprov
Public Class Installer

    Public Shared Sub CreateApplicationPool(ByVal strMetabasePath As String, ByVal strAppPoolName As String)
        Try
            ' The path must end exactly with "/W3SVC/AppPools", so a trailing slash or a deeper
            ' child path is rejected.
            If strMetabasePath.EndsWith("/W3SVC/AppPools") Then
                Dim blnAppPoolExists As Boolean = AppPoolExists(strMetabasePath, strAppPoolName)
                If Not (blnAppPoolExists) Then
                    Dim deContainer As DirectoryEntry
                    Dim rootDE As New DirectoryEntry(strMetabasePath)

                    ' Nothing is written to the metabase until CommitChanges runs on the new
                    ' child.
                    deContainer = rootDE.Children.Add(strAppPoolName, "IIsApplicationPool")
                    deContainer.CommitChanges()
                End If
            Else
                Throw New Exception("Application pools can only be created in the */W3SVC/AppPools node.")
            End If
        Catch CreateAppPoolException As Exception
            ' Callers get a new generic Exception carrying only the inner message text, not the
            ' inner exception object.
            Throw New Exception("Failed in CreateAppPool with the following exception: " & CreateAppPoolException.Message)
        End Try
    End Sub

    Public Shared Sub AssignVDirToAppPool(ByVal strMetabasePath As String, ByVal strAppPoolName As String)
        Try
            Dim desParentObject As New DirectoryEntry(strMetabasePath)
            ' EndsWith lets any schema class name ending in VirtualDir pass the check.
            Dim strSchemaName As String = desParentObject.SchemaClassName.ToString
            If strSchemaName.EndsWith("VirtualDir") Then
                Dim params() As Object
                ' ReDim to upper bound 2 gives the three arguments AppCreate3 expects: application
                ' mode, pool name and whether to create the pool if it is missing.
                ReDim params(2)
                params(0) = 0
                params(1) = strAppPoolName
                params(2) = True
                desParentObject.Invoke("AppCreate3", params)
                ' Isolation mode 2 is the pooled mode, which is the one used with application
                ' pools.
                desParentObject.Properties("AppIsolated")(0) = "2"
                desParentObject.CommitChanges()
            Else
                Throw New Exception("Only virtual directories can be assigned to application pools")
            End If
        Catch AssignVDirToAppPoolException As Exception
            Throw New Exception("Failed in AssignVDirToAppPool with the following exception: " & AssignVDirToAppPoolException.Message)
        End Try
    End Sub

    Private Shared Function AppPoolExists(ByVal strMetabasePath As String, ByVal strAppPoolName As String) As Boolean
        ' The pool path is the container path plus the name, e.g. ".../W3SVC/AppPools" and "Pool1"
        ' give ".../W3SVC/AppPools/Pool1".
        strMetabasePath = strMetabasePath & "/" & strAppPoolName
        AppPoolExists = False
        If DirectoryEntry.Exists(strMetabasePath) Then
            AppPoolExists = True
        End If
    End Function

End Class
End Namespace
