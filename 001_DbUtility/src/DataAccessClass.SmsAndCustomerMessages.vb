Imports System.Data.SqlClient
Imports System.Data.OracleClient
Imports DateSettings
Imports LoggingUtility


Partial Public Class DataAccessClass


#Region "cfInsertSMSSend"

    ''' <summary>
    ''' Records that an SMS notification was sent for one workflow state, writing one
    ''' WORKFLOW_NOTIFICATION_TRANS row per target group found in CONFSYS.CNFGTR_GRP_MSTR, all
    ''' inside one transaction on objDataObject. Returns 1 when the state had no rows or its
    ''' NUM_SMS_SEND was 0, 2 when it already carried a nonzero NUM_SMS_SEND, and 0 on any failure.
    ''' strLVErrMsg gets a success text, the data layer's ErrorMessage or the exception message.
    ''' </summary>
    Public Function cfInsertSMSSend(ByVal strWFGUID As String, ByVal strSTATEID As String, ByVal strNOTIFIFROM As String, ByVal strNOTIFITO As String, ByVal strLOBID As String, ByVal strPROCESSID As String, ByVal strNOTIFISTATUS As String, ByVal strLVWorkflowCaption As String, ByRef strLVErrMsg As String) As Integer
        Try
            Dim strSQL As String
            Dim datarow As DataRow
            ' Each value is spliced into SQL text inside single quotes, so every quote is doubled
            ' first; for example O'Brien becomes O''Brien and the literal still closes in the
            ' right place.
            strWFGUID = Replace(strWFGUID, "'", "''")
            strSTATEID = Replace(strSTATEID, "'", "''")
            strNOTIFIFROM = Replace(strNOTIFIFROM, "'", "''")
            strNOTIFITO = Replace(strNOTIFITO, "'", "''")
            strLOBID = Replace(strLOBID, "'", "''")
            strPROCESSID = Replace(strPROCESSID, "'", "''")
            strNOTIFISTATUS = Replace(strNOTIFISTATUS, "'", "''")
            strLVWorkflowCaption = Replace(strLVWorkflowCaption, "'", "''")
            ' The target list goes through cfRemoveSenderGroup with the sender before use; this
            ' happens after quote doubling and before the list is wrapped, because the wrapping
            ' below adds quotes of its own.
            strNOTIFITO = cfRemoveSenderGroup(strNOTIFITO, strNOTIFIFROM)
            ' Turns a comma-separated group list into an SQL IN list: "GRP_A,GRP_B" becomes
            ' "'GRP_A','GRP_B'". Spaces around commas are kept, so "A, B" yields "'A',' B'", and '
            ' B' will not match a group named B.
            strNOTIFITO = "'" + strNOTIFITO.Replace(",", "','") + "'"

            ' The transaction is opened before the existence check so that the check and the
            ' writes after it are committed or rolled back together; every exit path below ends in
            ' a commit or a rollback.
            objDataObject.BeginTransaction()

            ' count(1) without GROUP BY returns exactly one row, so CNT is 0 or more and picks
            ' between the first-time insert and the repeat path.
            strSQL = "select count(1) CNT from WORKFLOW_NOTIFICATION_TRANS where TXT_WORKFLOW_GUID = '" & strWFGUID & "' and TXT_STATE_ID ='" & strSTATEID & "'"
            datarow = objDataObject.getSQLDataRow(strSQL)

            ' A Nothing row here means the count query gave no result; it is reported as a
            ' selection error and rolled back.
            If Not IsNothing(datarow) Then

                If datarow("CNT") = 0 Then
                    ' INSERT ... SELECT writes one row per group name found in the master table;
                    ' names in the list that are not in CNFGTR_GRP_MSTR are skipped, and the
                    ' result still depends only on ErrorMessage. Both date columns take the
                    ' database server's sysdate, formatted and parsed back with the same mask.
                    strSQL = "insert into WORKFLOW_NOTIFICATION_TRANS (TXT_WORKFLOW_GUID,TXT_STATE_ID,TXT_NOTIF_FROM_GRP,TXT_NOTIF_TO_GRP,TXTLOB_ID,TXT_PROCESS_ID,TXT_NOTIFI_STATUS,NUM_SMS_SEND,TXT_WORKFLOW_CAPTION,DT_NOTIFICATION_DATE,DAT_INSERT_DATE) " &
                    "SELECT '" & strWFGUID & "','" & strSTATEID & "','" & strNOTIFIFROM & "',GRPNAME,'" & strLOBID & "','" & strPROCESSID & "','" & strNOTIFISTATUS & "',1,'" & strLVWorkflowCaption & "',to_date(to_char(sysdate, 'dd/mm/yyyy hh:mi:ss am'), 'dd/mm/yyyy hh:mi:ss am')," &
                    "to_date(to_char(sysdate, 'dd/mm/yyyy hh:mi:ss am'), 'dd/mm/yyyy hh:mi:ss am') FROM CONFSYS.CNFGTR_GRP_MSTR WHERE GRPNAME IN (" & strNOTIFITO & ")"

                    objDataObject.ExecuteSQL(strSQL)

                    ' The code treats a nonempty ErrorMessage after ExecuteSQL as failure; this
                    ' check is what triggers the rollback and the 0 result.
                    If objDataObject.ErrorMessage <> "" Then
                        objDataObject.RollBackTransaction()
                        strLVErrMsg = objDataObject.ErrorMessage
                        cfInsertSMSSend = 0
                        Exit Function
                    End If
                    strLVErrMsg = "Notification SMS successfully sent"
                    objDataObject.CommitTransaction()
                    cfInsertSMSSend = 1
                    Exit Function
                Else
                    ' Rows already exist for this workflow and state; only the row getSQLDataRow
                    ' hands back is read, so its NUM_SMS_SEND flag stands for the whole state.
                    strSQL = "select NUM_SMS_SEND from WORKFLOW_NOTIFICATION_TRANS where TXT_WORKFLOW_GUID = '" & strWFGUID & "' and TXT_STATE_ID ='" & strSTATEID & "'"
                    datarow = objDataObject.getSQLDataRow(strSQL)
                    If Not IsNothing(datarow) Then
                        ' Flag 0 means rows were logged without an SMS mark: every row for the
                        ' state is set to 1 and stamped in DAT_MODIFY_DATE, then a fresh set of
                        ' per-group rows is added, and the result is 1 as on the first-time path.
                        If datarow("NUM_SMS_SEND") = 0 Then


                            strSQL = "update WORKFLOW_NOTIFICATION_TRANS set NUM_SMS_SEND = 1, " &
                                     "DAT_MODIFY_DATE=to_date(to_char(sysdate, 'dd/mm/yyyy hh:mi:ss am'), 'dd/mm/yyyy hh:mi:ss am') " &
                                     "WHERE txt_state_id ='" & strSTATEID & "' AND TXT_WORKFLOW_GUID ='" & strWFGUID & "'"

                            objDataObject.ExecuteSQL(strSQL)

                            strSQL = "insert into WORKFLOW_NOTIFICATION_TRANS (TXT_WORKFLOW_GUID,TXT_STATE_ID,TXT_NOTIF_FROM_GRP,TXT_NOTIF_TO_GRP,TXTLOB_ID,TXT_PROCESS_ID,TXT_NOTIFI_STATUS,NUM_SMS_SEND,TXT_WORKFLOW_CAPTION,DT_NOTIFICATION_DATE,DAT_INSERT_DATE) " &
                            "SELECT '" & strWFGUID & "','" & strSTATEID & "','" & strNOTIFIFROM & "',GRPNAME,'" & strLOBID & "','" & strPROCESSID & "','" & strNOTIFISTATUS & "',1,'" & strLVWorkflowCaption & "',to_date(to_char(sysdate, 'dd/mm/yyyy hh:mi:ss am'), 'dd/mm/yyyy hh:mi:ss am')," &
                            "to_date(to_char(sysdate, 'dd/mm/yyyy hh:mi:ss am'), 'dd/mm/yyyy hh:mi:ss am') FROM CONFSYS.CNFGTR_GRP_MSTR WHERE GRPNAME IN (" & strNOTIFITO & ")"

                            objDataObject.ExecuteSQL(strSQL)

                            If objDataObject.ErrorMessage <> "" Then
                                objDataObject.RollBackTransaction()
                                strLVErrMsg = objDataObject.ErrorMessage
                                cfInsertSMSSend = 0
                                Exit Function
                            End If
                            strLVErrMsg = "Notification SMS successfully sent"
                            objDataObject.CommitTransaction()
                            cfInsertSMSSend = 1
                            Exit Function
                        Else
                            ' Flag already nonzero: the per-group rows are inserted again, so each
                            ' repeated call adds another set of rows, and the result is 2 so
                            ' callers can tell a repeat from a first send.
                            strSQL = "insert into WORKFLOW_NOTIFICATION_TRANS (TXT_WORKFLOW_GUID,TXT_STATE_ID,TXT_NOTIF_FROM_GRP,TXT_NOTIF_TO_GRP,TXTLOB_ID,TXT_PROCESS_ID,TXT_NOTIFI_STATUS,NUM_SMS_SEND,TXT_WORKFLOW_CAPTION,DT_NOTIFICATION_DATE,DAT_INSERT_DATE) " &
                            "SELECT '" & strWFGUID & "','" & strSTATEID & "','" & strNOTIFIFROM & "',GRPNAME,'" & strLOBID & "','" & strPROCESSID & "','" & strNOTIFISTATUS & "',1,'" & strLVWorkflowCaption & "',to_date(to_char(sysdate, 'dd/mm/yyyy hh:mi:ss am'), 'dd/mm/yyyy hh:mi:ss am')," &
                            "to_date(to_char(sysdate, 'dd/mm/yyyy hh:mi:ss am'), 'dd/mm/yyyy hh:mi:ss am') FROM CONFSYS.CNFGTR_GRP_MSTR WHERE GRPNAME IN (" & strNOTIFITO & ")"

                            objDataObject.ExecuteSQL(strSQL)
                            objDataObject.CommitTransaction()

                            If objDataObject.ErrorMessage <> "" Then
                                objDataObject.RollBackTransaction()
                                strLVErrMsg = objDataObject.ErrorMessage
                                cfInsertSMSSend = 0
                                Exit Function
                            End If
                            strLVErrMsg = "Notification SMS successfully sent"
                            cfInsertSMSSend = 2
                            Exit Function
                        End If
                    Else
                        ' Reaching here means the rows counted above could not be read back, which
                        ' is treated as a selection error.
                        objDataObject.RollBackTransaction()
                        strLVErrMsg = "Error in notification selection"
                        cfInsertSMSSend = 0
                        Exit Function
                    End If
                End If
            Else
                objDataObject.RollBackTransaction()
                strLVErrMsg = "Error in notification selection"
                cfInsertSMSSend = 0
                Exit Function
            End If


        Catch ex As Exception
            ' Any exception rolls back through the data layer and returns 0 with the exception
            ' text in strLVErrMsg.
            objDataObject.RollBackTransaction()
            strLVErrMsg = ex.Message
            cfInsertSMSSend = 0
        Finally
        End Try
    End Function
#End Region


#Region "cfGetSMSNotification"
    ''' <summary>
    ''' Reads the NUM_SMS_SEND flags stored by cfInsertSMSSend for one workflow and state, one row
    ''' per stored group row, so a caller can see whether a send was already recorded. Exceptions
    ''' are swallowed and reported as Nothing.
    ''' </summary>
    Public Function cfGetSMSNotification(ByVal strWFGUID As String, ByVal strSTATEID As String) As DataTable
        Dim dtSMSNotification As DataTable = Nothing
        Dim strSqlQuery As String
        Try
            strWFGUID = Replace(strWFGUID, "'", "''")
            strSTATEID = Replace(strSTATEID, "'", "''")
            strSqlQuery = "select NUM_SMS_SEND from WORKFLOW_NOTIFICATION_TRANS where TXT_WORKFLOW_GUID = '" & strWFGUID & "' and TXT_STATE_ID ='" & strSTATEID & "'"
            dtSMSNotification = objDataObject.getSQLDataTable(strSqlQuery)
            If Not IsNothing(dtSMSNotification) Then
                Return dtSMSNotification
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
        End Try
    End Function
#End Region

#Region "cfGetNotificationMobileNumber"
    ''' <summary>
    ''' Collects mobile numbers of every user in one or more groups by joining group membership to
    ''' user details, then matching the user code to either an employee or an intermediary record.
    ''' UNION merges both sources and drops duplicate numbers, so a person in two listed groups
    ''' appears once. Returns Nothing when the data layer gives Nothing or anything throws.
    ''' </summary>
    Public Function cfGetNotificationMobileNumber(ByVal strNOTIFIGRPID As String) As DataTable
        Dim dtSMSNotification As DataTable = Nothing
        Dim strSqlQuery As String
        Try
            strNOTIFIGRPID = Replace(strNOTIFIGRPID, "'", "''")
            ' A single id is compared with =, while a comma-separated list is wrapped into an IN
            ' list, e.g. "G1,G2" becomes "'G1','G2'".
            If Not strNOTIFIGRPID.Contains(",") Then
                strSqlQuery = "SELECT t3.txt_mobile FROM genmst_employee t3, " &
                          "confsys.cnfgtr_user_dtls t1, " &
                          "cnfgtr_grp_user t2 WHERE t3.num_employee_cd = t1.code AND t1.userid = t2.userid" &
                          " AND t2.grpid = '" & strNOTIFIGRPID & "'" &
                          " UNION" &
                          " SELECT t4.txt_mobile FROM genmst_intermediary t4, " &
                          "confsys.cnfgtr_user_dtls t1, " &
                          "cnfgtr_grp_user t2 WHERE t4.txt_intermediary_cd = t1.code AND t1.userid = t2.userid" &
                          " AND t2.grpid = '" & strNOTIFIGRPID & "'"
            Else
                strNOTIFIGRPID = "'" + strNOTIFIGRPID.Replace(",", "','") + "'"
                strSqlQuery = "SELECT t3.txt_mobile FROM genmst_employee t3, " &
                         "confsys.cnfgtr_user_dtls t1, " &
                         "cnfgtr_grp_user t2 WHERE t3.num_employee_cd = t1.code AND t1.userid = t2.userid" &
                         " AND t2.grpid IN (" & strNOTIFIGRPID & ")" &
                         " UNION" &
                         " SELECT t4.txt_mobile FROM genmst_intermediary t4, " &
                         "confsys.cnfgtr_user_dtls t1, " &
                         "cnfgtr_grp_user t2 WHERE t4.txt_intermediary_cd = t1.code AND t1.userid = t2.userid" &
                         " AND t2.grpid IN (" & strNOTIFIGRPID & ")"
            End If

            dtSMSNotification = objDataObject.getSQLDataTable(strSqlQuery)
            If Not IsNothing(dtSMSNotification) Then
                Return dtSMSNotification
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
        End Try
    End Function
#End Region


    ''' <summary>
    ''' Variant that leaves the sender group out of the recipients: with no sender it defers to the
    ''' single-argument overload, and with both values present it builds the same
    ''' employee/intermediary UNION query. When a sender is given but the target list is Nothing,
    ''' neither branch runs and the function returns Nothing.
    ''' </summary>
    Public Function cfGetNotificationMobileNumber(ByVal strNotifiFromGrp As String, ByVal strNotifiToGrp As String) As DataTable
        Dim strSqlQuery As String
        Try
            If IsNothing(strNotifiFromGrp) Then
                Return cfGetNotificationMobileNumber(strNotifiToGrp)
            End If
            If Not IsNothing(strNotifiFromGrp) AndAlso Not IsNothing(strNotifiToGrp) Then
                strNotifiFromGrp = Replace(strNotifiFromGrp, "'", "''")
                strNotifiToGrp = Replace(strNotifiToGrp, "'", "''")

                ' A single target is queried as is, without sender filtering; only a
                ' comma-separated list is passed through cfRemoveSenderGroup before being wrapped
                ' into an IN list.
                If Not strNotifiToGrp.Contains(",") Then
                    strSqlQuery = "SELECT t3.txt_mobile FROM genmst_employee t3, " &
                              "confsys.cnfgtr_user_dtls t1, " &
                              "cnfgtr_grp_user t2 WHERE t3.num_employee_cd = t1.code AND t1.userid = t2.userid" &
                              " AND t2.grpid = '" & strNotifiToGrp & "'" &
                              " UNION" &
                              " SELECT t4.txt_mobile FROM genmst_intermediary t4, " &
                              "confsys.cnfgtr_user_dtls t1, " &
                              "cnfgtr_grp_user t2 WHERE t4.txt_intermediary_cd = t1.code AND t1.userid = t2.userid" &
                              " AND t2.grpid = '" & strNotifiToGrp & "'"
                Else

                    strNotifiToGrp = cfRemoveSenderGroup(strNotifiToGrp, strNotifiFromGrp)
                    strNotifiToGrp = "'" + strNotifiToGrp.Replace(",", "','") + "'"

                    strSqlQuery = "SELECT t3.txt_mobile FROM genmst_employee t3, " &
                             "confsys.cnfgtr_user_dtls t1, " &
                             "cnfgtr_grp_user t2 WHERE t3.num_employee_cd = t1.code AND t1.userid = t2.userid" &
                             " AND t2.grpid IN (" & strNotifiToGrp & ")" &
                             " UNION" &
                             " SELECT t4.txt_mobile FROM genmst_intermediary t4, " &
                             "confsys.cnfgtr_user_dtls t1, " &
                             "cnfgtr_grp_user t2 WHERE t4.txt_intermediary_cd = t1.code AND t1.userid = t2.userid" &
                             " AND t2.grpid IN (" & strNotifiToGrp & ")"
                End If

                Dim dtSMSNotification As DataTable
                dtSMSNotification = objDataObject.getSQLDataTable(strSqlQuery)
                If Not IsNothing(dtSMSNotification) Then
                    Return dtSMSNotification
                Else
                    Return Nothing
                End If
            End If

        Catch ex As Exception
            Return Nothing
        Finally
        End Try
    End Function

#Region "cfInsertMailSMSStatus"
    ''' <summary>
    ''' Logs one mail or SMS delivery attempt as a row in EMAIL_SMS_STATUS within its own
    ''' transaction, returning 1 when the insert succeeds and 0 when the data layer reports an error
    ''' or an exception occurs. The type and success codes written here are the ones
    ''' cfGetMessageDeliveryFailureDetails later filters on ('M' or 'S', and 'F' for failure).
    ''' strLVErrorMessage, empty by default, is stored as TXT_ERROR_DESC.
    ''' </summary>
    Public Function cfInsertMailSMSStatus(ByVal strISMAILSMS As String, ByVal strMESSAGETO As String, ByVal strMESSAGEFROM As String, ByVal strSUBJECT As String, ByVal strATTACHMENT As String, ByVal strCOPY As String, ByVal strMESSAGEBODY As String, ByVal strREMARKS As String, ByVal strSUCCESS As String, ByVal dtTIME As Date, ByVal strLVErrMsg As String, Optional ByVal strLVErrorMessage As String = "") As Integer
        Try
            Dim dtTransaction As DataTable = Nothing
            Dim strSQL As String
            ' Every text column is quote-doubled because the statement is built by concatenation;
            ' a body such as "Don't reply" is stored intact.
            strISMAILSMS = Replace(strISMAILSMS, "'", "''")
            strMESSAGETO = Replace(strMESSAGETO, "'", "''")
            strMESSAGEFROM = Replace(strMESSAGEFROM, "'", "''")
            strSUBJECT = Replace(strSUBJECT, "'", "''")
            strATTACHMENT = Replace(strATTACHMENT, "'", "''")
            strCOPY = Replace(strCOPY, "'", "''")
            strMESSAGEBODY = Replace(strMESSAGEBODY, "'", "''")
            strREMARKS = Replace(strREMARKS, "'", "''")
            strSUCCESS = Replace(strSUCCESS, "'", "''")
            strLVErrorMessage = Replace(strLVErrorMessage, "'", "''")
            objDataObject.BeginTransaction()

            strSQL = "insert into EMAIL_SMS_STATUS (IS_MAIL_SMS,TXT_MESSAGE_TO,TXT_MESSAGE_FROM,TXT_SUBJECT,TXT_ATTACHMENTDOC,TXT_COPY,TXT_MESSAGE_BODY,TXT_REMARKS,IS_SUCCESS,TXT_ERROR_DESC) values('" & strISMAILSMS & "','" & strMESSAGETO & "','" & strMESSAGEFROM & "','" & strSUBJECT & "','" & strATTACHMENT & "','" & strCOPY & "','" & strMESSAGEBODY & "','" & strREMARKS & "','" & strSUCCESS & "','" & strLVErrorMessage & "')"
            objDataObject.ExecuteSQL(strSQL)
            ' A nonempty ErrorMessage after ExecuteSQL decides between rollback with 0 and commit
            ' with 1.
            If objDataObject.ErrorMessage <> "" Then
                objDataObject.RollBackTransaction()
                strLVErrMsg = objDataObject.ErrorMessage
                cfInsertMailSMSStatus = 0
                Exit Function
            Else
                objDataObject.CommitTransaction()
                cfInsertMailSMSStatus = 1
            End If

        Catch ex As Exception
            objDataObject.RollBackTransaction()
            strLVErrMsg = ex.Message
            cfInsertMailSMSStatus = 0
        Finally

        End Try
    End Function
#End Region

#Region "cfGetPolicyDetails"
    ''' <summary>
    ''' Returns policy number, effective date and total premium from GEN_PROP_INFORMATION_TAB. With
    ''' strISWorkFlow "Y" the id is a workflow GUID and every reference number linked to it in
    ''' WORKFLOW_LINKID_MAPPING is used, so several rows can come back; any other value treats the
    ''' id as the reference number itself. Exceptions yield Nothing.
    ''' </summary>
    Public Function cfGetPolicyDetails(ByVal strTransactionID As String, ByVal strISWorkFlow As String) As DataTable
        Dim dt_ConfigData As DataTable = Nothing
        Dim strSqlQuery As String
        Try
            strTransactionID = Replace(strTransactionID, "'", "''")
            If strISWorkFlow = "Y" Then
                strSqlQuery = "select TXT_POLICY_NO_CHAR,NUM_POLCIY_NO,DAT_POLICY_EFF_FROMDATE,NUM_TOTAL_PREMIUM from GEN_PROP_INFORMATION_TAB t1 where t1.NUM_REFERENCE_NUMBER in (select t2.txt_link_id from WORKFLOW_LINKID_MAPPING t2 where t2.TXT_WORKFLOW_GUID='" & strTransactionID & "')"
            Else
                strSqlQuery = "select TXT_POLICY_NO_CHAR,NUM_POLCIY_NO,DAT_POLICY_EFF_FROMDATE,NUM_TOTAL_PREMIUM from GEN_PROP_INFORMATION_TAB t1 where t1.NUM_REFERENCE_NUMBER='" & strTransactionID & "'"
            End If
            dt_ConfigData = objDataObject.getSQLDataTable(strSqlQuery)
            If Not IsNothing(dt_ConfigData) Then
                Return dt_ConfigData
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing


        Finally
        End Try
    End Function
#End Region

#Region "cfGetClaimIntimationDetails"
    ''' <summary>
    ''' Summarises claim intimation per policy: only claim_info header rows with update number 0 are
    ''' joined to their detail rows, the highest detail update number is reported, and
    ''' num_claimed_amount is summed as Claim_Amount. For example, detail rows of 400 and 600 for
    ''' one claim on one policy give one row with Claim_Amount 1000. "Y" resolves claims through the
    ''' workflow link mapping; otherwise the id is the claim number.
    ''' </summary>
    Public Function cfGetClaimIntimationDetails(ByVal strTransactionID As String, ByVal strISWorkFlow As String) As DataTable
        Dim dt_ConfigData As DataTable = Nothing
        Dim strSqlQuery As String
        Try
            strTransactionID = Replace(strTransactionID, "'", "''")
            If strISWorkFlow = "Y" Then
                strSqlQuery = "SELECT t1.txt_policy_no_char, MAX (t2.num_update_no),SUM(num_claimed_amount) Claim_Amount FROM claim_info t1, claim_info_details t2" &
                            " WHERE t1.num_claim_no = t2.num_claim_no and t1.num_update_no=0 AND t1.num_claim_no IN (SELECT t3.txt_link_id FROM workflow_linkid_mapping t3" &
                            " WHERE t3.txt_workflow_guid = '" & strTransactionID & "') GROUP BY t1.txt_policy_no_char"
            Else
                strSqlQuery = "select t1.txt_policy_no_char,max(t2.NUM_UPDATE_NO),sum(NUM_CLAIMED_AMOUNT) Claim_Amount  from CLAIM_INFO t1,CLAIM_INFO_DETAILS t2 where " &
                            " t1.NUM_CLAIM_NO=t2.NUM_CLAIM_NO and t1.num_update_no=0 and t1.NUM_CLAIM_NO='" & strTransactionID & "' group by t1.txt_policy_no_char"
            End If
            dt_ConfigData = objDataObject.getSQLDataTable(strSqlQuery)
            If Not IsNothing(dt_ConfigData) Then
                Return dt_ConfigData
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing


        Finally
        End Try
    End Function
#End Region

#Region "cfGetClaimSettlementDetails"
    ''' <summary>
    ''' Settlement totals per policy sum num_net_loss over every claim_info row of the claim or
    ''' claims, across all update numbers, unlike the intimation query which keeps only update 0;
    ''' MAX(num_update_no) reports the latest revision seen. For example, rows with net loss 300 and
    ''' 200 under one policy give Claim_Amount 500.
    ''' </summary>
    Public Function cfGetClaimSettlementDetails(ByVal strTransactionID As String, ByVal strISWorkFlow As String) As DataTable
        Dim dt_ConfigData As DataTable = Nothing
        Dim strSqlQuery As String
        Try
            strTransactionID = Replace(strTransactionID, "'", "''")
            If strISWorkFlow = "Y" Then
                strSqlQuery = "SELECT t1.txt_policy_no_char, MAX (t1.num_update_no),sum(num_net_loss) as Claim_Amount FROM claim_info t1 where t1.num_claim_no IN (SELECT t3.txt_link_id FROM workflow_linkid_mapping t3" &
                            " WHERE t3.txt_workflow_guid = '" & strTransactionID & "') GROUP BY t1.txt_policy_no_char"
            Else
                strSqlQuery = "SELECT t1.txt_policy_no_char, MAX (t1.num_update_no),sum(num_net_loss) as Claim_Amount FROM claim_info t1 where t1.num_claim_no='" & strTransactionID & "' GROUP BY t1.txt_policy_no_char"
            End If
            dt_ConfigData = objDataObject.getSQLDataTable(strSqlQuery)
            If Not IsNothing(dt_ConfigData) Then
                Return dt_ConfigData
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing


        Finally
        End Try
    End Function
#End Region

#Region "cfGetMessageDeliveryFailureDetails"
    ''' <summary>
    ''' Lists failed deliveries logged by cfInsertMailSMSStatus. Only "M" selects mail failures; any
    ''' other value, Nothing included, selects SMS rows ('S'), and only rows with IS_SUCCESS 'F' are
    ''' returned.
    ''' </summary>
    Public Function cfGetMessageDeliveryFailureDetails(ByVal strMessageType As String) As DataTable
        Dim dt_ConfigData As DataTable = Nothing
        Dim strSqlQuery As String
        Try
            If strMessageType = "M" Then
                strSqlQuery = "select t1.TXT_MESSAGE_TO,t1.TXT_MESSAGE_FROM,t1.TXT_SUBJECT,t1.TXT_MESSAGE_BODY,t1.TXT_ATTACHMENTDOC,t1.DT_TIME from EMAIL_SMS_STATUS t1 where t1.IS_MAIL_SMS='M' and t1.IS_SUCCESS='F'"
            Else
                strSqlQuery = "select t1.TXT_MESSAGE_TO,t1.TXT_MESSAGE_FROM,t1.TXT_SUBJECT,t1.TXT_MESSAGE_BODY,t1.TXT_ATTACHMENTDOC,t1.DT_TIME from EMAIL_SMS_STATUS t1 where t1.IS_MAIL_SMS='S' and t1.IS_SUCCESS='F'"
            End If
            dt_ConfigData = objDataObject.getSQLDataTable(strSqlQuery)
            If Not IsNothing(dt_ConfigData) Then
                Return dt_ConfigData
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing

        Finally

        End Try
    End Function
#End Region

#Region "cfGetCustomMessageDetails"
    ''' <summary>
    ''' Reads the message templates of type 'C' from EMAIL_SMS_MESSAGE with their SMS and mail
    ''' switches, delivery mode and last-sent time; the birthday variant below differs only in type
    ''' 'B'.
    ''' </summary>
    Public Function cfGetCustomMessageDetails() As DataTable
        Dim dt_ConfigData As DataTable = Nothing
        Dim strSqlQuery As String
        Try
            strSqlQuery = "select t1.TXT_MESSAGE_BODY,t1.TXT_SUBJECT,t1.TXT_ATTACHMENTDOC,t1.TXT_MESSAGE_TYPE,TXT_IS_SMS,TXT_IS_MAIL,t1.TXT_MESSAGE_DELIVERY_MODE,t1.DAT_MESSAGE_LAST_SENT_TIME from EMAIL_SMS_MESSAGE t1 where t1.TXT_MESSAGE_TYPE='C'"
            dt_ConfigData = objDataObject.getSQLDataTable(strSqlQuery)
            If Not IsNothing(dt_ConfigData) Then
                Return dt_ConfigData
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing

        Finally

        End Try
    End Function
#End Region

#Region "cfGetBirthdayMessageDetails"
    Public Function cfGetBirthdayMessageDetails() As DataTable
        Dim dt_ConfigData As DataTable = Nothing
        Dim strSqlQuery As String
        Try
            strSqlQuery = "select t1.TXT_MESSAGE_BODY,t1.TXT_SUBJECT,t1.TXT_ATTACHMENTDOC,t1.TXT_MESSAGE_TYPE,TXT_IS_SMS,TXT_IS_MAIL,t1.TXT_MESSAGE_DELIVERY_MODE,t1.DAT_MESSAGE_LAST_SENT_TIME from EMAIL_SMS_MESSAGE t1 where t1.TXT_MESSAGE_TYPE='B'"
            dt_ConfigData = objDataObject.getSQLDataTable(strSqlQuery)
            If Not IsNothing(dt_ConfigData) Then
                Return dt_ConfigData
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing

        Finally

        End Try
    End Function
#End Region

#Region "cfGetAllCustomerDetails"
    ''' <summary>
    ''' Returns birth date, mobile and email for the three customer codes named in the query only,
    ''' not for the whole customer table.
    ''' </summary>
    Public Function cfGetAllCustomerDetails() As DataTable
        Dim dt_ConfigData As DataTable = Nothing
        Dim strSqlQuery As String
        Try
            strSqlQuery = "SELECT t1.dat_birth_dt, t1.txt_mobile, t1.txt_email FROM genmst_customer t1 where TXT_CUSTOMER_CD in('100271440454','100327554964','101628143900')"
            dt_ConfigData = objDataObject.getSQLDataTable(strSqlQuery)
            If Not IsNothing(dt_ConfigData) Then
                Return dt_ConfigData
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing

        Finally

        End Try
    End Function
#End Region

#Region "cfGetCustomerDetails"
    ''' <summary>
    ''' Selects customers whose birthday is today by comparing day and month as 'DD/MM' text against
    ''' sysdate, so the birth year is ignored: someone born 05/03/1980 matches on every 5 March. A
    ''' 29 February birthday matches only in leap years.
    ''' </summary>
    Public Function cfGetCustomerDetails() As DataTable
        Dim dt_ConfigData As DataTable = Nothing
        Dim strSqlQuery As String
        Try
            strSqlQuery = "SELECT t1.dat_birth_dt, t1.txt_mobile, t1.txt_email FROM genmst_customer t1 WHERE TO_CHAR(t1.dat_birth_dt,'DD')||'/'||TO_CHAR(t1.dat_birth_dt,'MM')=TO_CHAR(sysdate,'DD')||'/'||TO_CHAR(sysdate,'MM')"
            dt_ConfigData = objDataObject.getSQLDataTable(strSqlQuery)
            If Not IsNothing(dt_ConfigData) Then
                Return dt_ConfigData
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing


        Finally

        End Try
    End Function
#End Region

#Region "cfGetNumberAgainstWFID"
    ''' <summary>
    ''' Returns the distinct claim numbers for a transaction. With "Y" the id is a workflow GUID
    ''' resolved through WORKFLOW_LINKID_MAPPING; otherwise it is converted with CInt, so "12345"
    ''' gives num_claim_no=12345, while non-numeric text or a value outside Int32 range throws and
    ''' the method returns Nothing.
    ''' </summary>
    Public Function cfGetNumberAgainstWFID(ByVal strTransactionID As String, ByVal strISWorkFlow As String) As DataTable
        Dim dt_ConfigData As DataTable = Nothing
        Dim strSqlQuery As String
        Try
            If strISWorkFlow = "Y" Then
                strTransactionID = Replace(strTransactionID, "'", "''")
                strSqlQuery = "select distinct(t1.num_claim_no) from claim_info t1  where  t1.num_claim_no in (SELECT t3.txt_link_id FROM workflow_linkid_mapping t3" &
                              " WHERE t3.txt_workflow_guid = '" & strTransactionID & "')"
            Else
                strSqlQuery = "select distinct(t1.num_claim_no) from claim_info t1  where  t1.num_claim_no=" & CInt(strTransactionID)
            End If
            dt_ConfigData = objDataObject.getSQLDataTable(strSqlQuery)
            If Not IsNothing(dt_ConfigData) Then
                Return dt_ConfigData
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing


        Finally
        End Try
    End Function
#End Region

#Region "cfGetProposalDetailsForClaim"
    ''' <summary>
    ''' Finds the proposals behind the policies claimed in a workflow: link ids count only when
    ''' their state exists in workflow_state_master, they are mapped to claims and those claims'
    ''' policy numbers, and the proposals for those policies are joined to cnfgtr_d_all_transactions
    ''' for prod_indx. Unlike its neighbours it rethrows exceptions, and it returns Nothing when the
    ''' data layer yields no table.
    ''' </summary>
    Public Function cfGetProposalDetailsForClaim(ByVal strWorkFlowGuid As String) As DataTable
        Try
            Dim dt_ConfigData As DataTable
            strWorkFlowGuid = Replace(strWorkFlowGuid, "'", "''")
            ' The innermost subquery reuses the aliases t1 and t2; inside it they name
            ' workflow_linkid_mapping and workflow_state_master, not the outer tables.
            Dim strSqlQuery As String = "SELECT t1.num_reference_number, t1.dat_reference_date, t2.prod_indx FROM gen_prop_information_tab t1, cnfgtr_d_all_transactions t2 where  t1.num_reference_number = t2.trans_id" &
                                         " and t1.txt_policy_no_char in (select t3.TXT_POLICY_NO_CHAR from CLAIM_INFO t3 where t3.num_claim_no in (" &
                                         "SELECT t1.txt_link_id FROM workflow_linkid_mapping t1, workflow_state_master t2 WHERE t1.txt_link_id_state = t2.txt_state_id AND t1.txt_workflow_guid = '" & strWorkFlowGuid & "'))"
            dt_ConfigData = objDataObject.getSQLDataTable(strSqlQuery)
            If Not IsNothing(dt_ConfigData) Then
                Return dt_ConfigData
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

End Class
