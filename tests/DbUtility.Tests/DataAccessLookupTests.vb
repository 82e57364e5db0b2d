Imports DbUtility
Imports Xunit

' DataAccessClass's proposal, policy, claim and deal lookups (job group 13): proposal 95201 of
' product DACP1 and its endorsement 95202 (policy DAC/POL/1), claim 95131 on that policy, deal
' DACD1 of intermediary DACI2 (user DBU_U1).
Partial Public Class DataAccessConfigurationTests

    Private Shared Sub DacProposals()
        DacProducts()
        ' LIKE '9520_' uses the underscore as a one-character wildcard, so it matches ids 95201
        ' and 95202 and any other five-character id starting 9520, but no longer id.
        For Each strItem As String In {"ins.gen_prop_information_tab WHERE num_reference_number LIKE '9520_'",
                "ins.cnfgtr_d_all_transactions WHERE trans_id LIKE '9520_'", "ins.cnfgtr_tran_stat_hist WHERE transaction_id LIKE '9520_'",
                "ins.cnfgtr_modeoper_status WHERE txt_product_code = '9511'", "ins.claim_info WHERE num_claim_no = 95131",
                "ins.claim_info_details WHERE num_claim_no = 95131", "ins.clause_details_tab WHERE num_reference_number LIKE '9520_'",
                "ins.clause_details_temp WHERE num_reference_number LIKE '9520_'", "ins.condition_details_tab WHERE num_reference_number LIKE '9520_'",
                "ins.condition_details_temp WHERE num_reference_number LIKE '9520_'", "ins.gen_deal_details WHERE txt_deal_id LIKE 'DACD%'",
                "ins.gen_intr_user_deal_map WHERE txt_child_intermediary_cd LIKE 'DACI%'", "ins.genmst_intermediary WHERE txt_intermediary_cd LIKE 'DACI%'",
                "ins.genmst_vertical WHERE num_vertical_cd IN (951, 952)", "ins.genmst_employee WHERE num_employee_cd IN ('95001', '95002')",
                "ins.genmst_office WHERE num_office_cd = 9501", "confsys.cnfgtr_user_dtls WHERE userid LIKE 'DBU_U%'",
                "confsys.cnfgtr_user_mstr WHERE userid LIKE 'DBU_U%'"}
            ' Each entry is a table name followed by its own WHERE clause, so the concatenation
            ' forms a complete DELETE. Running the deletes before the inserts lets the test run
            ' again on the same rows.
            Exec("DELETE FROM " & strItem)
        Next
        ' 95201 is the new-business proposal with covernote and quotation. 95202 is its
        ' endorsement on the same policy DAC/POL/1, with premium 1200 and NULL covernote and
        ' quotation. Both use deal DACD1 and product DACP1.
        Exec("INSERT INTO ins.gen_prop_information_tab (num_reference_number, dat_reference_date, txt_product_index, txt_customer_name, txt_customer_id, " &
             "num_polciy_no, txt_policy_no_char, txt_covernote_no, num_covernote_no, txt_quotation_number, txt_active_flag, txt_deal_id, txt_modeofoperation, " &
             "dat_policy_eff_fromdate, num_total_premium) VALUES " &
             "('95201', '2026-02-01', 'DACP1', 'Dac Customer', 'DACC1', 9513, 'DAC/POL/1', 'DACCN1', 1, 'DACQ1', 'YES', 'DACD1', 'NEWBUSINESS', '2026-02-01', 1000), " &
             "('95202', '2026-03-01', 'DACP1', 'Dac Customer', 'DACC1', 9513, 'DAC/POL/1', NULL, NULL, NULL, 'YES', 'DACD1', 'ENDORSEMENT', '2026-03-01', 1200)")
        ' Status EC on 95202 is the value cfGetProposalStatus is expected to return for it.
        Exec("INSERT INTO ins.cnfgtr_d_all_transactions (trans_id, status, active_flag, trans_date, prod_indx) VALUES ('95201', 'NC', 'A', '2026-02-01', 'DACP1'), ('95202', 'EC', 'A', '2026-03-01', 'DACP1')")
        ' Pairs 95202 with 95201, the link the test expects cfGetPreviusReferenceNo to follow from
        ' the endorsement back to the proposal.
        Exec("INSERT INTO ins.cnfgtr_tran_stat_hist VALUES ('95202', '95201')")
        ' Ties mode DECLARATIONCANCELLATION to status EC for product 9511. With the "Cancel
        ' Declaration" filter, only 95202, the EC row, is expected back.
        Exec("INSERT INTO ins.cnfgtr_modeoper_status VALUES ('9511', 'DECLARATIONCANCELLATION', 'EC')")
        ' Amounts 500 + 200 = 700 give the settlement total expected later. The highest
        ' second-column value here is 1, matching the 1 in "DAC/POL/1:1:700".
        Exec("INSERT INTO ins.claim_info VALUES (95131, 0, 'DAC/POL/1', 500), (95131, 1, 'DAC/POL/1', 200)")
        ' Amounts 300 + 100 = 400 give the intimation total expected later. The highest
        ' second-column value here is 2, matching "DAC/POL/1:2:400".
        Exec("INSERT INTO ins.claim_info_details VALUES (95131, 1, 300), (95131, 2, 100)")
        ' Temp clause rows for 95201, dated 2026-02-01. The end of the test expects both to move
        ' into clause_details_tab.
        Exec("INSERT INTO ins.clause_details_temp VALUES ('95201', '2026-02-01', 'CL1', 'Clause one'), ('95201', '2026-02-01', 'CL2', 'Clause two')")
        Exec("INSERT INTO ins.condition_details_temp VALUES ('95201', '2026-02-01', 'CO1', 'Condition one')")
        ' DACD1 is SUCCESSFUL with product 9511 and both officer/vertical pairs. DACD2 is FAILED
        ' with a NULL secondary pair. Every deal lookup below expects only DACD1.
        Exec("INSERT INTO ins.gen_deal_details (txt_deal_id, txt_intermediary_cd, num_product_cd, txt_deal_status, dat_start_dt, dat_end_dt, txt_covernote_flag, " &
             "num_bank_id, num_office_cd, num_prim_mo_employee_no, num_prim_vertical_cd, num_sec_mo_employee_no, num_sec_vertical_cd) VALUES " &
             "('DACD1', 'DACI2', 9511, 'SUCCESSFUL', '2026-01-01', '2026-12-31', 'Y', 7, 9501, 95001, 951, 95002, 952), " &
             "('DACD2', 'DACI2', 9512, 'FAILED', '2026-01-01', '2026-12-31', 'N', 7, 9501, 95001, 951, NULL, NULL)")
        Exec("INSERT INTO ins.genmst_intermediary (txt_intermediary_cd, txt_intermediary_name, txt_parent_intermediary_cd) VALUES ('DACI2', 'Dac Agency', 'DACI1')")
        ' Verticals, employees and office named here are the codes in DACD1 that cfDealdetails
        ' should resolve to names, with office type BRANCH.
        Exec("INSERT INTO ins.genmst_vertical VALUES (951, 'Dac Retail'), (952, 'Dac Corporate')")
        Exec("INSERT INTO ins.genmst_employee (num_employee_cd, txt_employee_name) VALUES ('95001', 'Dac Officer'), ('95002', 'Dac Second')")
        Exec("INSERT INTO ins.genmst_office VALUES (9501, 'Dac Office', 'BRANCH')")
        Exec("INSERT INTO confsys.cnfgtr_user_dtls (userid, username, code, category) VALUES ('DBU_U1', 'Dac User', 'DACI2', 'INTERMEDIARY')")
        ' Role type '1' makes DBU_U3 the sub-user case checked at the end of the deal lookups.
        ' DBU_U1 and DBU_U2 have role type '0'.
        Exec("INSERT INTO confsys.cnfgtr_user_mstr (userid, role_type) VALUES ('DBU_U1', '0'), ('DBU_U2', '0'), ('DBU_U3', '1')")
        ' Maps child DACI3 of DACI2 to deal DACD1, so DBU_U2 is expected to reach DACD1 through
        ' DACI3.
        Exec("INSERT INTO ins.gen_intr_user_deal_map VALUES ('DACI2', 'DACI3', 'DACD1')")
        ' Done as an update because the insert's column list leaves txt_subuser_cd out. It marks
        ' DBU_U3 as the sub-user of DACD1.
        Exec("UPDATE ins.gen_deal_details SET txt_subuser_cd = 'DBU_U3' WHERE txt_deal_id = 'DACD1'")
    End Sub

    Private Shared Function Count(ByVal strSQL As String) As Integer
        ' Takes the first column of the row getSQLDataRow returns and converts it with CInt, so it
        ' suits single-value count(*) queries.
        Return CInt(New DataObjectClass().getSQLDataRow(strSQL)(0))
    End Function

    <Fact>
    Public Sub ProposalPolicyClaimAndDealLookups()
        Dim objDAL As New DataAccessClass()
        ' Seeds the rows after the DataAccessClass is built; each lookup below depends on this
        ' data.
        DacProposals()
        ' Passing "dacp1" in lower case still finds 95201, so the product is expected to match
        ' regardless of case.
        Assert.Equal({"95201"}, Rows(objDAL.cfGetProposalOrPolicy("PROPOSAL", "95201", "dacp1", "", "DACI2", "INTERMEDIARY", "NB"), "REFERENCE_NUMBER"))
        ' Looking up by policy number returns both the proposal and its endorsement. OrderBy is
        ' there because the assertion should not depend on row order.
        Assert.Equal({"95201", "95202"}, Rows(objDAL.cfGetProposalOrPolicy("POLICY", "DAC/POL/1", "DACP1", "", "DACI2", "INTERMEDIARY", "NB"), "REFERENCE_NUMBER").OrderBy(Function(x) x))
        Assert.Equal({"95202"}, Rows(objDAL.cfGetProposalOrPolicy("POLICY", "DAC/POL/1", "DACP1", "Cancel Declaration", "DACI2", "INTERMEDIARY", "NB"), "REFERENCE_NUMBER"))
        ' DACP2 has no proposal rows, so the same reference under another product yields an empty
        ' table.
        Assert.Empty(objDAL.cfGetProposalOrPolicy("PROPOSAL", "95201", "DACP2", "", "DACI2", "INTERMEDIARY", "NB").Rows.Cast(Of DataRow))
        Assert.Equal({"95201"}, Rows(objDAL.cfGetProposalOrPolicyForView("PROPOSAL", "95201", "dacp1"), "REFERENCE_NUMBER"))
        Assert.Equal(2, objDAL.cfGetProposalOrPolicyForView("POLICY", "DAC/POL/1", "DACP1").Rows.Count)
        Assert.Equal("95201", objDAL.cfGetPreviusReferenceNo("95202"))
        Assert.Equal("", objDAL.cfGetPreviusReferenceNo("95201"))
        ' The padded " 95202 " still gives EC, so surrounding spaces are expected not to matter.
        ' An unknown id gives "" rather than Nothing.
        Assert.Equal("EC", objDAL.cfGetProposalStatus(" 95202 "))
        Assert.Equal("", objDAL.cfGetProposalStatus("95209"))
        ' The argument is passed with its own quotes. Each row is read as customer id then
        ' customer name.
        Assert.Equal({"DACC1:Dac Customer"}, objDAL.cfGetCustomerDataTable("'95201'").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString() & ":" & r(1).ToString()))
        Assert.Equal({"DACQ1"}, Rows(objDAL.cfCheckDocumentExist("95201"), "TXT_QUOTATION_NUMBER"))
        Assert.Equal({"DAC/POL/1"}, Rows(objDAL.cfCheckEndorsementPolicy("95201"), "TXT_POLICY_NO_CHAR"))
        ' Both rows carry DAC/POL/1, yet only the new-business proposal is expected to yield a
        ' policy here.
        Assert.Empty(objDAL.cfCheckEndorsementPolicy("95202").Rows.Cast(Of DataRow))
        ' With flag "N" the first argument is a reference number; with "Y" it is a workflow
        ' transaction id.
        Assert.Equal({"1200"}, Rows(objDAL.cfGetPolicyDetails("95202", "N"), "NUM_TOTAL_PREMIUM"))

        ' A workflow transaction of the proposal.
        Dim strID As String = NewTransaction("WF_DEMO")
        ' Maps the new workflow id to proposal 95201. The workflow lookups below resolve the
        ' proposal through this mapping.
        objDAL.csGUIDLinkIDMapping(strID, "95201", "WFD_PROPOSAL", "")
        Dim rowProp As DataRow = objDAL.cfGetWorkflowPropDetails(strID, "DBU_SALES")
        Assert.Equal({"95201", "DACP1", "DACD1"}, {rowProp("NUM_REFERENCE_NUMBER").ToString(), rowProp("TXT_PRODUCT_INDEX"), rowProp("TXT_DEAL_ID")})
        ' A fresh transaction with no mapping gives Nothing instead of an empty row.
        Assert.Null(objDAL.cfGetWorkflowPropDetails(NewTransaction("WF_DEMO"), "DBU_SALES"))
        Assert.Equal({"95201:DACP1"}, objDAL.cfGetProposalDetails(strID).Rows.Cast(Of DataRow).Select(Function(r) r("NUM_REFERENCE_NUMBER").ToString() & ":" & r("PROD_INDX").ToString()))
        Assert.Equal({"DAC/POL/1"}, Rows(objDAL.cfGetPolicyDetails(strID, "Y"), "TXT_POLICY_NO_CHAR"))

        ' A workflow transaction of the claim.
        Dim strClaim As String = NewTransaction("WF_DEMO")
        objDAL.csGUIDLinkIDMapping(strClaim, "95131", "WFD_APPROVAL", "")
        ' The same assertions run in both modes. "Y" passes the workflow id mapped to the claim;
        ' "N" passes claim number 95131 directly.
        For Each strWF As String In {"Y", "N"}
            Dim strKey As String = If(strWF = "Y", strClaim, "95131")
            Assert.Equal({"DAC/POL/1:2:400"}, objDAL.cfGetClaimIntimationDetails(strKey, strWF).Rows.Cast(Of DataRow).Select(Function(r) String.Join(":", r.ItemArray)))
            Assert.Equal({"DAC/POL/1:1:700"}, objDAL.cfGetClaimSettlementDetails(strKey, strWF).Rows.Cast(Of DataRow).Select(Function(r) String.Join(":", r.ItemArray)))
            Assert.Equal({"95131"}, objDAL.cfGetNumberAgainstWFID(strKey, strWF).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()))
        Next
        ' Claim number 1 has no rows, so the intimation lookup is expected to return an empty
        ' table.
        Assert.Empty(objDAL.cfGetClaimIntimationDetails("1", "N").Rows.Cast(Of DataRow))
        ' The claim's policy DAC/POL/1 leads back to both the proposal and its endorsement.
        Assert.Equal({"95201", "95202"}, Rows(objDAL.cfGetProposalDetailsForClaim(strClaim), "NUM_REFERENCE_NUMBER").OrderBy(Function(x) x))

        ' Deals of intermediary DACI2 and the details of one.
        Assert.Equal({"DACD1:DACP1"}, objDAL.cfGetDealDataTable("DBU_U1", "DACI2").Rows.Cast(Of DataRow).Select(Function(r) r("TXT_DEAL_ID").ToString() & ":" & r("PRODINDEX").ToString()))
        Assert.Equal({"DACD1:DACP1"}, objDAL.cfGetDealDataTable("DBU_U2", "DACI3").Rows.Cast(Of DataRow).Select(Function(r) r("TXT_DEAL_ID").ToString() & ":" & r("PRODINDEX").ToString()))
        ' A user with no rows still gets DACD1 for intermediary DACI2.
        Assert.Equal({"DACD1:DACP1"}, objDAL.cfGetDealDataTable("DBU_NOBODY", "DACI2").Rows.Cast(Of DataRow).Select(Function(r) r("TXT_DEAL_ID").ToString() & ":" & r("PRODINDEX").ToString()))
        ' A sub-user (role type 1) of DACI2, which is nobody's child: the deals it is mapped to.
        Assert.Equal({"DACD1:DACP1"}, objDAL.cfGetDealDataTable("DBU_U3", "DACI2").Rows.Cast(Of DataRow).Select(Function(r) r("TXT_DEAL_ID").ToString() & ":" & r("PRODINDEX").ToString()))
        ' Product "9511" selects DACD1; DACD2 is product 9512. Row 0 carries the resolved names
        ' read below by column alias.
        Dim rowDeal As DataRow = objDAL.cfDealdetails("9511", "DBU_U1", "DACI2", "").Rows(0)
        Assert.Equal({"DACD1", "DACI2", "Dac Agency", "Dac Retail", "Dac Officer", "Dac Second", "Dac Corporate", "9501", "BRANCH"},
                     {"dealid", "InterCode", "intername", "PriVertName", "PriMOName", "SecMOName", "SecndVertName", "Office_code", "Office_Type"}.Select(Function(c) rowDeal(c).ToString()))

        ' Clauses and conditions saved from their temp copies.
        Assert.Equal("success", objDAL.cfInsertClauseDetailsFromTemp("95201", "2026-02-01"))
        Assert.Equal("success", objDAL.cfInsertConditionDetailsFromTemp("95201", "2026-02-01"))
        ' Two clause rows moved and none left in temp show the copy and the clearing both ran; the
        ' condition counts check the same for its single row.
        Assert.Equal(2, Count("SELECT count(*) FROM ins.clause_details_tab WHERE num_reference_number = '95201'"))
        Assert.Equal(0, Count("SELECT count(*) FROM ins.clause_details_temp WHERE num_reference_number = '95201'"))
        Assert.Equal(1, Count("SELECT count(*) FROM ins.condition_details_tab WHERE num_reference_number = '95201'"))
        Assert.Equal(0, Count("SELECT count(*) FROM ins.condition_details_temp WHERE num_reference_number = '95201'"))
    End Sub
End Class
