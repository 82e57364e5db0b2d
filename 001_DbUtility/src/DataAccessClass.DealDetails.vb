' Reads deal, office, intermediary, vertical and employee data through the class's objDataObject,
' writes workflow GUID changes to approval requests, and reads a product's package flag. Every
' statement is SQL text built by concatenation, with single quotes in each inserted value doubled
' so the value stays inside its literal. cfDealdetails works as a chain: it resolves a deal id,
' loads that deal's detail row, looks up the names behind the codes it copied, and then finds the
' deal's office. Each step reads values written into the result row by the step before it. The
' other two methods each run a single statement and turn the outcome into a flag.
Partial Public Class DataAccessClass

    ''' <summary>
    ''' Returns a table with exactly one row, because the row is created up front and added at the
    ''' end on every path. Only the deal, intermediary, vertical, employee, cover note, date and
    ''' office columns are filled here. Session, company, user and group columns such as
    ''' WebSessionID, Company_Name and UserRole keep DBNull.
    ''' </summary>
    Public Function cfDealdetails(ByVal ProductCode As String, ByVal UserId As String, ByVal UserCode As String, ByVal DealId As String) As DataTable
        Dim tbl As New DataTable
        Dim Col, Col1, Col2, Col3, Col4, Col5, Col6, Col7, Col8, Col9, Col10, Col11, Col12, Col13, Col14, Col15, Col16, Col17, Col18, Col19, Col20, Col21, Col22, Col23, Col24, Col25, Col26, Col27, Col28, Col29, Col30 As DataColumn
        Dim Col31 As DataColumn

        ' Several Col variables are assigned more than once (Col3, Col4, Col, Col5, Col6). Each
        ' assignment makes a new DataColumn, so reusing a variable does not change columns already
        ' added.
        Col3 = New DataColumn("Office_code", Type.GetType("System.Int32"))
        tbl.Columns.Add(Col3)

        Col4 = New DataColumn("Office_Type", Type.GetType("System.String"))
        tbl.Columns.Add(Col4)

        Col = New DataColumn("WebSessionID", Type.GetType("System.String"))
        tbl.Columns.Add(Col)
        Col9 = New DataColumn("AppSessionID", Type.GetType("System.String"))
        tbl.Columns.Add(Col9)
        Col22 = New DataColumn("AppUserID", Type.GetType("System.String"))
        tbl.Columns.Add(Col22)
        Col5 = New DataColumn("ProductCode", Type.GetType("System.String"))
        tbl.Columns.Add(Col5)
        Col8 = New DataColumn("Company_Name", Type.GetType("System.String"))
        tbl.Columns.Add(Col8)
        Col4 = New DataColumn("Product_Code", Type.GetType("System.String"))
        tbl.Columns.Add(Col4)
        Col2 = New DataColumn("AppUserType", Type.GetType("System.String"))
        tbl.Columns.Add(Col2)
        Col3 = New DataColumn("bankid", Type.GetType("System.Int32"))
        tbl.Columns.Add(Col3)
        Col6 = New DataColumn("dealid", Type.GetType("System.String"))
        tbl.Columns.Add(Col6)
        Col30 = New DataColumn("InterCode", Type.GetType("System.String"))
        tbl.Columns.Add(Col30)
        Col29 = New DataColumn("PriVertCode", Type.GetType("System.Int32"))
        tbl.Columns.Add(Col29)
        Col16 = New DataColumn("PriVertName", Type.GetType("System.String"))
        tbl.Columns.Add(Col16)
        Col26 = New DataColumn("SecndVertCode", Type.GetType("System.Int32"))
        tbl.Columns.Add(Col26)
        Col24 = New DataColumn("SecndVertName", Type.GetType("System.String"))
        tbl.Columns.Add(Col24)
        Col28 = New DataColumn("TertVertCode", Type.GetType("System.Int32"))
        tbl.Columns.Add(Col28)
        Col27 = New DataColumn("TertVertName", Type.GetType("System.String"))
        tbl.Columns.Add(Col27)
        Col17 = New DataColumn("PriMOCode", Type.GetType("System.String"))
        tbl.Columns.Add(Col17)
        Col14 = New DataColumn("PriMOName", Type.GetType("System.String"))
        tbl.Columns.Add(Col14)
        Col25 = New DataColumn("SecMOCode", Type.GetType("System.String"))
        tbl.Columns.Add(Col25)
        Col21 = New DataColumn("SecMOName", Type.GetType("System.String"))
        tbl.Columns.Add(Col21)
        Col1 = New DataColumn("TertMOCode", Type.GetType("System.String"))
        tbl.Columns.Add(Col1)
        Col = New DataColumn("TertMOName", Type.GetType("System.String"))
        tbl.Columns.Add(Col)
        Col5 = New DataColumn("CoverNtDeal", Type.GetType("System.String"))
        tbl.Columns.Add(Col5)
        Col15 = New DataColumn("InterName", Type.GetType("System.String"))
        tbl.Columns.Add(Col15)

        Col23 = New DataColumn("userGroup", Type.GetType("System.String"))
        tbl.Columns.Add(Col23)
        Col6 = New DataColumn("InterEmptag", Type.GetType("System.String"))
        tbl.Columns.Add(Col6)

        Col7 = New DataColumn("UserCode", Type.GetType("System.String"))
        tbl.Columns.Add(Col7)

        Col12 = New DataColumn("UserRole", Type.GetType("System.String"))
        tbl.Columns.Add(Col12)


        Col13 = New DataColumn("UserType", Type.GetType("System.String"))
        tbl.Columns.Add(Col13)

        Col18 = New DataColumn("dealQcStatus", Type.GetType("System.String"))
        tbl.Columns.Add(Col18)
        Col19 = New DataColumn("dealStartDate", Type.GetType("System.DateTime"))
        tbl.Columns.Add(Col19)
        Col20 = New DataColumn("dealEndDate", Type.GetType("System.DateTime"))
        tbl.Columns.Add(Col20)
        Col10 = New DataColumn("IntermediaryCategory", Type.GetType("System.String"))
        tbl.Columns.Add(Col10)
        Col11 = New DataColumn("UserGrpName", Type.GetType("System.String"))
        tbl.Columns.Add(Col11)
        Col31 = New DataColumn("InsuranceSystem", Type.GetType("System.String"))
        tbl.Columns.Add(Col31)
        ' The single result row is filled in stages below and added to tbl only after the office
        ' lookup.
        Dim row As DataRow = tbl.NewRow
        Dim strclientDeal As String = ""
        Dim ClientDetailID As Boolean = False
        Dim TempIntermediaryCode As String
        ' The product code is escaped once here and reused in every query that filters on product.
        Dim pcode As String = Replace(ProductCode, "'", "''")
        Dim tblDealID As DataTable
        Dim DealIDSQL As String
        ' First attempt: a SUCCESSFUL deal for this product where UserCode is itself the
        ' intermediary. A blank or missing DealId widens the search to any such deal.
        If IsNothing(DealId) OrElse DealId.Trim = "" Then
            DealIDSQL = "select txt_deal_id from gen_deal_details where (txt_intermediary_cd='" & Replace(UserCode, "'", "''") & "') and TXT_DEAL_STATUS='SUCCESSFUL' and NUM_PRODUCT_CD ='" & pcode & "'  "
        Else
            DealIDSQL = "select txt_deal_id from gen_deal_details where (txt_intermediary_cd='" & Replace(UserCode, "'", "''") & "') and TXT_DEAL_STATUS='SUCCESSFUL' and NUM_PRODUCT_CD ='" & pcode & "' and txt_deal_id='" & Replace(DealId, "'", "''") & "'"
        End If
        tblDealID = objDataObject.getSQLDataTable(DealIDSQL)
        If Not IsNothing(tblDealID) AndAlso tblDealID.Rows.Count <> 0 Then
            ' With no ORDER BY and several matching deals, whichever row the database returns
            ' first is taken. IIf evaluates both arguments, which is harmless here because both
            ' only read the same cell.
            strclientDeal = Trim(IIf(IsDBNull(tblDealID.Rows(0).Item(0)) = True, "", tblDealID.Rows(0).Item(0)))

            ' This flag makes the detail query below match by UserId's code instead of by
            ' TempIntermediaryCode, which is never assigned on this branch.
            ClientDetailID = True


        Else

            Dim strchild As String
            Dim tblchilddeal As DataTable
            ' Fallback when UserCode has no matching deal: UserCode is treated as a child
            ' intermediary, and its parent code is read from the mapping table. Only the first
            ' mapped parent is used.
            strchild = "Select TXT_INTERMEDIARY_CD from  gen_intr_user_deal_map where TXT_CHILD_INTERMEDIARY_CD ='" & Replace(UserCode, "'", "''") & "'"

            tblchilddeal = objDataObject.getSQLDataTable(strchild)
            If Not IsNothing(tblchilddeal) AndAlso tblchilddeal.Rows.Count > 0 Then
                TempIntermediaryCode = Trim(IIf(IsDBNull(tblchilddeal.Rows(0).Item(0)) = True, "", tblchilddeal.Rows(0).Item(0)))
            Else
                ' With no parent mapping, the code is empty and the deal search below is run with
                ' an empty intermediary code.
                TempIntermediaryCode = ""
            End If
            ' Example: UserCode A1 has no SUCCESSFUL deal for the product, and the map links child
            ' A1 to parent P9. This query then looks for P9's deals, and ClientDetailID stays
            ' False, so the detail query also filters on P9.
            If IsNothing(DealId) OrElse DealId.Trim = "" Then
                DealIDSQL = "select txt_deal_id from gen_deal_details where (txt_intermediary_cd='" & Replace(TempIntermediaryCode, "'", "''") & "') and TXT_DEAL_STATUS='SUCCESSFUL' and NUM_PRODUCT_CD ='" & pcode & "'  "
            Else
                DealIDSQL = "select txt_deal_id from gen_deal_details where (txt_intermediary_cd='" & Replace(TempIntermediaryCode, "'", "''") & "') and TXT_DEAL_STATUS='SUCCESSFUL' and NUM_PRODUCT_CD ='" & pcode & "' and txt_deal_id='" & Replace(DealId, "'", "''") & "'"
            End If
            tblDealID = objDataObject.getSQLDataTable(DealIDSQL)
            ' If this also finds nothing, strclientDeal stays empty. The detail query then filters
            ' on an empty deal id and normally falls to the default branch.
            If Not IsNothing(tblDealID) AndAlso tblDealID.Rows.Count <> 0 Then
                strclientDeal = Trim(IIf(IsDBNull(tblDealID.Rows(0).Item(0)) = True, "", tblDealID.Rows(0).Item(0)))
            End If
        End If


        Dim strsql1 As String
        If ClientDetailID = True Then
            ' Accepts deals held directly by the code mapped to UserId in cnfgtr_user_dtls, or by
            ' any customer code mapped to that intermediary. The Oracle rownum=1 filter limits the
            ' result to at most one row.
            strsql1 = "select distinct txt_deal_id, NUM_PRODUCT_CD,DAT_START_DT, DAT_END_DT,txt_intermediary_cd,username,TXT_COVERNOTE_FLAG,NUM_BANK_ID,NUM_TERT_MO_EMPLOYEE_NO,NUM_TERT_VERTICAL_CD,NUM_PRIM_MO_EMPLOYEE_NO,NUM_PRIM_VERTICAL_CD,NUM_SEC_MO_EMPLOYEE_NO,NUM_SEC_VERTICAL_CD from gen_deal_details,cnfgtr_user_dtls where (txt_intermediary_cd=(select code from cnfgtr_user_dtls where userid='" & Replace(UserId, "'", "''") & "') OR txt_intermediary_cd in (select txt_customer_cd from gen_intermediary_cust_map where txt_intermediary_cd=(select code from cnfgtr_user_dtls where userid='" & Replace(UserId, "'", "''") & "'))) and TXT_DEAL_STATUS='SUCCESSFUL'  and txt_deal_id='" & Replace(strclientDeal, "'", "''") & "' and rownum=1"

        Else
            ' The same detail query as above, but the intermediary is the parent code found from
            ' the child mapping rather than the code mapped to UserId.
            strsql1 = "select distinct txt_deal_id, NUM_PRODUCT_CD,DAT_START_DT, DAT_END_DT,txt_intermediary_cd,username,TXT_COVERNOTE_FLAG,NUM_BANK_ID,NUM_TERT_MO_EMPLOYEE_NO,NUM_TERT_VERTICAL_CD,NUM_PRIM_MO_EMPLOYEE_NO,NUM_PRIM_VERTICAL_CD,NUM_SEC_MO_EMPLOYEE_NO,NUM_SEC_VERTICAL_CD from gen_deal_details,cnfgtr_user_dtls where (txt_intermediary_cd='" & Replace(TempIntermediaryCode, "'", "''") & "' OR txt_intermediary_cd in (select txt_customer_cd from gen_intermediary_cust_map where txt_intermediary_cd='" & Replace(TempIntermediaryCode, "'", "''") & "')) and TXT_DEAL_STATUS='SUCCESSFUL'  and txt_deal_id='" & Replace(strclientDeal, "'", "''") & "' and rownum=1"
        End If
        Dim tbl1 As DataTable
        tbl1 = objDataObject.getSQLDataTable(strsql1)

        ' With no detail table or no detail row, the ids and codes default to 0 or "" and the
        ' names to "". The cover note flag and deal dates are not set on this path.
        If IsNothing(tbl1) OrElse tbl1.Rows.Count = 0 Then
            row.Item("bankid") = 0
            row.Item("dealid") = ""
            ' InterCode and the three MO code columns are String columns, so the 0 assigned to
            ' them is stored as the text "0". The vertical codes and bankid are Int32 columns and
            ' hold the number 0.
            row.Item("InterCode") = 0
            row.Item("PriVertCode") = 0
            row.Item("PriVertName") = ""
            row.Item("SecndVertCode") = 0
            row.Item("SecndVertName") = ""
            row.Item("TertVertCode") = 0
            row.Item("TertVertName") = ""
            row.Item("PriMOCode") = 0
            row.Item("PriMOName") = ""
            row.Item("SecMOCode") = 0
            row.Item("SecMOName") = ""
            row.Item("TertMOCode") = 0
            row.Item("TertMOName") = ""


        Else
            ' Only this branch sets CoverNtDeal and the deal dates, so the default branch leaves
            ' them DBNull.
            row.Item("CoverNtDeal") = Trim(IIf(IsDBNull(tbl1.Rows(0).Item("TXT_COVERNOTE_FLAG")) = True, "", tbl1.Rows(0).Item("TXT_COVERNOTE_FLAG")))
            row.Item("dealid") = Trim(IIf(IsDBNull(tbl1.Rows(0).Item("txt_deal_id")) = True, "", tbl1.Rows(0).Item("txt_deal_id")))


            ' A NULL bank id, employee number or vertical code becomes 0. The name lookups below
            ' then search for code "0".
            row.Item("bankid") = IIf(IsDBNull(tbl1.Rows(0).Item("NUM_BANK_ID")) = True, 0, tbl1.Rows(0).Item("NUM_BANK_ID"))
            row.Item("PriMOCode") = IIf(IsDBNull(tbl1.Rows(0).Item("NUM_PRIM_MO_EMPLOYEE_NO")) = True, 0, tbl1.Rows(0).Item("NUM_PRIM_MO_EMPLOYEE_NO"))
            row.Item("PriVertCode") = IIf(IsDBNull(tbl1.Rows(0).Item("NUM_PRIM_VERTICAL_CD")) = True, 0, tbl1.Rows(0).Item("NUM_PRIM_VERTICAL_CD"))
            row.Item("SecMOCode") = IIf(IsDBNull(tbl1.Rows(0).Item("NUM_SEC_MO_EMPLOYEE_NO")) = True, 0, tbl1.Rows(0).Item("NUM_SEC_MO_EMPLOYEE_NO"))
            row.Item("SecndVertCode") = IIf(IsDBNull(tbl1.Rows(0).Item("NUM_SEC_VERTICAL_CD")) = True, 0, tbl1.Rows(0).Item("NUM_SEC_VERTICAL_CD"))
            row.Item("TertVertCode") = IIf(IsDBNull(tbl1.Rows(0).Item("NUM_TERT_VERTICAL_CD")) = True, 0, tbl1.Rows(0).Item("NUM_TERT_VERTICAL_CD"))
            row.Item("TertMOCode") = IIf(IsDBNull(tbl1.Rows(0).Item("NUM_TERT_MO_EMPLOYEE_NO")) = True, 0, tbl1.Rows(0).Item("NUM_TERT_MO_EMPLOYEE_NO"))
            ' The intermediary code from the matched deal row can be a customer code mapped to the
            ' user's intermediary, not the intermediary itself. That depends on which side of the
            ' OR matched.
            row.Item("InterCode") = IIf(IsDBNull(tbl1.Rows(0).Item("txt_intermediary_cd")) = True, 0, tbl1.Rows(0).Item("txt_intermediary_cd"))

            ' The lower-case names resolve to dealStartDate and dealEndDate because DataTable
            ' column lookup falls back to a case-insensitive match. NULL dates are copied as
            ' DBNull rather than defaulted.
            row.Item("dealstartdate") = IIf(IsDBNull(tbl1.Rows(0).Item("dat_start_dt")) = True, DBNull.Value, tbl1.Rows(0).Item("dat_start_dt"))
            row.Item("dealenddate") = IIf(IsDBNull(tbl1.Rows(0).Item("dat_end_dt")) = True, DBNull.Value, tbl1.Rows(0).Item("dat_end_dt"))

            Dim strsqlinter As String
            Dim tblinter As DataTable
            ' The name is looked up from the code just stored in the row, so a NULL code is
            ' searched as "0". A null table or no match gives an empty InterName, and the same
            ' rule holds for each lookup below.
            strsqlinter = "select txt_intermediary_name  from genmst_intermediary  where txt_intermediary_cd='" & Replace(CStr(row.Item("InterCode")), "'", "''") & "'"
            tblinter = objDataObject.getSQLDataTable(strsqlinter)
            If Not IsNothing(tblinter) Then
                If tblinter.Rows.Count > 0 Then
                    row.Item("intername") = IIf(IsDBNull(tblinter.Rows(0).Item("txt_intermediary_name")) = True, "", tblinter.Rows(0).Item("txt_intermediary_name"))
                Else
                    row.Item("intername") = ""
                End If
            Else
                row.Item("intername") = ""
            End If

            Dim strsqlpricmdtvert As String
            Dim tblpricmdtvert As DataTable
            ' The Int32 vertical code is converted back to text and quoted in the SQL, so the
            ' comparison is made against the text form, for example 12 becomes '12'.
            strsqlpricmdtvert = "select TXT_FULL_VERTICAL_DESC from genmst_vertical where NUM_VERTICAL_CD='" & Replace(CStr(row.Item("PriVertCode")), "'", "''") & "'"
            tblpricmdtvert = objDataObject.getSQLDataTable(strsqlpricmdtvert)
            If Not IsNothing(tblpricmdtvert) Then
                If tblpricmdtvert.Rows.Count > 0 Then
                    row.Item("PriVertName") = IIf(IsDBNull(tblpricmdtvert.Rows(0).Item("TXT_FULL_VERTICAL_DESC")) = True, "", tblpricmdtvert.Rows(0).Item("TXT_FULL_VERTICAL_DESC"))

                Else
                    row.Item("PriVertName") = ""
                End If
            Else
                row.Item("PriVertName") = ""
            End If


            Dim strsqlpricmdtemp As String
            Dim tblpricmdtemp As DataTable
            ' Primary, secondary and tertiary MO names all come from genmst_employee, keyed by the
            ' employee numbers copied from the deal row.
            strsqlpricmdtemp = "select TXT_EMPLOYEE_NAME from genmst_employee where NUM_EMPLOYEE_CD='" & Replace(CStr(row.Item("PriMOCode")), "'", "''") & "'"
            tblpricmdtemp = objDataObject.getSQLDataTable(strsqlpricmdtemp)
            If Not IsNothing(tblpricmdtemp) Then
                If tblpricmdtemp.Rows.Count > 0 Then
                    row.Item("PriMOName") = IIf(IsDBNull(tblpricmdtemp.Rows(0).Item("TXT_EMPLOYEE_NAME")) = True, "", tblpricmdtemp.Rows(0).Item("TXT_EMPLOYEE_NAME"))

                Else
                    row.Item("PriMOName") = ""

                End If
            Else
                row.Item("PriMOName") = ""
            End If

            Dim strsqlsecmdtvert As String
            Dim tblsecmdtvert As DataTable
            ' Despite its variable names, this lookup reads an employee name for SecMOName, not a
            ' vertical description.
            strsqlsecmdtvert = "select TXT_EMPLOYEE_NAME from genmst_employee where NUM_EMPLOYEE_CD='" & Replace(CStr(row.Item("SecMOCode")), "'", "''") & "'"
            tblsecmdtvert = objDataObject.getSQLDataTable(strsqlsecmdtvert)
            If Not IsNothing(tblsecmdtvert) Then
                If tblsecmdtvert.Rows.Count > 0 Then
                    row.Item("SecMOName") = IIf(IsDBNull(tblsecmdtvert.Rows(0).Item("TXT_EMPLOYEE_NAME")) = True, "", tblsecmdtvert.Rows(0).Item("TXT_EMPLOYEE_NAME"))

                Else
                    row.Item("SecMOName") = ""
                End If
            Else
                row.Item("SecMOName") = ""
            End If


            Dim strsqltertmdtemp As String
            Dim tbltertmdtemp As DataTable

            strsqltertmdtemp = "select TXT_EMPLOYEE_NAME from genmst_employee where NUM_EMPLOYEE_CD='" & Replace(CStr(row.Item("TertMOCode")), "'", "''") & "'"
            tbltertmdtemp = objDataObject.getSQLDataTable(strsqltertmdtemp)
            If Not IsNothing(tbltertmdtemp) Then
                If tbltertmdtemp.Rows.Count > 0 Then
                    row.Item("TertMOName") = IIf(IsDBNull(tbltertmdtemp.Rows(0).Item("TXT_EMPLOYEE_NAME")) = True, "", tbltertmdtemp.Rows(0).Item("TXT_EMPLOYEE_NAME"))

                Else
                    row.Item("TertMOName") = ""
                End If
            Else
                row.Item("TertMOName") = ""
            End If

            Dim strsqltertmdtvert As String
            Dim tbltertmdtvert As DataTable
            ' The tertiary vertical name is resolved before the secondary one. The order does not
            ' matter, because each lookup reads only its own code column.
            strsqltertmdtvert = "select TXT_FULL_VERTICAL_DESC from genmst_vertical where NUM_VERTICAL_CD='" & Replace(CStr(row.Item("TertVertCode")), "'", "''") & "'"
            tbltertmdtvert = objDataObject.getSQLDataTable(strsqltertmdtvert)
            If Not IsNothing(tbltertmdtvert) Then
                If tbltertmdtvert.Rows.Count > 0 Then
                    row.Item("TertVertName") = IIf(IsDBNull(tbltertmdtvert.Rows(0).Item("TXT_FULL_VERTICAL_DESC")) = True, "", tbltertmdtvert.Rows(0).Item("TXT_FULL_VERTICAL_DESC"))

                Else
                    row.Item("TertVertName") = ""
                End If
            Else
                row.Item("TertVertName") = ""
            End If

            Dim strsqlsecndmdtvert As String
            Dim tblsecndmdtvert As DataTable
            strsqlsecndmdtvert = "select TXT_FULL_VERTICAL_DESC from genmst_vertical where NUM_VERTICAL_CD='" & Replace(CStr(row.Item("SecndVertCode")), "'", "''") & "'"
            tblsecndmdtvert = objDataObject.getSQLDataTable(strsqlsecndmdtvert)
            If Not IsNothing(tblsecndmdtvert) Then
                If tblsecndmdtvert.Rows.Count > 0 Then
                    row.Item("SecndVertName") = IIf(IsDBNull(tblsecndmdtvert.Rows(0).Item("TXT_FULL_VERTICAL_DESC")) = True, "", tblsecndmdtvert.Rows(0).Item("TXT_FULL_VERTICAL_DESC"))

                Else
                    row.Item("SecndVertName") = ""
                End If
            Else
                row.Item("SecndVertName") = ""
            End If
        End If

        Dim strsql As String
        Dim TblOfficeInfor As DataTable
        ' The office is found through the deal row for this product and the deal id now in the
        ' result row. On the default branch that deal id is empty, so the office columns usually
        ' stay DBNull.
        strsql = "SELECT TXT_OFFICE,NUM_OFFICE_CD,TXT_OFFICE_TYPE FROM GENMST_OFFICE WHERE NUM_OFFICE_CD=(select NUM_OFFICE_CD from gen_deal_details "
        strsql = strsql & "where NUM_PRODUCT_CD='" & pcode & "' " & " and " & "TXT_DEAL_ID='" & Replace(CStr(row.Item("dealid")), "'", "''") & "') "
        TblOfficeInfor = objDataObject.getSQLDataTable(strsql)
        If Not IsNothing(TblOfficeInfor) AndAlso TblOfficeInfor.Rows.Count > 0 Then
            ' Values are read by position, where index 1 is NUM_OFFICE_CD and index 2 is
            ' TXT_OFFICE_TYPE. Reordering the select list would put the wrong values in these
            ' columns.
            row.Item("Office_code") = TblOfficeInfor.Rows(0).Item(1)
            row.Item("office_type") = Trim(TblOfficeInfor.Rows(0).Item(2))
        End If
        ' The row is added on every path, so callers can always read Rows(0) of the result.
        tbl.Rows.Add(row)

        Return tbl

    End Function

    ''' <summary>
    ''' Replaces one workflow approval GUID with another on every CNFGTR_REQUEST row that carries
    ''' it. It also stamps NUM_MODIFY_TRANS_ID with TransId, which is 0 when the caller omits it.
    ''' </summary>
    Public Function UpdateWorkflowIdInApproval(ByVal oldWorkflowID As String, ByVal newWorkflowid As String, Optional ByVal TransId As Decimal = 0) As Integer
        Dim intCount As Integer = 0
        Try
            ' TransId is written into the statement as an unquoted number, while both GUIDs are
            ' quoted with their single quotes doubled.
            Dim sql As String = " UPDATE CNFGTR_REQUEST SET TXT_WORKFLOW_APPR_GUID='" & Replace(newWorkflowid, "'", "''") & "',NUM_MODIFY_TRANS_ID=" & TransId & " where TXT_WORKFLOW_APPR_GUID='" & Replace(oldWorkflowID, "'", "''") & "'"
            intCount = objDataObject.ExecuteSQL(sql)
            ' The return value comes from objDataObject.ErrorMessage, not from the count
            ' ExecuteSQL returns. For example, an update that matches no rows and reports no error
            ' still returns 1.
            If objDataObject.ErrorMessage <> "" Then
                Return 0
            Else
                Return 1
            End If
        Catch ex As Exception
            ' An exception from building or running the update is rethrown to the caller instead
            ' of being turned into a 0.
            Throw ex
        Finally
        End Try
        Return intCount
    End Function


    ''' <summary>
    ''' Returns True only when the node configuration row for this product index, under prop_id
    ''' '45', has a default value that reads as true.
    ''' </summary>
    Public Function IsPackageProduct(ByVal ProductIndex As String) As Boolean
        Dim dblType As Boolean
        Dim tbl As New DataTable

        dblType = False
        ' Oracle's DECODE maps a trimmed, upper-cased defval of TRUE or 1 to '1' and every other
        ' value to '0'. For example, ' true ' gives '1', and 'yes' or NULL gives '0'.
        Dim SQL As String = " SELECT DECODE(UPPER(TRIM(defval)),'TRUE','1','1','1','0') FROM cnfgtr_node_dtls WHERE prop_id='45' AND nodeindx='" & Replace(ProductIndex, "'", "''") & "'"
        Dim row As DataRow = objDataObject.getSQLDataRow(SQL)
        ' The string '1' is compared with the number 1 under VB's conversion rules. A missing row
        ' leaves the result False.
        If Not IsNothing(row) AndAlso row(0) = 1 Then
            dblType = True
        End If

        Return dblType
    End Function

End Class
