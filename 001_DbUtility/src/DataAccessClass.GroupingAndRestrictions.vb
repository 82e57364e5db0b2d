' Keeps Oracle configuration tables in step with caller input for three jobs:
' group/LOB/process/workflow mappings with their optional per-product URL rows, role-based
' restrictions on viewing transactions, and a user's deal list. Every method builds literal SQL
' with single quotes doubled and runs it through the shared objDataObject, then checks its
' ErrorMessage to decide success. Only cfSaveGrouping opens a transaction, and it commits or rolls
' back on each exit except when the first count query returns no row. IsAuthorized2Viewtransaction
' reads the flags that cfUpdateorInsertTransactionRestriction writes and
' cfGetTransactionRestriction lists, while cfGetDealDataTable stands alone.
Imports LoggingUtility
Imports System.Data.SqlClient
Imports System.Data.OracleClient
Imports DateDll
Partial Public Class DataAccessClass
    ''' <summary>
    ''' Returns 1 on success and 0 on failure, with the reason in strLVErrMsg; arrChildgroup rows
    ''' hold map id in column 0, URL in column 1 and product code in column 2, and column 2 must
    ''' convert to Decimal or the Catch rolls everything back.
    ''' </summary>
    Public Function cfSaveGrouping(ByVal strLVGroupID As String, ByVal strLVLOBID As String, ByVal strLVProcessID As String, ByVal strLVWorkflowID As String, ByVal numLVInsertTransID As Decimal, ByVal dtLVInsertDate As String, ByRef strLVErrMsg As String, ByVal boolLVIsSilverlightEnabled As Boolean, ByVal arrChildgroup As String(,), ByVal strmapid As String) As Integer
        Dim dtrActiveWorkflow As DataRow
        Dim dtrmaxid As DataRow
        Dim stSQL As String
        Dim I As Integer = 0
        Dim dtChildProd As DataTable
        Dim bln As Boolean = False
        Dim dtrChildRow As DataRow
        Try
            ' Every later write in this method belongs to this transaction, so a failure part-way
            ' leaves no partial group or child rows behind.
            objDataObject.BeginTransaction()
            stSQL = "select count(1) CNT from CONFSYS.WORKFLOW_LOB_GRP_WORKFLOW_MAP where TXT_GRP_ID ='" & Replace(strLVGroupID, "'", "''") & "' and TXTLOB_ID = '" & Replace(strLVLOBID, "'", "''") & "' and TXT_PROCESS_ID ='" & Replace(strLVProcessID, "'", "''") & "' and TXT_WORKFLOW_ID='" & Replace(strLVWorkflowID, "'", "''") & "'"
            dtrActiveWorkflow = objDataObject.getSQLDataRow(stSQL)
            If Not IsNothing(dtrActiveWorkflow) Then
                ' The new map id is the current maximum plus one, stored as text; for example, a
                ' maximum of 41 gives "42". On an empty table the maximum is taken as 0, so the
                ' first map id is "1".
                stSQL = "select nvl(max(TXT_MAP_ID), '0') maxmapid from CONFSYS.WORKFLOW_LOB_GRP_WORKFLOW_MAP "
                dtrmaxid = objDataObject.getSQLDataRow(stSQL)
                If Not IsNothing(dtrmaxid) Then
                    ' A count of 0 means this exact group/LOB/process/workflow combination is new,
                    ' so it is inserted; otherwise the existing map's URL rows are reconciled.
                    If dtrActiveWorkflow("CNT") = 0 Then
                        If boolLVIsSilverlightEnabled Then
                            ' The date text must match DD/MM/YYYY HH24:MI:SS, for example
                            ' 05/03/2024 14:30:00, or TO_DATE fails and the Catch rolls back.
                            stSQL = "insert into CONFSYS.WORKFLOW_LOB_GRP_WORKFLOW_MAP (TXT_GRP_ID,TXTLOB_ID,TXT_PROCESS_ID,TXT_WORKFLOW_ID,NUM_INSERT_TRANS_ID,TXT_MAP_ID,NUM_IS_SILVERLIGHT,DAT_INSERT_DATE) values('" & Replace(strLVGroupID, "'", "''") & "','" & Replace(strLVLOBID, "'", "''") & "','" & Replace(strLVProcessID, "'", "''") & "','" & Replace(strLVWorkflowID, "'", "''") & "'," & numLVInsertTransID & ",'" & (Convert.ToDecimal(dtrmaxid("maxmapid")) + 1).ToString & "',1,TO_DATE('" & Replace(dtLVInsertDate, "'", "''") & "','DD/MM/YYYY HH24:MI:SS'))"
                            objDataObject.ExecuteSQL(stSQL)
                            If objDataObject.ErrorMessage <> "" Then Throw New Exception(objDataObject.ErrorMessage)
                            If Not arrChildgroup Is Nothing Then
                                ' UBound reads the first dimension, so a one-row array (upper
                                ' bound 0) adds no child rows.
                                If UBound(arrChildgroup) <> 0 Then
                                    ' The last index is never reached; an array with upper bound 2
                                    ' processes rows 0 and 1 only.
                                    For I = 0 To UBound(arrChildgroup) - 1
                                        ' Child rows are keyed to the map id just inserted,
                                        ' recomputed here as max plus one, not to column 0 of the
                                        ' array.
                                        stSQL = " select count(1) ChildCNT from CONFSYS.WF_SILVERLIGHT_WORKFLOW_MAP where TXT_MAP_ID ='" & (Convert.ToDecimal(dtrmaxid("maxmapid")) + 1).ToString & "' and NUM_PRODUCT_CODE = " & (Convert.ToDecimal(arrChildgroup(I, 2))) & ""
                                        dtrActiveWorkflow = objDataObject.getSQLDataRow(stSQL)
                                        If Not IsNothing(dtrActiveWorkflow) Then
                                            ' Only missing product codes are inserted; a child row
                                            ' that already exists for this map id and product is
                                            ' left unchanged.
                                            If dtrActiveWorkflow("ChildCNT") = 0 Then
                                                stSQL = "insert into CONFSYS.WF_SILVERLIGHT_WORKFLOW_MAP(TXT_MAP_ID,TXT_SILVERLIGHT_URL,NUM_PRODUCT_CODE) values('" & (Convert.ToDecimal(dtrmaxid("maxmapid")) + 1).ToString & "','" & Replace(arrChildgroup(I, 1).ToString, "'", "''") & "'," & (Convert.ToDecimal(arrChildgroup(I, 2))) & ")"
                                                objDataObject.ExecuteSQL(stSQL)
                                                If objDataObject.ErrorMessage <> "" Then Throw New Exception(objDataObject.ErrorMessage)
                                            End If
                                        Else
                                            ' A missing count row aborts the whole save, including
                                            ' the parent insert above.
                                            objDataObject.RollBackTransaction()
                                            strLVErrMsg = objDataObject.ErrorMessage
                                            Return 0
                                        End If
                                    Next
                                End If
                            End If
                        Else
                            ' This insert does not throw on error; the ErrorMessage check after
                            ' the If decides between commit and rollback.
                            stSQL = "insert into CONFSYS.WORKFLOW_LOB_GRP_WORKFLOW_MAP (TXT_GRP_ID,TXTLOB_ID,TXT_PROCESS_ID,TXT_WORKFLOW_ID,NUM_INSERT_TRANS_ID,TXT_MAP_ID,NUM_IS_SILVERLIGHT,DAT_INSERT_DATE) values('" & Replace(strLVGroupID, "'", "''") & "','" & Replace(strLVLOBID, "'", "''") & "','" & Replace(strLVProcessID, "'", "''") & "','" & Replace(strLVWorkflowID, "'", "''") & "'," & numLVInsertTransID & ",'" & (Convert.ToDecimal(dtrmaxid("maxmapid")) + 1).ToString & "',0,TO_DATE('" & Replace(dtLVInsertDate, "'", "''") & "','DD/MM/YYYY HH24:MI:SS'))"
                            objDataObject.ExecuteSQL(stSQL)
                        End If
                        If objDataObject.ErrorMessage = "" Then
                            objDataObject.CommitTransaction()
                            Return 1
                        Else
                            objDataObject.RollBackTransaction()
                            strLVErrMsg = objDataObject.ErrorMessage
                            Return 0
                        End If
                    Else
                        ' With Silverlight off, an existing combination is left as it is and the
                        ' method still commits and returns 1.
                        If boolLVIsSilverlightEnabled = True Then
                            If Not arrChildgroup Is Nothing Then
                                If UBound(arrChildgroup) <> 0 Then
                                    stSQL = "update CONFSYS.WORKFLOW_LOB_GRP_WORKFLOW_MAP set NUM_IS_SILVERLIGHT=1 where TXT_MAP_ID='" & Replace(arrChildgroup(I, 0).ToString, "'", "''") & "'"
                                    objDataObject.ExecuteSQL(stSQL)
                                    If objDataObject.ErrorMessage <> "" Then Throw New Exception(objDataObject.ErrorMessage)

                                    ' Existing child rows are captured before the upserts below,
                                    ' so the delete pass afterwards compares the array against the
                                    ' state as it was before this call.
                                    dtChildProd = objDataObject.getSQLDataTable("select TXT_MAP_ID,NUM_PRODUCT_CODE from CONFSYS.WF_SILVERLIGHT_WORKFLOW_MAP where TXT_MAP_ID='" & Replace(arrChildgroup(I, 0).ToString, "'", "''") & "'")
                                    ' Each array row is upserted by map id plus product code:
                                    ' inserted when absent, otherwise its URL is overwritten.
                                    For I = 0 To UBound(arrChildgroup) - 1
                                        stSQL = " select count(1) ChildCNT from CONFSYS.WF_SILVERLIGHT_WORKFLOW_MAP where TXT_MAP_ID ='" & Replace(arrChildgroup(I, 0).ToString, "'", "''") & "' and NUM_PRODUCT_CODE = " & (Convert.ToDecimal(arrChildgroup(I, 2))) & ""
                                        dtrActiveWorkflow = objDataObject.getSQLDataRow(stSQL)
                                        If Not IsNothing(dtrActiveWorkflow) Then
                                            If dtrActiveWorkflow("ChildCNT") = 0 Then
                                                stSQL = "insert into CONFSYS.WF_SILVERLIGHT_WORKFLOW_MAP(TXT_MAP_ID,TXT_SILVERLIGHT_URL,NUM_PRODUCT_CODE) values('" & Replace(arrChildgroup(I, 0).ToString, "'", "''") & "','" & Replace(arrChildgroup(I, 1).ToString, "'", "''") & "'," & (Convert.ToDecimal(arrChildgroup(I, 2))) & ")"
                                                objDataObject.ExecuteSQL(stSQL)
                                                If objDataObject.ErrorMessage <> "" Then Throw New Exception(objDataObject.ErrorMessage)
                                            Else
                                                stSQL = "update CONFSYS.WF_SILVERLIGHT_WORKFLOW_MAP  set TXT_SILVERLIGHT_URL='" & Replace(arrChildgroup(I, 1).ToString, "'", "''") & "',NUM_PRODUCT_CODE=" & (Convert.ToDecimal(arrChildgroup(I, 2))) & " where TXT_MAP_ID='" & Replace(arrChildgroup(I, 0).ToString, "'", "''") & "' and NUM_PRODUCT_CODE = " & (Convert.ToDecimal(arrChildgroup(I, 2)))
                                                objDataObject.ExecuteSQL(stSQL)
                                                If objDataObject.ErrorMessage <> "" Then Throw New Exception(objDataObject.ErrorMessage)
                                            End If
                                        Else
                                            objDataObject.RollBackTransaction()
                                            strLVErrMsg = objDataObject.ErrorMessage
                                            Return 0
                                        End If
                                    Next
                                    ' Deletes stored child rows whose map id and product code
                                    ' match none of the processed array rows, so the table ends up
                                    ' mirroring the array.
                                    For Each dtrChildRow In dtChildProd.Rows
                                        If (Not arrChildgroup Is Nothing) Then
                                            If (UBound(arrChildgroup) <> 0) Then
                                                ' bln is reset for each stored row; a match on any
                                                ' array row clears it and stops the scan, for
                                                ' example stored product 7 against array products 5
                                                ' and 7 ends with bln False and the row kept.
                                                For I = 0 To UBound(arrChildgroup) - 1
                                                    If dtrChildRow("TXT_MAP_ID") = arrChildgroup(I, 0).ToString And dtrChildRow("NUM_PRODUCT_CODE") = Convert.ToDecimal(arrChildgroup(I, 2)) Then
                                                        bln = False
                                                        Exit For
                                                    Else
                                                        bln = True
                                                    End If
                                                Next
                                            End If
                                        End If
                                        If bln = True Then
                                            stSQL = "delete from CONFSYS.WF_SILVERLIGHT_WORKFLOW_MAP  where  TXT_MAP_ID='" & Replace(dtrChildRow("TXT_MAP_ID").ToString, "'", "''") & "' and NUM_PRODUCT_CODE=" & (Convert.ToDecimal(dtrChildRow("NUM_PRODUCT_CODE"))) & ""
                                            objDataObject.ExecuteSQL(stSQL)
                                            If objDataObject.ErrorMessage <> "" Then Throw New Exception(objDataObject.ErrorMessage)

                                        End If
                                    Next
                                Else
                                    ' With no array at all, every child row of the map id passed
                                    ' in strmapid is removed; an empty strmapid leaves them alone.
                                    If strmapid <> "" Then
                                        stSQL = "delete from CONFSYS.WF_SILVERLIGHT_WORKFLOW_MAP  where  TXT_MAP_ID='" & Replace(strmapid, "'", "''") & "'"
                                        objDataObject.ExecuteSQL(stSQL)
                                        If objDataObject.ErrorMessage <> "" Then Throw New Exception(objDataObject.ErrorMessage)
                                    End If
                                End If
                            End If
                        End If
                        objDataObject.CommitTransaction()
                        Return 1

                    End If
                Else
                    ' Reached when the max-id query returns no row; the transaction is rolled back
                    ' before the message is set.
                    objDataObject.RollBackTransaction()
                    strLVErrMsg = "This combination is already exists"
                    Return 0
                End If
            Else
                ' Returns without rolling back or committing the transaction opened above.
                strLVErrMsg = "Error in Group selection"
                Return 0
            End If
        Catch ex As Exception
            ' Any thrown database error, including those raised from ErrorMessage above, undoes
            ' every write made in this call.
            objDataObject.RollBackTransaction()
            strLVErrMsg = ex.Message
            Return 0
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Returns the full restriction table, or Nothing when the query gives no table or throws.
    ''' </summary>
    Public Function cfGetTransactionRestriction() As DataTable
        Dim dtTransactionRestriction As DataTable
        Dim dtForTransactionRestriction As DataTable
        Dim stSQL As String
        Try
            ' DECODE maps 1 to Y and both 0 and NULL to N, since the empty string is NULL in
            ' Oracle, and the role is uppercased for display.
            stSQL = "SELECT UPPER(TXT_WORKFLOW_ROLE) as TXT_WORKFLOW_ROLE,decode(NUM_IS_RESTRICTED_TRANS,1,'Y',0,'N','','N') as NUM_IS_RESTRICTED_TRANS, decode(NUM_CAN_PARENT_VIEW_TRANS,1,'Y',0,'N','','N') as NUM_CAN_PARENT_VIEW_TRANS FROM WF_ROLEBASED_TRANS_RESTRICTION"
            dtForTransactionRestriction = objDataObject.getSQLDataTable(stSQL)
            If Not IsNothing(dtForTransactionRestriction) Then
                dtTransactionRestriction = dtForTransactionRestriction
                Return dtTransactionRestriction
            Else
                ' dtTransactionRestriction was never assigned on this path, so Nothing is
                ' returned.
                Return dtTransactionRestriction
            End If
        Catch ex As Exception
            dtTransactionRestriction = Nothing
            Return dtTransactionRestriction
        End Try
    End Function
    ''' <summary>
    ''' Returns "1" on success, "0" on a database error or exception, or " Record already exists";
    ''' mode 0 inserts and any other mode updates.
    ''' </summary>
    Public Function cfUpdateorInsertTransactionRestriction(ByVal strRole As String, ByVal numTransactionRestricted As Byte, ByVal numParentViewTransaction As Byte, ByVal mode As Byte) As String
        Dim stSQL As String
        Dim dtrTransactionRestrict As DataRow
        Dim strTransactionResult As String = "0"
        Try
            ' The duplicate check compares the role exactly as given, while the update below
            ' matches UPPER of the stored role, so an update only finds rows when strRole is
            ' passed in upper case.
            If (mode = 0) Then
                stSQL = "select count(1) as recordcount from WF_ROLEBASED_TRANS_RESTRICTION  where TXT_WORKFLOW_ROLE='" & Replace(strRole, "'", "''") & "'"
                dtrTransactionRestrict = objDataObject.getSQLDataRow(stSQL)
                If Not IsNothing(dtrTransactionRestrict) Then
                    ' A nonzero count stops the insert; a missing count row is reported the same
                    ' way at the Else below.
                    If Not dtrTransactionRestrict("recordcount") = 0 Then
                        Return " Record already exists"
                    End If
                    stSQL = "INSERT INTO  WF_ROLEBASED_TRANS_RESTRICTION (TXT_WORKFLOW_ROLE,NUM_IS_RESTRICTED_TRANS,NUM_CAN_PARENT_VIEW_TRANS) values ('" & Replace(strRole, "'", "''") & "'," & numTransactionRestricted & "," & numParentViewTransaction & ")"
                Else
                    Return " Record already exists"
                End If
            Else
                stSQL = "UPDATE  WF_ROLEBASED_TRANS_RESTRICTION SET NUM_IS_RESTRICTED_TRANS=" & numTransactionRestricted & ",NUM_CAN_PARENT_VIEW_TRANS=" & numParentViewTransaction & " where UPPER(TXT_WORKFLOW_ROLE)='" & Replace(strRole, "'", "''") & "'"
            End If
            objDataObject.ExecuteSQL(stSQL)
            If objDataObject.ErrorMessage <> "" Then
                ' The Integer 0 is converted to the string "0" on assignment, so callers receive
                ' "0" or "1" as text.
                strTransactionResult = 0
                Return strTransactionResult
            Else
                strTransactionResult = 1
                Return strTransactionResult
            End If
        Catch ex As Exception
            strTransactionResult = 0
            Return strTransactionResult
        End Try
    End Function
    ''' <summary>
    ''' Returns 1 when the delete raises no error, even if no row matched; 0 on error or exception.
    ''' </summary>
    Public Function cfDeleteTransactionRestriction(ByVal strRole As String, ByVal numTransactionRestricted As Byte, ByVal numParentViewTransaction As Byte) As Integer
        Dim stSQL As String
        Dim i As Integer = 0
        Try

            ' A row is deleted only when both stored flags equal the values passed in, as well as
            ' the role matching in upper case.
            stSQL = "DELETE from  WF_ROLEBASED_TRANS_RESTRICTION WHERE NUM_IS_RESTRICTED_TRANS=" & numTransactionRestricted & " and NUM_CAN_PARENT_VIEW_TRANS=" & numParentViewTransaction & " and UPPER(TXT_WORKFLOW_ROLE)='" & Replace(strRole, "'", "''") & "'"
            i = objDataObject.ExecuteSQL(stSQL)
            If objDataObject.ErrorMessage <> "" Then
                i = 0
                Return i
            Else
                i = 1
                Return i
            End If
        Catch ex As Exception
            i = 0
            Return i
        End Try
    End Function
    ''' <summary>
    ''' Starts from allowed and only turns to denied when the role is restricted and neither
    ''' ownership nor parent-intermediary checks find the transaction.
    ''' </summary>
    Public Function IsAuthorized2Viewtransaction(ByVal strUserid As String, ByVal strUserCode As String, ByVal strRole As String, ByVal strRoleType As String, ByVal strwfTransactionId As String) As Boolean
        Dim blnIsAuthorizedtoView As Boolean = True
        Dim stSQL As String = ""
        Dim stSQLParentCode As String = ""
        Dim stSQLChildCode As String = ""
        Dim dtForResult As New DataTable
        Dim dtForParentResult As New DataTable
        Dim dtForChildResult As New DataTable
        Dim isRestricted As Boolean = False
        Dim isParentCodeViewEnabled As Boolean = False
        ' Quotes are stripped and the role is trimmed and uppercased, so " manager " looks up
        ' MANAGER.
        stSQL = "SELECT NUM_IS_RESTRICTED_TRANS,NUM_CAN_PARENT_VIEW_TRANS FROM WF_ROLEBASED_TRANS_RESTRICTION WHERE UPPER(TXT_WORKFLOW_ROLE)='" & UCase(Replace(strRole, "'", "").Trim()) & "'"
        dtForResult = objDataObject.getSQLDataTable(stSQL)
        If Not IsNothing(dtForResult) Then
            If dtForResult.Rows.Count > 0 Then
                ' Only the first matching row is read; a missing row or NULL flags leave both
                ' restrictions off, so the user is allowed.
                If Not IsDBNull(dtForResult.Rows(0)(0)) Then
                    If dtForResult.Rows(0)(0) = "1" Then
                        isRestricted = True
                    End If
                End If
                If Not IsDBNull(dtForResult.Rows(0)(1)) Then
                    If dtForResult.Rows(0)(1) = "1" Then
                        isParentCodeViewEnabled = True
                    End If
                End If
            End If
        End If
        ' An unrestricted role skips every check below and always returns True.
        If isRestricted Then
            stSQLChildCode = "SELECT COUNT(1) FROM INS.WORKFLOW_TRANSACTION WHERE TXT_WF_TRANS_ID='" & Replace(strwfTransactionId, "'", "''") & "' AND TXT_USER_ID='" & Replace(strUserid, "'", "''") & "'"
            dtForChildResult = objDataObject.getSQLDataTable(stSQLChildCode)
            If Not IsNothing(dtForChildResult) Then
                If dtForChildResult.Rows.Count > 0 Then
                    ' A count of 0 means this user did not raise the transaction; a nonzero count
                    ' leaves the user allowed, and so does a missing result table or row.
                    If dtForChildResult.Rows(0)(0) = "0" Then
                        ' Only INTERMEDIARY role types whose role allows parent viewing get the
                        ' fallback check; every other non-owner of a restricted transaction is
                        ' denied.
                        If (UCase(Replace(strRoleType, "'", "").Trim()) = "INTERMEDIARY") And isParentCodeViewEnabled Then  'Checking the user deals to the current intermediary
                            ' Counts whether the transaction was raised by any intermediary user
                            ' whose code has strUserCode as its parent; a count of 0 denies
                            ' access.
                            stSQLParentCode = "SELECT COUNT(1) FROM INS.WORKFLOW_TRANSACTION WHERE TXT_WF_TRANS_ID='" & Replace(strwfTransactionId, "'", "''") & "' AND TXT_USER_ID IN (SELECT USERID FROM CNFGTR_USER_DTLS WHERE CATEGORY='INTERMEDIARY' AND CODE IN (SELECT TXT_INTERMEDIARY_CD FROM INS.GENMST_INTERMEDIARY WHERE TXT_PARENT_INTERMEDIARY_CD =('" & Replace(strUserCode, "'", "''") & "')))"
                            dtForParentResult = objDataObject.getSQLDataTable(stSQLParentCode)
                            If Not IsNothing(dtForParentResult) Then
                                If dtForParentResult.Rows.Count > 0 Then
                                    If dtForParentResult.Rows(0)(0) = "0" Then
                                        blnIsAuthorizedtoView = False
                                    End If
                                Else
                                    blnIsAuthorizedtoView = False
                                End If
                            Else
                                blnIsAuthorizedtoView = False
                            End If
                        Else
                            blnIsAuthorizedtoView = False
                        End If
                    End If
                End If
            End If
        End If
        Return blnIsAuthorizedtoView
    End Function
    ''' <summary>
    ''' Picks one of five deal queries from the user's role_type and from whether UserCode appears
    ''' as a child intermediary in the deal map; every query joins uw_index_code_map, so deals whose
    ''' product has no prodindex there are left out.
    ''' </summary>
    Public Function cfGetDealDataTable(ByVal UserId As String, ByVal UserCode As String) As DataTable
        ' for a particular user get Deals for which he/she has participated.
        Dim dtrUser As DataRow
        Dim stSQL As String
        Dim dtDealData As New DataTable
        ' If the user row is not found, the plain query at the bottom is used: successful deals
        ' where UserCode is the intermediary.
        stSQL = "select role_type  from cnfgtr_user_mstr where userid='" & Replace(UserId, "'", "''") & "'"
        dtrUser = objDataObject.getSQLDataRow(stSQL)
        If Not IsNothing(dtrUser) Then
            stSQL = "select TXT_CHILD_INTERMEDIARY_CD from gen_intr_user_deal_map where TXT_CHILD_INTERMEDIARY_CD = '" & Replace(UserCode, "'", "''") & "'"
            dtDealData = objDataObject.getSQLDataTable(stSQL)
            ' A role_type other than "1" with no child mapping gives the same own-deals query as
            ' an unknown user.
            If dtrUser(0) <> "1" And dtDealData.Rows.Count = 0 Then
                stSQL = "select a.txt_deal_id,a.NUM_PRODUCT_CD,uw.prodindex,a.NUM_BANK_ID,a.NUM_PRIM_MO_EMPLOYEE_NO," _
                & "a.NUM_PRIM_VERTICAL_CD,a.NUM_SEC_MO_EMPLOYEE_NO,a.NUM_SEC_VERTICAL_CD,a.DAT_END_DT " _
                & " from gen_deal_details a , uw_index_code_map uw where (a.txt_intermediary_cd='" & Replace(UserCode, "'", "''") & "') and a.TXT_DEAL_STATUS='SUCCESSFUL' and a.NUM_PRODUCT_CD=uw.prodcode "
            Else
                ' UserCode is mapped as a child intermediary, so deals mapped to it are included.
                If dtDealData.Rows.Count > 0 AndAlso Not IsNothing(dtDealData.Rows(0)(0)) Then
                    stSQL = "select TXT_INTERMEDIARY_CD from gen_deal_details where TXT_INTERMEDIARY_CD = '" & Replace(UserCode, "'", "''") & "'"
                    dtDealData = objDataObject.getSQLDataTable(stSQL)
                    ' When UserCode also owns deals, the result is the union of its own successful
                    ' deals, kept only where it appears as a mapped child, and successful deals
                    ' mapped to it by deal id.
                    If dtDealData.Rows.Count <> 0 Then
                        stSQL = " select a.txt_deal_id,a.NUM_PRODUCT_CD,uw.prodindex,a.NUM_BANK_ID,a.NUM_PRIM_MO_EMPLOYEE_NO," _
                                & "a.NUM_PRIM_VERTICAL_CD,a.NUM_SEC_MO_EMPLOYEE_NO,a.NUM_SEC_VERTICAL_CD,a.DAT_END_DT " _
                                & " FROM gen_deal_details a, gen_intr_user_deal_map b , uw_index_code_map uw WHERE a.NUM_PRODUCT_CD=uw.prodcode and a.TXT_INTERMEDIARY_CD = b.TXT_CHILD_INTERMEDIARY_CD and a.TXT_DEAL_STATUS = 'SUCCESSFUL' and a.TXT_INTERMEDIARY_CD = '" & Replace(UserCode, "'", "''") & "' union select a.txt_deal_id,a.NUM_PRODUCT_CD,uw.prodindex,a.NUM_BANK_ID,a.NUM_PRIM_MO_EMPLOYEE_NO," _
                                & "a.NUM_PRIM_VERTICAL_CD,a.NUM_SEC_MO_EMPLOYEE_NO,a.NUM_SEC_VERTICAL_CD,a.DAT_END_DT" _
                                & " FROM gen_deal_details a, gen_intr_user_deal_map b , uw_index_code_map uw WHERE a.NUM_PRODUCT_CD=uw.prodcode and a.TXT_DEAL_ID = b.TXT_DEAL_ID and a.TXT_DEAL_STATUS = 'SUCCESSFUL' and b.txt_child_intermediary_cd = '" & Replace(UserCode, "'", "''") & "' "
                    Else

                        ' No owned deals: returns every deal mapped to UserCode by deal id, with
                        ' no status filter.
                        stSQL = "select a.txt_deal_id,a.NUM_PRODUCT_CD,uw.prodindex,a.NUM_BANK_ID,a.NUM_PRIM_MO_EMPLOYEE_NO," _
                            & "a.NUM_PRIM_VERTICAL_CD,a.NUM_SEC_MO_EMPLOYEE_NO,a.NUM_SEC_VERTICAL_CD,a.DAT_END_DT" _
                            & " from  gen_deal_details a, gen_intr_user_deal_map b ,uw_index_code_map uw " _
                            & " where a.NUM_PRODUCT_CD=uw.prodcode and  b.TXT_CHILD_INTERMEDIARY_CD = '" & Replace(UserCode, "'", "''") & "' and a.TXT_DEAL_ID = b.TXT_DEAL_ID"

                    End If
                Else
                    ' role_type "1" with no child mapping: returns the successful deals owned by
                    ' UserCode that are mapped to this user id as sub-user.
                    stSQL = "select a.txt_deal_id,a.NUM_PRODUCT_CD,uw.prodindex,a.NUM_BANK_ID,a.NUM_PRIM_MO_EMPLOYEE_NO," _
                    & "a.NUM_PRIM_VERTICAL_CD,a.NUM_SEC_MO_EMPLOYEE_NO,a.NUM_SEC_VERTICAL_CD,a.DAT_END_DT  " _
                    & " from  gen_deal_details a ,gen_intr_user_deal_map b,uw_index_code_map uw where a.NUM_PRODUCT_CD=uw.prodcode and a.txt_deal_id=b.txt_deal_id and a.txt_intermediary_cd='" & Replace(UserCode, "'", "''") & "' and TXT_DEAL_STATUS='SUCCESSFUL' and TXT_SUBUSER_CD='" & Replace(UserId, "'", "''") & "'"
                End If

            End If
        Else

            stSQL = "select a.txt_deal_id,a.NUM_PRODUCT_CD,uw.prodindex,a.NUM_BANK_ID,a.NUM_PRIM_MO_EMPLOYEE_NO," _
                & "a.NUM_PRIM_VERTICAL_CD,a.NUM_SEC_MO_EMPLOYEE_NO,a.NUM_SEC_VERTICAL_CD,a.DAT_END_DT " _
                & " from gen_deal_details a ,uw_index_code_map uw " _
                & "   where a.txt_intermediary_cd='" & Replace(UserCode, "'", "''") & "' and a.NUM_PRODUCT_CD=uw.prodcode and TXT_DEAL_STATUS='SUCCESSFUL' "
        End If
        ' Whichever query was chosen above runs here, and its table is returned as given by
        ' getSQLDataTable.
        dtDealData = objDataObject.getSQLDataTable(stSQL)
        Return dtDealData
    End Function

End Class
