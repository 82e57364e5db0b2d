' Reads and writes workflow records in an Oracle database through the shared objDataObject: it
' closes pending notifications, logs state transitions, resolves link IDs, mapping IDs and
' Silverlight URLs, decides whether a notification is still open or answered, stores and reads
' workflow messages, moves clause and condition rows out of temp tables, and lists visited and
' completed states. Each string value placed in SQL has its single quotes doubled, so it stays
' inside its literal. State names are turned into state IDs by subqueries on
' CONFSYS.WORKFLOW_STATE_MASTER. The two update subs and cfGetWorkFlowMessage rethrow errors; most
' lookup functions instead swallow them and return False or "".
#Region " Imports "
Imports System.Web
Imports System.Data.OracleClient
Imports com.DorrerioLogger
Imports com.dorreRio.iFrameWork
#End Region
Partial Public Class DataAccessClass

#Region "function Definitions"
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Function           :   csUpdateNotificationStatus()                          '
    'Description        :   UpdateNotificationStatus                      '
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Sub csUpdateNotificationStatus(ByVal strLVWORKFLOW_ID As String, ByVal strLVUserID As String, ByVal strLVState As String, Optional ByVal numLVInsertTransID As Decimal = 0)
        ' Closes the pending notifications for one workflow GUID at one state. It first counts
        ' them and only issues the UPDATE when that count is above zero, so a zero count leaves
        ' the table untouched.
        Dim strLVQuery, strCntQuery As String
        Dim drLVReader As DataRow
        Try
            ' The state is passed by name and resolved to TXT_STATE_ID inside the SQL. A name with
            ' no match makes the subquery NULL, so no rows match.
            strCntQuery = "SELECT count(1) FROM INS.WORKFLOW_NOTIFICATION_TRANS WHERE TXT_WORKFLOW_GUID='" & Replace(strLVWORKFLOW_ID, "'", "''") & _
                          "' AND TXT_NOTIFI_STATUS='PENDING' AND TXT_STATE_ID = (select txt_state_id from confsys.workflow_state_master where TXT_STATE_NAME='" & _
                          Replace(strLVState, "'", "''") & "')"
            ' The first column of the returned row holds the COUNT(1) value.
            drLVReader = objDataObject.getSQLDataRow(strCntQuery)
            If Not IsNothing(drLVReader) Then
                If drLVReader(0) > 0 Then
                    ' Once one pending row exists, every pending row for this workflow and state
                    ' is set to DONE with the given transaction ID.
                    strLVQuery = "UPDATE ins.workflow_notification_trans SET txt_notifi_status='DONE',NUM_MODIFY_TRANS_ID=" & numLVInsertTransID & ", DAT_MODIFY_DATE=TO_DATE(TO_CHAR(SYSDATE, 'dd/mm/yyyy hh:mi:ss am'),'dd/mm/yyyy hh:mi:ss am') WHERE TXT_WORKFLOW_GUID='" & _
                                  Replace(strLVWORKFLOW_ID, "'", "''") & "' AND TXT_NOTIFI_STATUS='PENDING' AND TXT_STATE_ID = (select txt_state_id from confsys.workflow_state_master where TXT_STATE_NAME='" & _
                                  Replace(strLVState, "'", "''") & "')"

                    ' DAT_MODIFY_DATE comes from the database clock (SYSDATE), formatted and
                    ' parsed back at whole-second precision.
                    objDataObject.ExecuteSQL(strLVQuery)
                End If
            End If
        Catch ex As Exception
            ' Errors go back to the caller, so a failed close is not silently ignored.
            Throw ex
        Finally

        End Try

    End Sub

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Function           :   csUpdateWFTransLog()                          '
    'Description        :   csUpdateWFTransLog                      '
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Sub csUpdateWFTransLog(ByVal strLVWORKFLOW_GUID As String, _
                                    ByVal strLVUserID As String, _
                                    ByVal strLVStateName As String, _
                                    ByVal strAssemblyVersion As String, _
                                    ByVal strAssemblyManifestVersion As String, _
                                    ByVal dtAssemblyDate As String, _
                                    Optional ByVal numLVInsertTransID As Decimal = 0, _
                                     Optional ByVal strProcessName As String = "", _
                                      Optional ByVal strLOBName As String = "", _
                                       Optional ByVal strGrpName As String = "")

        ' Appends one row to ins.workflow_trans_log for a workflow transaction. The state is
        ' looked up by name in a subquery, so an unknown name stores a NULL TXT_STATE_ID. Optional
        ' values left at "" are inserted as empty literals, which Oracle stores as NULL.
        Dim strLVQuery As String
        Try
            ' The parameter order differs from the column order: strLOBName goes to TXT_LOB_ID,
            ' strProcessName to TXT_PROCESSFLOW_ID and strGrpName to USER_GROUP_NAME.
            ' dtAssemblyDate must follow the DD/MM/YYYY HH:MI:SS AM mask, otherwise TO_DATE raises
            ' an error.
            strLVQuery = "INSERT INTO ins.workflow_trans_log (txt_wf_trans_id, txt_user_id,TXT_STATE_ID," & _
                          "TXT_ASSEMBLY_VERSION,TXT_ASSEMBLY_MANIFEST_VERSION,DAT_ASSEMBLY_DATETIME," & _
                          "NUM_INSERT_TRANS_ID,TXT_LOB_ID,TXT_PROCESSFLOW_ID,USER_GROUP_NAME" & _
                          ") VALUES ('" & _
                          Replace(strLVWORKFLOW_GUID, "'", "''") & "', '" & _
                          Replace(strLVUserID, "'", "''") & "',(SELECT txt_state_id FROM confsys.workflow_state_master t2 WHERE t2.txt_state_name ='" & _
                          Replace(strLVStateName, "'", "''") & "'),'" & _
                          Replace(strAssemblyVersion, "'", "''") & "','" & _
                          Replace(strAssemblyManifestVersion, "'", "''") & "',TO_DATE('" & _
                          Replace(dtAssemblyDate, "'", "''") & "','DD/MM/YYYY HH:MI:SS AM')," & _
                          numLVInsertTransID & ",'" & _
                          Replace(strLOBName, "'", "''") & "','" & _
                          Replace(strProcessName, "'", "''") & "','" & _
                          Replace(strGrpName, "'", "''") & "')"
            ' numLVInsertTransID is a Decimal and is concatenated without quotes, so it is written
            ' as a numeric literal.
            objDataObject.ExecuteSQL(strLVQuery)
        Catch ex As Exception
            ' An insert failure reaches the caller rather than being swallowed.
            Throw ex
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Returns the link ID mapped to a workflow GUID for the state whose search name matches. It
    ''' returns "" when no row comes back or when any error occurs.
    ''' </summary>
    Public Function cfGetLink(ByVal strCVWorFlowTransID As String, ByVal strLVStateSearchName As String) As String
        Dim strLVQuery As String
        Dim drLVReader As DataRow
        Try
            ' The state is matched on TXT_STATE_SEARCH_NAME, not TXT_STATE_NAME as in the update
            ' methods above.
            strLVQuery = "SELECT TXT_LINK_ID FROM INS.WORKFLOW_LINKID_MAPPING WHERE TXT_WORKFLOW_GUID='" & Replace(strCVWorFlowTransID, "'", "''") & "'" & _
                " AND TXT_LINK_ID_STATE=(SELECT TXT_STATE_ID FROM CONFSYS.WORKFLOW_STATE_MASTER WHERE TXT_STATE_SEARCH_NAME='" & Replace(strLVStateSearchName, "'", "''") & "')"

            ' Only the first column of the single row returned is used.
            drLVReader = objDataObject.getSQLDataRow(strLVQuery)
            If Not IsNothing(drLVReader) Then
                Return drLVReader(0).ToString
            Else
                Return ""
            End If
        Catch ex As Exception
            ' Any failure, including a state subquery that returns several rows, becomes "".
            Return ""
        Finally

        End Try
    End Function

    ''' <summary>
    ''' True when the given state ID is flagged TXT_THRU_PROD_CONFIG=1 in the state master.
    ''' </summary>
    Public Function cfIsProductConfigState(ByVal strLVStateID As String) As Boolean

        Dim strLVQuery As String
        Dim drLVReader As DataRow
        Try
            strLVQuery = "SELECT COUNT(1) FROM CONFSYS.WORKFLOW_STATE_MASTER WHERE TXT_STATE_ID='" & _
                        Replace(strLVStateID, "'", "''") & "' AND TXT_THRU_PROD_CONFIG=1"

            drLVReader = objDataObject.getSQLDataRow(strLVQuery)
            ' The row is not checked for Nothing here. If no row comes back, the index access
            ' throws and the Catch turns that into False.
            If drLVReader(0) = 0 Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Return False
        Finally

        End Try
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Function           :   cfIsNotificationOpen()                          '
    'Description        :   IsNotificationOpen                     '
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function cfIsNotificationOpen(ByVal strLVWorkFlowGUID As String, ByVal strLVUserGrpID As String) As Boolean


        ' Decides whether a group's outgoing pending notification is still unanswered. It returns
        ' False when the group has no pending outgoing notification at all. It also returns False
        ' when a pending notification addressed to that group is newer than the group's latest
        ' pending outgoing one. Otherwise it returns True.
        Dim strLVQuery As String
        Dim drLVReader As DataRow
        Dim dtLVTable As DataTable
        Try
            ' First check: the number of pending notifications sent from this group for the
            ' workflow.
            strLVQuery = "SELECT COUNT(1) FROM INS.WORKFLOW_NOTIFICATION_TRANS a WHERE TXT_WORKFLOW_GUID='" & Replace(strLVWorkFlowGUID, "'", "''") & "' AND a.TXT_NOTIF_FROM_GRP='" & Replace(strLVUserGrpID, "'", "''") & "' AND TXT_NOTIFI_STATUS='PENDING'"

            dtLVTable = objDataObject.getSQLDataTable(strLVQuery)
            If Not IsNothing(dtLVTable) Then
                ' Rows(0) is read without checking the row count, so an empty table throws and
                ' ends in False.
                If dtLVTable.Rows(0)(0) > 0 Then
                    ' Second check: pending notifications sent to the group after its newest
                    ' pending outgoing notification. For example, an outgoing notification at
                    ' 10:00 and an incoming one at 11:00 give 1, so the result is False; an
                    ' incoming one at 09:00 gives 0, so the result is True.
                    strLVQuery = "SELECT COUNT(1) FROM INS.WORKFLOW_NOTIFICATION_TRANS a WHERE TXT_WORKFLOW_GUID='" & Replace(strLVWorkFlowGUID, "'", "''") & _
                    "' AND a.TXT_NOTIF_TO_GRP='" & Replace(strLVUserGrpID, "'", "''") & _
                    "' AND a.TXT_NOTIFI_STATUS='PENDING'" & _
                    " AND a.DT_NOTIFICATION_DATE > (" & _
                    "SELECT MAX(DT_NOTIFICATION_DATE) FROM INS.WORKFLOW_NOTIFICATION_TRANS WHERE TXT_WORKFLOW_GUID='" & Replace(strLVWorkFlowGUID, "'", "''") & "' AND TXT_NOTIF_FROM_GRP='" & Replace(strLVUserGrpID, "'", "''") & "' AND TXT_NOTIFI_STATUS='PENDING')"
                    drLVReader = objDataObject.getSQLDataRow(strLVQuery)

                    If Not IsNothing(drLVReader) Then
                        ' A later incoming notification means the group has been answered, so the
                        ' notification is reported as not open.
                        If drLVReader(0) > 0 Then
                            Return False
                        Else
                            Return True
                        End If
                    Else
                        ' A second query that returns no row is treated the same as a zero count.
                        Return True
                    End If
                Else
                    ' With no pending outgoing notification from the group, there is nothing open.
                    Return False

                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Tells whether a group has received a back notification for a workflow. An exception, or a
    ''' Nothing table from the first query, leaves the function without reaching a Return, so VB
    ''' returns the Boolean default False.
    ''' </summary>
    Public Function cfIsBackNotificationReceived(ByVal strLVWorkFlowGUID As String, _
      ByVal strLVUserGrpID As String) As Boolean


        Dim strLVQuery As String

        Dim dtLVTableNotified As DataTable
        Dim dtLVTableBackNotification As DataTable
        Dim dtLVTable As DataTable
        Try
            ' Branches on whether the group has any pending outgoing notification for this
            ' workflow.
            strLVQuery = "SELECT COUNT(1) FROM INS.WORKFLOW_NOTIFICATION_TRANS a WHERE TXT_WORKFLOW_GUID='" & Replace(strLVWorkFlowGUID, "'", "''") & "' AND a.TXT_NOTIF_FROM_GRP='" & Replace(strLVUserGrpID, "'", "''") & "' AND TXT_NOTIFI_STATUS='PENDING'"

            dtLVTable = objDataObject.getSQLDataTable(strLVQuery)
            If Not IsNothing(dtLVTable) Then
                ' Pending outgoing notification exists: the result depends on whether anything
                ' pending is addressed back to the group.
                If dtLVTable.Rows(0)(0) > 0 Then

                    ' This counts outgoing notifications from the group in any status. It includes
                    ' the pending ones found above, so it is normally at least 1 on this path.
                    strLVQuery = "SELECT COUNT(1) FROM INS.WORKFLOW_NOTIFICATION_TRANS a WHERE TXT_WORKFLOW_GUID='" & Replace(strLVWorkFlowGUID, "'", "''") & "' AND a.TXT_NOTIF_FROM_GRP='" & Replace(strLVUserGrpID, "'", "''") & "'"

                    dtLVTableNotified = objDataObject.getSQLDataTable(strLVQuery)

                    ' Pending notifications sent to the group, meaning a reply is waiting for it.
                    strLVQuery = "SELECT COUNT(1) FROM INS.WORKFLOW_NOTIFICATION_TRANS a WHERE TXT_WORKFLOW_GUID='" & Replace(strLVWorkFlowGUID, "'", "''") & "' AND a.TXT_NOTIF_TO_GRP='" & Replace(strLVUserGrpID, "'", "''") & "' AND TXT_NOTIFI_STATUS='PENDING'"

                    dtLVTableBackNotification = objDataObject.getSQLDataTable(strLVQuery)

                    ' With notifications sent, the result is True only if a pending notification
                    ' is addressed back to the group.
                    If Not IsNothing(dtLVTableNotified) Then
                        If dtLVTableNotified.Rows(0)(0) > 0 Then
                            If Not IsNothing(dtLVTableBackNotification) Then
                                If dtLVTableBackNotification.Rows(0)(0) > 0 Then
                                    Return True
                                Else
                                    Return False
                                End If
                            Else
                                Return False
                            End If
                        Else
                            ' Zero notifications sent, or a Nothing table below, counts as
                            ' received.
                            Return True
                        End If
                    Else
                        Return True
                    End If
                Else
                    ' No pending outgoing notification: the method checks whether the workflow has
                    ' any notifications at all.
                    strLVQuery = "SELECT COUNT(1) FROM INS.WORKFLOW_NOTIFICATION_TRANS a WHERE TXT_WORKFLOW_GUID='" & Replace(strLVWorkFlowGUID, "'", "''") & "' "

                    dtLVTableBackNotification = objDataObject.getSQLDataTable(strLVQuery)

                    ' Rows(0) is read without a Nothing check. A failure here lands in the empty
                    ' Catch and returns False.
                    If dtLVTableBackNotification.Rows(0)(0) > 0 Then
                        strLVQuery = "SELECT COUNT(1) FROM INS.WORKFLOW_NOTIFICATION_TRANS a WHERE TXT_WORKFLOW_GUID='" & Replace(strLVWorkFlowGUID, "'", "''") & "' AND a.TXT_NOTIF_TO_GRP='" & Replace(strLVUserGrpID, "'", "''") & "'"

                        dtLVTableNotified = objDataObject.getSQLDataTable(strLVQuery)
                        ' The workflow has notifications but none were ever addressed to this
                        ' group, so nothing came back.
                        If dtLVTableNotified.Rows(0)(0) = 0 Then
                            Return False
                        Else
                            Return True
                        End If
                    Else
                        ' A workflow with no notifications at all reports True.
                        Return True
                    End If
                End If
            End If

        Catch ex As Exception
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Reports whether back notification is switched on for a workflow, found by name through
    ''' WORKFLOW_MASTER.
    ''' </summary>
    Public Function cfISBackNotificationEnabledForWorkFlow(ByVal strLVWorkFlowName As String) As Boolean
        Dim strLVQuery As String
        Dim dtLVTable As DataTable
        Try
            strLVQuery = "SELECT TXT_BACK_NOTIF_REQD FROM CONFSYS.WORKFLOW_NOTIFICATION_CONFIG a WHERE TXT_WORKFLOW_ID=(SELECT TXT_WORKFLOW_ID FROM CONFSYS.WORKFLOW_MASTER WHERE TXT_WORKFLOW_NAME='" & _
                              Replace(strLVWorkFlowName, "'", "''") & "') "

            dtLVTable = objDataObject.getSQLDataTable(strLVQuery)
            If Not IsNothing(dtLVTable) Then
                ' Only the first config row is read, and only the value "1" counts as enabled. An
                ' empty table throws on Rows(0), and that error, like any other, returns False.
                If dtLVTable.Rows(0)(0) = "1" Then

                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
        End Try
    End Function
    ''' <summary>
    ''' True when the group, LOB and process have a Silverlight mapping that has at least one URL
    ''' row with a product code set. Every other outcome, errors included, is False.
    ''' </summary>
    Public Function cfProductfilterRequered(ByVal strLVRoleID As String, ByVal strLVLOB As String, ByVal strLVModule As String) As Boolean
        Dim strLVFetchRecord As String
        Dim drFetchRecord As DataRow
        Dim drsilvelight As DataRow
        Dim strLVQuery As String
        Dim strMappingID As String
        Try
            ' Finds the mapping row for the exact group, LOB and process triple; only the first
            ' row returned is used.
            strLVFetchRecord = "SELECT TXT_MAP_ID,NUM_IS_SILVERLIGHT FROM CONFSYS.WORKFLOW_LOB_GRP_WORKFLOW_MAP WHERE TXT_GRP_ID ='" & Replace(strLVRoleID, "'", "''") & "' AND TXTLOB_ID ='" & Replace(strLVLOB, "'", "''") & "' AND TXT_PROCESS_ID ='" & Replace(strLVModule, "'", "''") & "'"
            drFetchRecord = objDataObject.getSQLDataRow(strLVFetchRecord)
            If Not IsNothing(drFetchRecord) Then
                ' The flag must equal 1; any other value stops here with False.
                If drFetchRecord("NUM_IS_SILVERLIGHT") = "1" Then
                    strMappingID = drFetchRecord("TXT_MAP_ID")
                    ' Only whether a row exists matters; the URL itself is not read.
                    strLVQuery = "SELECT TXT_SILVERLIGHT_URL FROM CONFSYS.WF_SILVERLIGHT_WORKFLOW_MAP WHERE TXT_MAP_ID ='" & Replace(strMappingID, "'", "''") & "' AND NUM_PRODUCT_CODE IS NOT NULL"
                    drsilvelight = objDataObject.getSQLDataRow(strLVQuery)
                    If Not IsNothing(drsilvelight) Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the Silverlight URL for a group, LOB and process, optionally narrowed by product. It
    ''' returns "" when the mapping is missing, not flagged for Silverlight, has no URL row, or any
    ''' error occurs.
    ''' </summary>
    Public Function cfGetSilverLightURL(ByVal strLVRoleID As String, ByVal strLVLOB As String, ByVal strLVModule As String, ByVal strLVProductcode As String) As String
        Dim strLVFetchRecord As String
        Dim drFetchRecord As DataRow
        Dim drsilvelight As DataRow
        Dim strLVQuery As String
        Dim strMappingID As String
        Try
            ' Same mapping lookup as cfProductfilterRequered, so the two methods agree on which
            ' mapping applies.
            strLVFetchRecord = "SELECT TXT_MAP_ID,NUM_IS_SILVERLIGHT FROM CONFSYS.WORKFLOW_LOB_GRP_WORKFLOW_MAP WHERE TXT_GRP_ID ='" & Replace(strLVRoleID, "'", "''") & "' AND TXTLOB_ID ='" & Replace(strLVLOB, "'", "''") & "' AND TXT_PROCESS_ID ='" & Replace(strLVModule, "'", "''") & "'"
            drFetchRecord = objDataObject.getSQLDataRow(strLVFetchRecord)
            If Not IsNothing(drFetchRecord) Then
                If drFetchRecord("NUM_IS_SILVERLIGHT") = "1" Then
                    strMappingID = drFetchRecord("TXT_MAP_ID")
                    ' "", "-1" and "0" all mean that no product was chosen. For example, "-1"
                    ' takes the unfiltered query below.
                    If Not strLVProductcode = "" AndAlso Not strLVProductcode = "-1" AndAlso Not strLVProductcode = "0" Then
                        ' The product index given by the caller is translated to a product code
                        ' through INS.UW_INDEX_CODE_MAP before matching NUM_PRODUCT_CODE.
                        strLVQuery = "SELECT TXT_SILVERLIGHT_URL FROM CONFSYS.WF_SILVERLIGHT_WORKFLOW_MAP WHERE TXT_MAP_ID ='" & Replace(strMappingID, "'", "''") & "' AND NUM_PRODUCT_CODE =" & _
                                    "(SELECT PRODCODE FROM INS.UW_INDEX_CODE_MAP WHERE PRODINDEX ='" & Replace(strLVProductcode, "'", "''") & "')"
                    Else
                        ' With no product chosen, any URL row for the mapping may be returned,
                        ' whatever its product code.
                        strLVQuery = "SELECT TXT_SILVERLIGHT_URL FROM CONFSYS.WF_SILVERLIGHT_WORKFLOW_MAP WHERE TXT_MAP_ID ='" & Replace(strMappingID, "'", "''") & "'"
                    End If
                    drsilvelight = objDataObject.getSQLDataRow(strLVQuery)
                    If Not IsNothing(drsilvelight) Then
                        ' The first matching row supplies the URL.
                        Return drsilvelight("TXT_SILVERLIGHT_URL")
                    Else
                        Return ""
                    End If
                Else
                    Return ""
                End If
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Looks up the Silverlight URL directly by mapping ID, for example one returned by cfGetMapID.
    ''' An empty ID skips the query and reaches no Return, so the caller gets Nothing rather than
    ''' "".
    ''' </summary>
    Public Function cfGetSilverLightURLWWithMapID(ByVal strLVMapID As String) As String
        Dim strLVQuery As String
        Dim drsilvelight As DataRow
        Try
            ' Only a non-empty ID is queried. A missing row or an error returns "".
            If Not strLVMapID = "" Then
                strLVQuery = "SELECT TXT_SILVERLIGHT_URL FROM CONFSYS.WF_SILVERLIGHT_WORKFLOW_MAP WHERE TXT_MAP_ID ='" & Replace(strLVMapID, "'", "''") & "'"
                drsilvelight = objDataObject.getSQLDataRow(strLVQuery)
                If Not IsNothing(drsilvelight) Then
                    Return drsilvelight("TXT_SILVERLIGHT_URL")
                Else
                    Return ""
                End If
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Returns the mapping ID for a group, LOB and process, or "" when there is no mapping or an
    ''' error occurs.
    ''' </summary>
    Public Function cfGetMapID(ByVal strLVRoleID As String, ByVal strLVLOB As String, ByVal strLVModule As String) As String
        Dim strLVFetchRecord As String
        Dim drFetchRecord As DataRow
        Dim strMappingID As String
        Try
            ' This uses the same triple and table as the Silverlight lookups, so the ID matches
            ' the one they use internally.
            strLVFetchRecord = "SELECT TXT_MAP_ID FROM CONFSYS.WORKFLOW_LOB_GRP_WORKFLOW_MAP WHERE TXT_GRP_ID ='" & Replace(strLVRoleID, "'", "''") & "' AND TXTLOB_ID ='" & Replace(strLVLOB, "'", "''") & "' AND TXT_PROCESS_ID ='" & Replace(strLVModule, "'", "''") & "'"
            drFetchRecord = objDataObject.getSQLDataRow(strLVFetchRecord)
            If Not IsNothing(drFetchRecord) Then
                strMappingID = drFetchRecord("TXT_MAP_ID")
                Return strMappingID
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Stores a message against a workflow transaction, but only if that transaction row already
    ''' exists. Otherwise nothing happens.
    ''' </summary>
    Public Sub csUpdateWFMessage(ByVal strLVWORKFLOW_GUID As String, ByVal strLVWORKFLOW_Msg As String, ByVal strAssemblyVersion As String, _
                                 ByVal strAssemblyManifestVersion As String, ByVal dtAssemblyDate As String)

        Dim dr As DataRow = Nothing
        Dim strLVQuery As String
        Dim oParam As OracleParameter() = Nothing
        Try

            ' Existence check: a zero count skips the procedure call.
            strLVQuery = "SELECT COUNT(1) FROM INS.WORKFLOW_TRANSACTION WHERE TXT_WF_TRANS_ID='" & Replace(strLVWORKFLOW_GUID, "'", "''") & "'"
            dr = objDataObject.getSQLDataRow(strLVQuery)

            If Not IsNothing(dr) Then
                If dr(0) > 0 Then

                    ' The message is bound as a CLOB parameter instead of being concatenated into
                    ' SQL. This lets it exceed VARCHAR limits and need no quote escaping. The GUID
                    ' parameter is VarChar sized 200.
                    oParam = New OracleParameter() { _
                    New OracleParameter("i_Wrkflw_Id", OracleType.VarChar, 200), _
                     New OracleParameter("i_Msg", OracleType.Clob)}
                    oParam(0).Value = strLVWORKFLOW_GUID
                    oParam(1).Value = strLVWORKFLOW_Msg

                    ' The stored procedure UPDATE_WORKFLOW_MSG performs the actual write using the
                    ' two bound parameters.
                    objDataObject.getProcArrayList("UPDATE_WORKFLOW_MSG", oParam)

                End If
            End If
        Catch ex As Exception
            ' Failures of the check or the procedure reach the caller.
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Reads the stored message for a workflow transaction. It returns "" when there is no row, and
    ''' it rethrows errors, unlike most other readers here.
    ''' </summary>
    Public Function cfGetWorkFlowMessage(ByVal strLVWORKFLOW_GUID As String) As String
        Dim dr As DataRow = Nothing
        Dim strLVQuery As String
        Try
            strLVQuery = "SELECT TXT_WF_MSG FROM INS.WORKFLOW_TRANSACTION WHERE TXT_WF_TRANS_ID='" & Replace(strLVWORKFLOW_GUID, "'", "''") & "'"
            dr = objDataObject.getSQLDataRow(strLVQuery)
            If Not IsNothing(dr) Then
                ' Doubled single quotes are collapsed first, then every double quote becomes a
                ' single quote. For example, it''s "ok" becomes it's 'ok'. Because of this order,
                ' a "" pair becomes '' and is not collapsed further.
                Return dr(0).ToString.Replace("''", "'").Replace("""", "'")
            Else
                Return ""
            End If
        Catch ex As Exception
            ' Errors propagate to the caller instead of returning "".
            Throw ex
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Moves clause rows for one reference number and date from CLAUSE_DETAILS_TEMP into
    ''' CLAUSE_DETAILS_TAB. It returns "success", or the exception message when a step fails.
    ''' </summary>
    Public Function cfInsertClauseDetailsFromTemp(ByVal strRefernceNumber As String, ByVal strReferenceDate As String) As String
        Dim strDeleteQuery As String
        Dim strInsertQuery As String
        Dim strDeleteTempQuery As String
        Try
            ' Existing rows for the reference are removed first, so running the method again
            ' replaces them instead of duplicating them.
            strDeleteQuery = "delete CLAUSE_DETAILS_TAB where num_reference_number='" & Replace(strRefernceNumber, "'", "''") & "' and dat_reference_date='" & Replace(strReferenceDate, "'", "''") & "'"
            objDataObject.ExecuteSQL(strDeleteQuery)
            ' SELECT * only works if the temp table's columns match the target table's columns in
            ' number and order.
            strInsertQuery = "insert into CLAUSE_DETAILS_TAB select * from CLAUSE_DETAILS_TEMP where num_reference_number='" & Replace(strRefernceNumber, "'", "''") & "' and dat_reference_date='" & Replace(strReferenceDate, "'", "''") & "'"
            objDataObject.ExecuteSQL(strInsertQuery)
            ' The temp rows are cleared only after the copy, so a failed insert leaves them in
            ' place.
            strDeleteTempQuery = "delete CLAUSE_DETAILS_TEMP where num_reference_number='" & Replace(strRefernceNumber, "'", "''") & "' and dat_reference_date='" & Replace(strReferenceDate, "'", "''") & "'"
            objDataObject.ExecuteSQL(strDeleteTempQuery)
            ' Callers detect success by comparing the result with the literal "success".
            Return "success"
        Catch ex As Exception
            ' The error text is returned in place of the status, with no exception raised.
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Same delete, copy and clear sequence as cfInsertClauseDetailsFromTemp, applied to the
    ''' condition tables, with the same return values.
    ''' </summary>
    Public Function cfInsertConditionDetailsFromTemp(ByVal strRefernceNumber As String, ByVal strReferenceDate As String) As String
        Dim strDeleteQuery As String
        Dim strInsertQuery As String
        Dim strDeleteTempQuery As String
        Try
            ' The old target rows are deleted before the copy, so a rerun does not duplicate them.
            strDeleteQuery = "delete CONDITION_DETAILS_TAB where num_reference_number='" & Replace(strRefernceNumber, "'", "''") & "' and dat_reference_date='" & Replace(strReferenceDate, "'", "''") & "'"
            objDataObject.ExecuteSQL(strDeleteQuery)
            strInsertQuery = "insert into CONDITION_DETAILS_TAB select * from CONDITION_DETAILS_TEMP where num_reference_number='" & Replace(strRefernceNumber, "'", "''") & "' and dat_reference_date='" & Replace(strReferenceDate, "'", "''") & "'"
            objDataObject.ExecuteSQL(strInsertQuery)
            strDeleteTempQuery = "delete CONDITION_DETAILS_TEMP where num_reference_number='" & Replace(strRefernceNumber, "'", "''") & "' and dat_reference_date='" & Replace(strReferenceDate, "'", "''") & "'"
            objDataObject.ExecuteSQL(strDeleteTempQuery)
            ' "success" is returned only after all three statements have run.
            Return "success"
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
    'Gets the visited state names based on the workflow trans guid
    Public Function cfGetVisitedState(ByVal strLVWorkFlowTransID As String) As String
        ' Builds a comma-separated list of visited state names in insert-date order. For example,
        ' two rows A then B give "A,B", and no rows give "".
        Dim dtCount As DataTable
        Dim strQuery As String
        Dim strStateName As String = ""
        Dim dataRow As DataRow
        Try
            ' Only visited states whose TXT_START_COMP_LINK_ID equals their own state ID are
            ' listed; other transitions are filtered out.
            strQuery = "SELECT b.TXT_STATE_NAME FROM INS.WORKFLOW_STATE_TRANSITION_DTLS a,CONFSYS.WORKFLOW_STATE_MASTER b WHERE a.TXT_VISITED_STATE_ID=b.TXT_STATE_ID AND b.TXT_START_COMP_LINK_ID=a.TXT_VISITED_STATE_ID AND a.TXT_WORKFLOW_GUID='" & Replace(strLVWorkFlowTransID, "'", "''") & "' ORDER BY a.DAT_INSERT_DATE"
            dtCount = objDataObject.getSQLDataTable(strQuery)
            If Not IsNothing(dtCount) Then
                For Each dataRow In dtCount.Rows
                    ' The separator is added only once the string is non-empty, so no comma leads
                    ' the list.
                    If strStateName = "" Then
                        strStateName = dataRow(0).ToString
                    Else
                        strStateName = strStateName & "," & dataRow(0).ToString
                    End If

                Next
                Return strStateName
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function
    'Gets the completed state names based on the workflow trans guid
    Public Function cfGetCompletedState(ByVal strLVWorkFlowTransID As String) As String
        ' Builds a comma-separated list of completed state names for the workflow. It returns ""
        ' when there are none or on error, and duplicates are kept.
        Dim dtCount As DataTable
        Dim strQuery As String
        Dim strStateName As String = ""
        Dim dataRow As DataRow
        Try
            ' There is no ORDER BY, so the order of names is whatever order the database returns.
            strQuery = "SELECT b.TXT_STATE_NAME FROM INS.WORKFLOW_COMPLETED_STATE a,CONFSYS.WORKFLOW_STATE_MASTER b WHERE a.TXT_COMPLETED_STATE_ID=b.TXT_STATE_ID AND TXT_WORKFLOW_GUID='" & Replace(strLVWorkFlowTransID, "'", "''") & "'"
            dtCount = objDataObject.getSQLDataTable(strQuery)
            If Not IsNothing(dtCount) Then
                For Each dataRow In dtCount.Rows
                    If strStateName = "" Then
                        strStateName = dataRow(0).ToString
                    Else
                        strStateName = strStateName & "," & dataRow(0).ToString
                    End If

                Next
                Return strStateName
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function
#End Region

End Class
