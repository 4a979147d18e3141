Imports HelpersObnorelPublic

Namespace AutoprovLibs.v2
Public Class Queries

    Public Class Params

        ''' <summary>
        ''' The params text of the first active, not deleted ninja_params row of the scheme with the
        ''' given paramsType and messageType, or "" when there is none. ninja_params has no group
        ''' column, so groupGUID (callers pass "") does not filter; group params come from
        ''' GetGroupParams.
        ''' </summary>
        Public Shared Function GetParams(schemeGUID As String, groupGUID As String, paramsType As HelpersAutoprov.AutoprovConsts.ParamsTypes, messageType As HelpersAutoprov.AutoprovConsts.MessageTypes) As String
            Dim table As String = HelpersAutoprov.DB.GetTableName(HelpersAutoprov.AutoprovConsts.dbTables.ninja_params)
            Dim dt As DataTable = SQL2.GetDataTable(String.Format("SELECT params FROM `{0}` WHERE SchemeGUID=@p0 AND paramsType=@p1 AND messageType=@p2 AND active=1 AND Deleted=0", table),
                                                    {schemeGUID, CInt(paramsType), CInt(messageType)})
            If dt.Rows.Count > 0 Then Return Convert.ToString(dt.Rows(0)("params"))
            Return ""
        End Function

        ''' <summary>
        ''' The params text of the active, not deleted group (ninja_groups.params), or "".
        ''' </summary>
        Public Shared Function GetGroupParams(groupGUID As String) As String
            Dim table As String = HelpersAutoprov.DB.GetTableName(HelpersAutoprov.AutoprovConsts.dbTables.ninja_groups)
            Dim dr As DataRow = SQL2.SELECT_ROW_FROM_TABLE(table, groupGUID, "GUID", "params, active, Deleted")
            If dr Is Nothing OrElse Convert.ToInt32(dr("active")) <> 1 OrElse Convert.ToInt32(dr("Deleted")) <> 0 Then Return ""
            Return Convert.ToString(dr("params"))
        End Function

    End Class

    Public Class [Global]

        ''' <summary>
        ''' Inserts or updates the global_ip_restrictions row with this GUID. changedBy goes into
        ''' LastChangeBy, and into CreatedBy as well when the row is new.
        ''' </summary>
        Public Shared Function Save_Global_IP_Restriction(guid As String, description As String, ipAddresses As String, validUntil As Date, changedBy As String) As Boolean
            Dim table As String = HelpersAutoprov.DB.GetTableName(HelpersAutoprov.AutoprovConsts.dbTables.global_ip_restrictions)
            Dim fields As New List(Of SQL2.FieldValue)
            fields.Add(New SQL2.FieldValue("Description", description))
            fields.Add(New SQL2.FieldValue("IPAddresses", ipAddresses))
            fields.Add(New SQL2.FieldValue("ValidUntil", validUntil))
            fields.Add(New SQL2.FieldValue("LastChangeBy", changedBy))
            If SQL2.SELECT_ROW_FROM_TABLE(table, guid, "GUID", "GUID") Is Nothing Then fields.Add(New SQL2.FieldValue("CreatedBy", changedBy))
            Return SQL2.SaveRow(table, fields, "GUID", guid, True)
        End Function

    End Class

End Class
End Namespace
