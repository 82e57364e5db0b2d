Imports System
Imports System.Data
Imports System.Data.OleDb
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Net.Mail
Imports adodb

Imports LoggingUtility.LogCentral

Imports System.Data.OracleClient
Imports LoggingUtility

Partial Public Class DataAccessClass


#Region "Configurator Functions"

    ''' <summary>
    ''' Builds and runs a parameterised Oracle search for proposals or policies of one product.
    ''' Three rows of CNFGTR_PARAMETER_TABLE are read first and shape the filters. The PROPOSAL and
    ''' POLICY branches differ only in whether sqlCondition is matched against NUM_REFERENCE_NUMBER
    ''' or TXT_POLICY_NO_CHAR. Query errors are rethrown to the caller, unlike most lookups in this
    ''' region, which return Nothing or "" instead.
    ''' </summary>
    Public Function cfGetProposalOrPolicy(ByVal SearchCat As String, ByVal sqlCondition As String, ByVal productIndex As String, ByVal declarationType As String, ByVal UserCode As String, ByVal UserType As String, ByVal ModeOfOperation As String) As DataTable
        'NOTE: In this function when Proposal option is selected for search by, it will serch the record on prop_reference no. and if Policy option is selected for search by, it will serch the record on Policy no.
        Dim sqlQuery As String = String.Empty
        ' True keeps the A.TXT_ACTIVE_FLAG = 'YES' filter. It is cleared only when both the mode
        ' of operation and the user type appear in their configured parameter values, so those
        ' callers can also reach rows that are not active.
        Dim blnIsFetchAllRecords As Boolean = True
        Dim dtProposal As DataTable = Nothing
        Dim strMOPToProcedTraOnCancelPol As String = String.Empty
        Dim strCatToProcedTranCancelPol As String = String.Empty
        Dim IsTranViewByUsrInSameGrp As Boolean = False
        ' Collects placeholder name and value pairs as the query text is built, and is passed with
        ' the finished query to getSQLDataTable.
        Dim lstParams As New System.Collections.Generic.List(Of KeyValuePair(Of String, String))

        ' A missing parameter row or a Nothing table leaves the string empty. An empty string's
        ' Contains is False for any non-empty argument, so the active-only filter then stays on.
        sqlQuery = "SELECT PARAM_VALUE FROM CONFSYS.CNFGTR_PARAMETER_TABLE WHERE PARAM_CODE='MOPToProcedTraOnCancelPol'"
        dtProposal = objDataObject.getSQLDataTable(sqlQuery)
        If Not IsNothing(dtProposal) AndAlso dtProposal.Rows.Count > 0 Then
            strMOPToProcedTraOnCancelPol = Convert.ToString(dtProposal.Rows(0).Item("PARAM_VALUE"))
        End If

        sqlQuery = "SELECT PARAM_VALUE FROM CONFSYS.CNFGTR_PARAMETER_TABLE WHERE PARAM_CODE='CatToProcedTranCancelPol'"
        dtProposal = objDataObject.getSQLDataTable(sqlQuery)
        If Not IsNothing(dtProposal) AndAlso dtProposal.Rows.Count > 0 Then
            strCatToProcedTranCancelPol = Convert.ToString(dtProposal.Rows(0).Item("PARAM_VALUE"))
        End If


        ' Only the text TRUE, in any letter case, turns on the distribution-channel join. Any
        ' other value, a missing row or a Nothing table leaves the flag False.
        sqlQuery = "SELECT PARAM_VALUE FROM CONFSYS.CNFGTR_PARAMETER_TABLE WHERE PARAM_CODE='IsTranViewByUsrInSameGrp'"
        dtProposal = objDataObject.getSQLDataTable(sqlQuery)
        If Not IsNothing(dtProposal) AndAlso dtProposal.Rows.Count > 0 Then
            If Convert.ToString(dtProposal.Rows(0).Item("PARAM_VALUE")).ToUpper() = "TRUE" Then
                IsTranViewByUsrInSameGrp = True
            End If
        End If

        ' dtProposal served only the parameter reads; from here sqlQuery is rebuilt from empty for
        ' the search itself.
        sqlQuery = ""

        ' SearchCat is upper-cased, so Proposal and PROPOSAL both match. Any other value matches
        ' no case, leaving sqlQuery empty and lstParams with no entries when the query runs.
        Select Case UCase(SearchCat)
            Case "PROPOSAL"
                sqlQuery = sqlQuery & " SELECT A.NUM_REFERENCE_NUMBER REFERENCE_NUMBER, TO_CHAR (A.DAT_REFERENCE_DATE) REFERENCE_DATE, A.TXT_CUSTOMER_NAME CUSTOMER_NAME, A.TXT_POLICY_NO_CHAR POLICY_NO, A.TXT_COVERNOTE_NO COVERNOTE_NO"
                sqlQuery = sqlQuery & " FROM GEN_PROP_INFORMATION_TAB A, CNFGTR_D_ALL_TRANSACTIONS B"

                ' DISTRIBUTION_CHANNEL_TAB is added under alias F only when the flag is on. Its
                ' join conditions are appended further down under the same flag. Both parts must
                ' change together, or the query gains an unjoined table or refers to an alias that
                ' is not in the FROM list.
                If IsTranViewByUsrInSameGrp Then
                    sqlQuery = sqlQuery & " , DISTRIBUTION_CHANNEL_TAB  F"
                End If

                sqlQuery = sqlQuery & " WHERE A.NUM_REFERENCE_NUMBER = B.TRANS_ID"
                sqlQuery = sqlQuery & " and a.dat_reference_date=b.trans_date"
                sqlQuery = sqlQuery & " AND A.NUM_POLCIY_NO <> 0"
                ' The search value is bound as a parameter, not concatenated into the text.
                ' productIndex is upper-cased before it is bound.
                lstParams.Add(New KeyValuePair(Of String, String)(":sqlCondition", sqlCondition))
                sqlQuery = sqlQuery & " AND (A.NUM_REFERENCE_NUMBER = :sqlCondition)"
                lstParams.Add(New KeyValuePair(Of String, String)(":PRODUCTINDEX", UCase(productIndex)))
                sqlQuery = sqlQuery & " AND A.TXT_PRODUCT_INDEX = :PRODUCTINDEX"
                ' Only the exact, case-sensitive text Cancel Declaration selects this path. It
                ' takes the statuses configured for DECLARATIONCANCELLATION on this product,
                ' resolved through UW_INDEX_CODE_MAP, and excludes rows already in that mode.
                ' :PRODUCTINDEX then appears twice in the query but is added to the list once.
                If declarationType = "Cancel Declaration" Then
                    sqlQuery = sqlQuery & " AND B.STATUS IN (SELECT TXT_STATUS FROM CNFGTR_MODEOPER_STATUS WHERE TXT_PRODUCT_CODE = (SELECT PRODCODE FROM UW_INDEX_CODE_MAP WHERE PRODINDEX = :PRODUCTINDEX) AND TXT_MODEOPERATION = 'DECLARATIONCANCELLATION')"
                    sqlQuery = sqlQuery & " AND A.TXT_MODEOFOPERATION <> 'DECLARATIONCANCELLATION'"
                Else
                    ' Every other declaration type is limited to the listed statuses; the QUOTE
                    ' exclusion is already implied by the IN list.
                    sqlQuery = sqlQuery & " AND B.STATUS <> 'QUOTE'"
                    sqlQuery = sqlQuery & " AND B.STATUS IN ('NC','RC','EC','ECNR','ERF','DC')" '17-Sep-2015 'DC' added to access proposals cancelled for all ages 
                End If

                sqlQuery = sqlQuery & " AND B.ACTIVE_FLAG = 'A'"
                ' Contains is a substring test, not a list lookup. If a stored value were ABC,XYZ,
                ' a ModeOfOperation of XYZ would match, and so would B. An empty ModeOfOperation
                ' or UserType always matches. Both tests must pass to drop the active-only filter.
                If strMOPToProcedTraOnCancelPol.Contains(ModeOfOperation) AndAlso strCatToProcedTranCancelPol.Contains(UserType) Then
                    blnIsFetchAllRecords = False
                End If


                If blnIsFetchAllRecords Then
                    sqlQuery = sqlQuery & " AND A.TXT_ACTIVE_FLAG = 'YES'"
                End If

                If IsTranViewByUsrInSameGrp Then
                    sqlQuery = sqlQuery & " AND A.NUM_REFERENCE_NUMBER = F.NUM_REFERENCE_NUMBER "
                    sqlQuery = sqlQuery & " and a.dat_reference_date= f.dat_reference_date "
                End If

                ' This comparison is case-sensitive and applies only when the group flag is on. An
                ' intermediary then sees rows whose channel code is its own UserCode, or any
                ' TXT_INTERMEDIARY_CD that GEN_INTR_USER_DEAL_MAP maps with UserCode as
                ' TXT_CHILD_INTERMEDIARY_CD. Other user types get no channel filter.
                If UserType = "INTERMEDIARY" Then
                    If IsTranViewByUsrInSameGrp Then
                        sqlQuery = sqlQuery & " and ( F.TXT_INTERMEDIARY_CODE = :UserCode or  F.TXT_INTERMEDIARY_CODE IN(select TXT_INTERMEDIARY_CD from GEN_INTR_USER_DEAL_MAP where TXT_CHILD_INTERMEDIARY_CD = :UserCode))"
                        ' :UserCode is added only here, so the list holds it exactly when the
                        ' placeholder is in the text. The placeholder appears twice but is added
                        ' once.
                        lstParams.Add(New KeyValuePair(Of String, String)(":UserCode", UserCode))
                    End If

                End If

                ' Oracle applies ROWNUM while rows are being selected, and no ORDER BY is given.
                ' At most 30 matching rows come back, in no defined order.
                sqlQuery = sqlQuery & " AND ROWNUM <= 30"
            ' Built the same way as the PROPOSAL branch except for the column matched to the
            ' search value, so any filter change has to be made in both branches.
            Case "POLICY"
                sqlQuery = sqlQuery & " SELECT A.NUM_REFERENCE_NUMBER REFERENCE_NUMBER, TO_CHAR (A.DAT_REFERENCE_DATE) REFERENCE_DATE, A.TXT_CUSTOMER_NAME CUSTOMER_NAME, A.TXT_POLICY_NO_CHAR POLICY_NO, A.TXT_COVERNOTE_NO COVERNOTE_NO"
                sqlQuery = sqlQuery & " FROM GEN_PROP_INFORMATION_TAB A, CNFGTR_D_ALL_TRANSACTIONS B"

                If IsTranViewByUsrInSameGrp Then
                    sqlQuery = sqlQuery & " , DISTRIBUTION_CHANNEL_TAB  F"
                End If


                sqlQuery = sqlQuery & " WHERE A.NUM_REFERENCE_NUMBER = B.TRANS_ID"
                sqlQuery = sqlQuery & " and a.dat_reference_date=b.trans_date"
                sqlQuery = sqlQuery & " AND A.NUM_POLCIY_NO <> 0"
                lstParams.Add(New KeyValuePair(Of String, String)(":sqlCondition", sqlCondition))
                sqlQuery = sqlQuery & " AND (A.TXT_POLICY_NO_CHAR = :sqlCondition)"
                lstParams.Add(New KeyValuePair(Of String, String)(":PRODUCTINDEX", UCase(productIndex)))
                sqlQuery = sqlQuery & " AND A.TXT_PRODUCT_INDEX = :PRODUCTINDEX"
                If declarationType = "Cancel Declaration" Then
                    sqlQuery = sqlQuery & " AND B.STATUS IN (SELECT TXT_STATUS FROM CNFGTR_MODEOPER_STATUS WHERE TXT_PRODUCT_CODE = (SELECT PRODCODE FROM UW_INDEX_CODE_MAP WHERE PRODINDEX = :PRODUCTINDEX) AND TXT_MODEOPERATION = 'DECLARATIONCANCELLATION')"
                    sqlQuery = sqlQuery & " AND A.TXT_MODEOFOPERATION <> 'DECLARATIONCANCELLATION'"
                Else
                    sqlQuery = sqlQuery & " AND B.STATUS <> 'QUOTE'"
                    sqlQuery = sqlQuery & " AND B.STATUS IN ('NC','RC','EC','ECNR','ERF','DC')" '17-Sep-2015 'DC' added to access proposals cancelled for all ages 
                End If

                sqlQuery = sqlQuery & " AND B.ACTIVE_FLAG = 'A'"
                If strMOPToProcedTraOnCancelPol.Contains(ModeOfOperation) AndAlso strCatToProcedTranCancelPol.Contains(UserType) Then
                    blnIsFetchAllRecords = False
                End If

                If blnIsFetchAllRecords Then
                    sqlQuery = sqlQuery & " AND A.TXT_ACTIVE_FLAG = 'YES'"
                End If

                If IsTranViewByUsrInSameGrp Then
                    sqlQuery = sqlQuery & " AND A.NUM_REFERENCE_NUMBER = F.NUM_REFERENCE_NUMBER "
                    sqlQuery = sqlQuery & " and a.dat_reference_date= f.dat_reference_date "
                End If

                If UserType = "INTERMEDIARY" Then
                    If IsTranViewByUsrInSameGrp Then
                        sqlQuery = sqlQuery & " and ( F.TXT_INTERMEDIARY_CODE = :UserCode or F.TXT_INTERMEDIARY_CODE IN(select TXT_INTERMEDIARY_CD from GEN_INTR_USER_DEAL_MAP where TXT_CHILD_INTERMEDIARY_CD = :UserCode))"
                        lstParams.Add(New KeyValuePair(Of String, String)(":UserCode", UserCode))
                    End If

                End If

                sqlQuery = sqlQuery & " AND ROWNUM <= 30"
        End Select

        Try
            ' Throw passes the original exception up unchanged; the Catch adds nothing else.
            Dim dt As DataTable = objDataObject.getSQLDataTable(sqlQuery, lstParams)
            Return dt
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns only the reference number of matching active rows (TXT_ACTIVE_FLAG = 'YES') for the
    ''' product. It applies no status, channel or row-count filter, and passes typed OracleParameter
    ''' objects instead of the name and value list.
    ''' </summary>
    Public Function cfGetProposalOrPolicyForView(ByVal SearchCat As String, ByVal sqlCondition As String, ByVal productIndex As String) As DataTable
        'NOTE: In this function when Proposal option is selected for search by, it will serch the record on prop_reference no. and if Policy option is selected for search by, it will serch the record on Policy no.
        Dim sqlQuery As String = String.Empty
        ' An unrecognised SearchCat leaves sqlQuery empty, yet both parameters are still created
        ' and passed.
        Select Case UCase(SearchCat)
            Case "PROPOSAL"
                sqlQuery = sqlQuery & " SELECT NUM_REFERENCE_NUMBER REFERENCE_NUMBER FROM GEN_PROP_INFORMATION_TAB WHERE NUM_REFERENCE_NUMBER=:sqlCondition"
                sqlQuery = sqlQuery & " AND TXT_PRODUCT_INDEX = :productIndex AND TXT_ACTIVE_FLAG = 'YES'"
            Case "POLICY"
                sqlQuery = sqlQuery & " SELECT NUM_REFERENCE_NUMBER REFERENCE_NUMBER FROM GEN_PROP_INFORMATION_TAB WHERE TXT_POLICY_NO_CHAR=:sqlCondition"
                sqlQuery = sqlQuery & " AND TXT_PRODUCT_INDEX = :productIndex AND TXT_ACTIVE_FLAG = 'YES'"
        End Select
        Try
            ' An upper bound of 1 gives two elements, one per placeholder. Both are VarChar, so a
            ' reference number is bound as text.
            Dim paramSqlPolicyVC(1) As OracleParameter
            paramSqlPolicyVC(0) = New OracleParameter(":sqlCondition", OracleType.VarChar)
            paramSqlPolicyVC(1) = New OracleParameter(":productIndex", OracleType.VarChar)
            With paramSqlPolicyVC
                paramSqlPolicyVC(0).Value = sqlCondition
                paramSqlPolicyVC(1).Value = UCase(productIndex)
            End With

            Dim dt As DataTable = objDataObject.getSQLDataTable(sqlQuery, paramSqlPolicyVC)
            Return dt
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the MOPID rows granted to one privilege group for one product. A Nothing result
    ''' falls off the end of the function and so returns Nothing; an error also returns Nothing.
    ''' </summary>
    Public Function cfGetWorkFlowModeOfOperation(ByVal strCVGrpID As String, ByVal strCVProductIndex As String) As DataTable
        Try
            Dim dtWorkFlow As DataTable
            Dim strsql As String
            Dim lstParams As New System.Collections.Generic.List(Of KeyValuePair(Of String, String))
            lstParams.Add(New KeyValuePair(Of String, String)(":GRPID", strCVGrpID))
            lstParams.Add(New KeyValuePair(Of String, String)(":PRODINDX", strCVProductIndex))
            strsql = "SELECT t1.MOPID FROM CONFSYS.CNFGTR_PRIV_GRP_PROD_MOP t1 WHERE t1.GRPID=:GRPID" + " AND t1.PRODINDX=:PRODINDX"
            dtWorkFlow = objDataObject.getSQLDataTable(strsql, lstParams)
            If IsNothing(dtWorkFlow) = False Then
                Return dtWorkFlow
            End If
        Catch ex As Exception

            Return Nothing

        Finally
        End Try
    End Function

    ''' <summary>
    ''' Finds the e-mail address for a proposal through three chained lookups: proposal to deal id,
    ''' deal id to intermediary code, intermediary code to TXT_EMAIL. Each inner subquery is
    ''' compared with =, so Oracle raises an error if one returns more than one row, and the Catch
    ''' turns that into Nothing.
    ''' </summary>
    Public Function cfGetDealEmail(ByVal strProposalNum As String) As DataTable
        Try
            Dim dtWorkFlow As DataTable
            Dim strsql As String
            Dim lstParams As New System.Collections.Generic.List(Of KeyValuePair(Of String, String))
            lstParams.Add(New KeyValuePair(Of String, String)(":PROPOSALNUM", strProposalNum))

            strsql = "select distinct TXT_EMAIL from genmst_intermediary where TXT_INTERMEDIARY_CD =(select distinct TXT_INTERMEDIARY_CD from  gen_deal_details where TXT_DEAL_ID = (select txt_deal_id from gen_prop_information_tab where NUM_REFERENCE_NUMBER = :PROPOSALNUM ))"
            dtWorkFlow = objDataObject.getSQLDataTable(strsql, lstParams)
            If IsNothing(dtWorkFlow) = False Then
                Return dtWorkFlow
            End If
        Catch ex As Exception

            Return Nothing

        Finally
        End Try
    End Function

    ''' <summary>
    ''' Reads TXT_IS_REPETE_STATE for one workflow GUID and the state whose name is given. NULL maps
    ''' to 0, the text 0 maps to 1 and the text 1 maps to 2.
    ''' </summary>
    Public Function cfIsStateVisited(ByVal strLVLinkID As String, ByVal strLVStateName As String) As Integer
        ' return values as follows
        ' 0   =>    DID NOT VERIFY
        ' 1   =>    VERIFIED NO CHANGE(FORWARD)
        ' 2   =>    CHANGE REQUIRED(BACKWARD)

        Try
            Dim dtVisited As DataTable
            Dim strSQL As String
            Dim lstParams As New System.Collections.Generic.List(Of KeyValuePair(Of String, String))
            lstParams.Add(New KeyValuePair(Of String, String)(":LINKID", strLVLinkID))
            lstParams.Add(New KeyValuePair(Of String, String)(":STATENAME", strLVStateName))

            strSQL = "SELECT TXT_IS_REPETE_STATE FROM INS.WORKFLOW_STATE_TRANSITION_DTLS WHERE " & _
            " TXT_WORKFLOW_GUID=:LINKID AND TXT_VISITED_STATE_ID= (Select TXT_STATE_ID From CONFSYS.WORKFLOW_STATE_MASTER Where TXT_STATE_NAME=:STATENAME)"

            dtVisited = objDataObject.getSQLDataTable(strSQL, lstParams)

            ' Only the first row is read. An empty table makes Rows(0) throw, and the Catch
            ' returns 0. Any value other than NULL, 0 or 1 falls through to the end of the
            ' function, which returns the Integer default of 0.
            If IsNothing(dtVisited) = False Then
                If (IsDBNull(dtVisited.Rows(0).Item(0))) Then
                    Return 0
                ElseIf dtVisited.Rows(0).Item(0).ToString = "0" Then
                    Return 1
                ElseIf dtVisited.Rows(0).Item(0).ToString = "1" Then
                    Return 2
                End If
            Else
                Return 0
            End If

        Catch ex As Exception
            Return 0

        Finally
        End Try
    End Function

    ''' <summary>
    ''' Lists LOB directories (dirindx and dircaption) whose index is mapped to module M000004,
    ''' sorted by caption; returns Nothing on error.
    ''' </summary>
    Public Function cfGetLOBDataTable() As DataTable
        Try
            Dim dt As DataTable
            Dim strsql As String
            strsql = "Select dirindx,dircaption from cnfgtr_dir_mstr where dirindx in(select nodeindx from cnfgtr_mod_node_map where modindx='M000004') order by dircaption"
            dt = objDataObject.getSQLDataTable(strsql)
            If IsNothing(dt) = False Then
                Return dt
            End If
        Catch ex As Exception
            Return Nothing
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Returns process names and ids sorted by name, or Nothing if the query fails.
    ''' </summary>
    Public Function cfGetProcessDataTable() As DataTable
        Try
            Dim dt As DataTable
            Dim strsql As String =
            "SELECT TXT_PROCESS_NAME,TXT_PROCESS_ID FROM CONFSYS.WORKFLOW_PROCESS_MASTER ORDER BY TXT_PROCESS_NAME"
            dt = objDataObject.getSQLDataTable(strsql)
            If IsNothing(dt) = False Then
                Return dt
            End If
        Catch ex As Exception
            Return Nothing
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Reads DEFVAL from the cnfgtr_node_dtls row with PROP_ID 37 for this node. The index is
    ''' inlined with its single quotes doubled, so a quote cannot end the literal. No row, a NULL
    ''' value and any error all return "", so callers cannot tell these cases apart.
    ''' </summary>
    Public Function cfGetParentProduct(ByVal strLVProductIndex As String) As String
        Try
            Dim dr As DataRow
            Dim strsql As String =
            "select DEFVAL from cnfgtr_node_dtls WHERE PROP_ID = 37 and NODEINDX = '" & Replace(strLVProductIndex, "'", "''") & "'"

            dr = objDataObject.getSQLDataRow(strsql)
            If IsNothing(dr) = False Then
                If IsDBNull(dr(0)) = False Then
                    Return CStr(dr(0))
                Else
                    Return ""
                End If
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Maps a product index to PRODCODE the same way as cfGetParentProduct, returning "" for no
    ''' row, NULL or an error.
    ''' </summary>
    Public Function cfGetProductCode(ByVal strLVProductIndex As String) As String
        Try
            Dim dr As DataRow
            Dim strsql As String =
            "select PRODCODE from UW_INDEX_CODE_MAP where PRODINDEX = '" & Replace(strLVProductIndex, "'", "''") & "'"


            dr = objDataObject.getSQLDataRow(strsql)
            If IsNothing(dr) = False Then
                If IsDBNull(dr(0)) = False Then
                    Return CStr(dr(0))
                Else
                    Return ""
                End If
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Lists products (index, name, caption and product code) filed under the LOB directory itself
    ''' or under any directory whose PARENTINDX is that LOB, one level down only. It keeps only
    ''' products granted to the group whose CNFGTR_MOD_NODE_MAP row has SHOW_PRODUCT 1. :LOBINDEX is
    ''' used twice, and rows are sorted by caption.
    ''' </summary>
    Public Function cfGetProductDataTable(ByVal strLVLOBIndex As String, ByVal strLVGrpID As String) As DataTable
        Try
            Dim dt As DataTable
            Dim strsql As String
            Dim lstParams As New System.Collections.Generic.List(Of KeyValuePair(Of String, String))
            lstParams.Add(New KeyValuePair(Of String, String)(":GRPID", strLVGrpID))
            lstParams.Add(New KeyValuePair(Of String, String)(":LOBINDEX", strLVLOBIndex))
            strsql = "SELECT T2.NODEINDX,T2.NODENAME,T2.NODECAP,PRODCODE FROM CNFGTR_DIR_PROD_MAP T1,cnfgtr_node_mstr T2,uw_index_code_map T3"
            strsql += " WHERE T1.NODEINDX = T2.NODEINDX AND T1.NODEINDX =T3.PRODINDEX AND T2.NODEINDX in (select PRODINDX FROM cnfgtr_priv_grp_prod_mop T4,CNFGTR_MOD_NODE_MAP T5"
            strsql += " WHERE T4.prodindx = T5.nodeindx AND T5.SHOW_PRODUCT = 1 AND grpid = :GRPID) AND (DIRINDX = :LOBINDEX"
            strsql += " OR DIRINDX IN (select DIRINDX from cnfgtr_dir_map where PARENTINDX =:LOBINDEX)) order by T2.NODECAP"

            dt = objDataObject.getSQLDataTable(strsql, lstParams)
            If IsNothing(dt) = False Then
                Return dt
            End If
        Catch ex As Exception
            Return Nothing
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Returns the FRMINDX of the form with FRMSLNO 1 in the transaction mapped to the product,
    ''' through CNFGTR_TRANS_PROD_MAP. Returns "" for no row, NULL or an error.
    ''' </summary>
    Public Function cfGetFormIndex(ByVal strLVProductIndex As String) As String
        Try
            Dim dr As DataRow
            Dim strsql As String
            strsql = "select FRMINDX from CNFGTR_FRM_SEQ T1,CNFGTR_TRANS_PROD_MAP T2"
            strsql = strsql & " where T1.TRNNO = T2.TRNNO and T1.FRMSLNO = 1 and T2.NODEINDX = '" & Replace(strLVProductIndex, "'", "''") & "'"
            dr = objDataObject.getSQLDataRow(strsql)
            If IsNothing(dr) = False Then
                If IsDBNull(dr(0)) = False Then
                    Return CStr(dr(0))
                Else
                    Return ""
                End If
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        Finally
        End Try
    End Function



    ''' <summary>
    ''' Returns privilege groups sorted by name, or Nothing on error.
    ''' </summary>
    Public Function cfGetGroupDataTable() As DataTable
        Try
            Dim dt As DataTable
            Dim strsql As String =
            "SELECT GRPID,GRPNAME FROM CONFSYS.CNFGTR_GRP_MSTR ORDER BY GRPNAME"
            dt = objDataObject.getSQLDataTable(strsql)
            If IsNothing(dt) = False Then
                Return dt
            End If
        Catch ex As Exception
            Return Nothing
        Finally
        End Try
    End Function


    ''' <summary>
    ''' Resolves the workflow name for a group, LOB and process through a scalar subquery on
    ''' WORKFLOW_MASTER. A NULL name becomes "" through DBNull.ToString. A missing mapping row or an
    ''' error also returns "".
    ''' </summary>
    Public Function cfGetWorkFlowName(ByVal strLVGRPID As String, ByVal strLVLOBID As String, ByVal strLVModuleID As String) As String
        Try
            Dim dr As DataRow
            Dim strsql As String
            strsql = "SELECT (SELECT TXT_WORKFLOW_NAME FROM CONFSYS.WORKFLOW_MASTER a" & _
                            " WHERE a.TXT_WORKFLOW_ID=b.TXT_WORKFLOW_ID) " & _
                            " FROM CONFSYS.WORKFLOW_LOB_GRP_WORKFLOW_MAP b" & _
                            " WHERE TXT_GRP_ID='" & Replace(strLVGRPID, "'", "''") & "' AND TXTLOB_ID='" & Replace(strLVLOBID, "'", "''") & "'" & _
                            " AND TXT_PROCESS_ID='" & Replace(strLVModuleID, "'", "''") & "'"

            dr = objDataObject.getSQLDataRow(strsql)
            If IsNothing(dr) = False Then
                Return dr(0).ToString
            Else
                Return ""
            End If

        Catch ex As Exception
            Return ""
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Calls INS.WORKFLOW_GET_URL_FOR_STATE with the workflow name, state action and workflow GUID
    ''' as inputs, and STATE_URL as an output of up to 2000 characters. It returns the first element
    ''' of the ArrayList from getProcArrayList as the URL, and rethrows any error.
    ''' </summary>
    Public Function cfGetPageURL(ByVal strLVStateAction As String, ByVal strLVWORKFLOWName As String, ByVal strLVGUID_WORKFLOW As String) As String

        Dim strLVPARAM As New ArrayList()

        Try
            Dim LvURLOUT(3) As OracleParameter
            LvURLOUT(0) = New OracleParameter("WORKFLOW_NAME", OracleType.VarChar)
            LvURLOUT(1) = New OracleParameter("STATE_NAME", OracleType.VarChar)
            LvURLOUT(2) = New OracleParameter("WORKFLOW_GUID", OracleType.VarChar)
            ' Only STATE_URL is set to Output; the other three keep the default Input direction.
            LvURLOUT(3) = New OracleParameter("STATE_URL", OracleType.VarChar, 2000)
            With LvURLOUT
                LvURLOUT(0).Value = strLVWORKFLOWName
                LvURLOUT(1).Value = strLVStateAction
                LvURLOUT(2).Value = strLVGUID_WORKFLOW
                LvURLOUT(3).Direction = ParameterDirection.Output
            End With


            strLVPARAM = objDataObject.getProcArrayList("INS.WORKFLOW_GET_URL_FOR_STATE", LvURLOUT)
            Return CStr(strLVPARAM(0))
        Catch ex As Exception
            Throw ex
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Returns the state search name, link id and state name for each link mapped to one workflow
    ''' GUID, joining the mapping rows to the state master on state id; returns Nothing on error.
    ''' </summary>
    Public Function cfGetLinkIDDataTable(ByVal strLVWORKFLOW_GUID As String) As DataTable


        Dim htLVParams As Hashtable = New Hashtable()

        Try

            Dim dt As DataTable
            Dim strsql As String
            Dim lstParams As New System.Collections.Generic.List(Of KeyValuePair(Of String, String))
            lstParams.Add(New KeyValuePair(Of String, String)(":WORKFLOWGUID", strLVWORKFLOW_GUID))
            strsql = "SELECT b.TXT_STATE_SEARCH_NAME,a.TXT_LINK_ID,b.TXT_STATE_NAME FROM INS.WORKFLOW_LINKID_MAPPING a,CONFSYS.WORKFLOW_STATE_MASTER b" & _
            " WHERE a.TXT_LINK_ID_STATE=b.TXT_STATE_ID AND TXT_WORKFLOW_GUID =:WORKFLOWGUID"

            dt = objDataObject.getSQLDataTable(strsql, lstParams)
            If IsNothing(dt) = False Then
                Return dt
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Returns every column of WORKFLOW_MASTER sorted by workflow name, or Nothing on failure.
    ''' </summary>
    Public Function cfGetWorkFlowDataTable() As DataTable
        Try

            Dim dt As DataTable
            Dim strsql As String = "select * from CONFSYS.WORKFLOW_MASTER order by TXT_WORKFLOW_NAME"
            dt = objDataObject.getSQLDataTable(strsql)
            If IsNothing(dt) = False Then
                Return dt
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Returns the states that have a display name and TXT_THRU_PROD_CONFIG 0; the overload below
    ''' narrows this to named states.
    ''' </summary>
    Public Function cfGetStateDataTable() As DataTable
        Try

            Dim dt As DataTable
            Dim strsql As String

            strsql = "select * from CONFSYS.WORKFLOW_STATE_MASTER where TXT_STATE_DISPLAY_NAME is not null and TXT_THRU_PROD_CONFIG=0"


            dt = objDataObject.getSQLDataTable(strsql)
            If IsNothing(dt) = False Then
                Return dt
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        Finally
        End Try
    End Function



    ''' <summary>
    ''' Restricts states to the names placed by BuildQuotedInList inside the IN clause.
    ''' strLVFilterState is tested only for being empty and is never put into the query. When it is
    ''' empty, TXT_THRU_PROD_CONFIG = 0 also applies; any non-empty value drops that condition.
    ''' </summary>
    Public Function cfGetStateDataTable(ByVal strLVInitStateIDs As String, Optional ByVal strLVFilterState As String = "") As DataTable
        Try

            Dim dt As DataTable
            Dim strsql As String
            If strLVFilterState = "" Then
                strsql = "select * from CONFSYS.WORKFLOW_STATE_MASTER where TXT_STATE_DISPLAY_NAME is not null and TXT_THRU_PROD_CONFIG=0" & _
                      " and TXT_STATE_NAME in (" & BuildQuotedInList(strLVInitStateIDs) & ")"
            Else
                strsql = "select * from CONFSYS.WORKFLOW_STATE_MASTER where TXT_STATE_DISPLAY_NAME is not null" & _
                      " and TXT_STATE_NAME in (" & BuildQuotedInList(strLVInitStateIDs) & ")"
            End If

            dt = objDataObject.getSQLDataTable(strsql)
            If IsNothing(dt) = False Then
                Return dt
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        Finally
        End Try
    End Function


#End Region


End Class
