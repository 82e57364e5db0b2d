Imports System.Data.OracleClient
Imports DbUtility
Imports Xunit

' The workflow configurator's jobs of DataAccessClass, one grouped test per job group, on rows
' each test writes itself (ids 95xx, names DAC_*) next to the WF_DEMO definition (testdb.sql).
' The groups change states' flags that the workflow runtime tests read: the test classes of this
' assembly run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Partial Public Class DataAccessConfigurationTests
    Implements IClassFixture(Of TestDatabase)

    ''' <summary>
    ''' Two timestamps are passed as the change time of saves, with When2 mostly used for updates.
    ''' They are written day first, like the other date strings of these tests.
    ''' </summary>
    Private Const When1 As String = "01/02/2026 10:00:00"
    Private Const When2 As String = "02/02/2026 11:30:00"

    ''' <summary>
    ''' Runs setup SQL, binding the values as parameters named p0, p1 and so on, in order. Asserting
    ''' an empty ErrorMessage stops the test at a failed setup step, instead of letting it show up
    ''' later as a wrong result.
    ''' </summary>
    Private Shared Sub Exec(ByVal strSQL As String, ParamArray arrValues() As String)
        Dim objDO As New DataObjectClass()
        objDO.ExecuteSQL(strSQL, arrValues.Select(Function(v, i) CType(New OracleParameter("p" & i, v), IDataParameter)).ToArray())
        Assert.Equal("", objDO.ErrorMessage)
    End Sub

    ''' <summary>
    ''' Projects one column of every row to strings, in table order. An equality check on the result
    ''' therefore also checks the order of the rows.
    ''' </summary>
    Private Shared Function Rows(ByVal dt As DataTable, ByVal strColumn As String) As String()
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) r(strColumn).ToString()).ToArray()
    End Function

    <Fact>
    Public Sub TransactionsCommitOrRollBackTheWritesBetweenThem()
        ' This object is built from an explicit connection string. The reader below uses the
        ' default constructor, so it runs outside this object's transaction.
        Dim objDAL As New DataAccessClass(TestDatabase.ConnString)
        Exec("DELETE FROM confsys.workflow_state_disp_seq WHERE txt_workflow_id = 'DAC1'")
        ' Both properties are set before any transaction and checked unchanged at the end, so
        ' begin, commit and rollback must leave them as they are.
        objDAL.IsWorkFlowTransaction = True
        objDAL.FetchLimit = 50
        ' BeginTransaction is called twice and RollbackTransaction twice. Afterwards the reader
        ' finds no DAC1 sequence, so the save made in between was undone.
        objDAL.BeginTransaction()
        objDAL.BeginTransaction()
        Assert.Equal(1, objDAL.cfSaveStateDisplaySequence("DAC1", "9001", "1", 0, When1))
        objDAL.RollbackTransaction()
        objDAL.RollbackTransaction()
        Dim objReader As New DataAccessClass()
        ' Rows with an empty workflow id are dropped. The check is only that no row carries a DAC1
        ' sequence.
        Assert.Empty(Rows(objReader.cfGetStateForDispSeqDataTable("DAC1", "'WFD_PROPOSAL'"), "TXT_WORKFLOW_ID").Where(Function(x) x <> ""))

        objDAL.BeginTransaction()
        Assert.Equal(1, objDAL.cfSaveStateDisplaySequence("DAC1", "9001", "1", 0, When1))
        Assert.Equal(1, objDAL.cfSaveStateDisplaySequence("DAC1", "9002", "2", 0, When1))
        objDAL.CommitTransaction()
        ' After the commit both sequences are visible to the separate reader, in the order 1 then
        ' 2.
        Assert.Equal({"1", "2"}, Rows(objReader.cfGetStateForDispSeqDataTable("DAC1", "'WFD_PROPOSAL','WFD_APPROVAL'"), "TXT_STATE_DISP_SEQ"))
        Assert.Equal("", objDAL.ErrorMessage)
        ' A state id that is no number fails in the database and says why.
        Assert.Equal(0, objDAL.cfSaveStateDisplaySequence("DAC1", "x", "3", 0, When1))
        Assert.NotEqual("", objDAL.ErrorMessage)
        ' A sequence that is no number keeps the stored one.
        Assert.Equal(0, objReader.cfSaveStateDisplaySequence("DAC1", "9002", "two", 0, When1))
        Assert.Equal({"1", "2"}, Rows(objReader.cfGetStateForDispSeqDataTable("DAC1", "'WFD_PROPOSAL','WFD_APPROVAL'"), "TXT_STATE_DISP_SEQ"))
        Assert.True(objDAL.IsWorkFlowTransaction)
        Assert.Equal(50, objDAL.FetchLimit)
    End Sub

    <Fact>
    Public Sub WorkflowAndProcessMasters()
        Dim objDAL As New DataAccessClass()
        Dim strErr As String = ""
        ' Rows are cleared by name prefix, so a repeated run does not fail on the duplicate-name
        ' check.
        Exec("DELETE FROM confsys.workflow_master WHERE txt_workflow_name LIKE 'DAC_WF%'")
        Exec("DELETE FROM confsys.workflow_process_master WHERE txt_process_name LIKE 'DAC_PR%'")
        Assert.Equal(1, objDAL.cfInsertWorkflow("DAC_WF1", "First", 0, When1, strErr))
        Assert.Equal(1, objDAL.cfInsertWorkflow("DAC_WF2", "Second", 0, When1, strErr))
        ' A second insert under an existing name returns 0 and sets the message checked next.
        Assert.Equal(0, objDAL.cfInsertWorkflow("DAC_WF1", "Again", 0, When1, strErr))
        Assert.Equal("Workflow Name already exists.", strErr)
        Dim strID1 As String = objDAL.cfGetWorkflowID("DAC_WF1"), strID2 As String = objDAL.cfGetWorkflowID("DAC_WF2")
        ' The second workflow's id is one above the first's, so ids are handed out in insert
        ' order.
        Assert.Equal(CInt(strID1) + 1, CInt(strID2))
        ' The update renames by id. Afterwards the list holds the new name and no longer the old
        ' one.
        Assert.Equal(1, objDAL.cfUpdateWorkflow(strID2, "DAC_WF3", "Third", 0, When2, strErr))
        Dim arrNames As String() = Rows(objDAL.cfGetWorkFlowDataTable(), "TXT_WORKFLOW_NAME")
        Assert.Contains("DAC_WF3", arrNames)
        Assert.DoesNotContain("DAC_WF2", arrNames)
        Assert.Equal(1, objDAL.cfDeleteWorkflow(strID1, strErr))
        ' Once a workflow is deleted, its name lookup returns an empty string rather than failing.
        Assert.Equal("", objDAL.cfGetWorkflowID("DAC_WF1"))

        Assert.Equal(1, objDAL.cfInsertProcess("DAC_PR1", 0, When1, strErr))
        Assert.Equal(1, objDAL.cfInsertProcess("DAC_PR2", 0, When1, strErr))
        Assert.Equal(0, objDAL.cfInsertProcess("DAC_PR2", 0, When1, strErr))
        Assert.Equal("Process Name already exists.", strErr)
        Dim dtProcess As DataTable = objDAL.cfGetProcessDataTable()
        Dim strPR1 As String = dtProcess.Select("TXT_PROCESS_NAME = 'DAC_PR1'")(0)("TXT_PROCESS_ID").ToString()
        ' Renaming DAC_PR1 to the existing name DAC_PR2 returns 0. Renaming it to DAC_PR3 succeeds
        ' twice, so a name counts as a duplicate only when another process holds it.
        Assert.Equal(0, objDAL.cfUpdateProcess(strPR1, "DAC_PR2", 0, When2, strErr))
        Assert.Equal(1, objDAL.cfUpdateProcess(strPR1, "DAC_PR3", 0, When2, strErr))
        Assert.Equal(1, objDAL.cfUpdateProcess(strPR1, "DAC_PR3", 0, When2, strErr))
        Assert.Equal(1, objDAL.cfDeleteProcess(strPR1, strErr))
        ' After the delete, only DAC_PR2 is left of the DAC_PR names it wrote.
        Assert.Equal({"DAC_PR2"}, Rows(objDAL.cfGetProcessDataTable(), "TXT_PROCESS_NAME").Where(Function(x) x.StartsWith("DAC_PR")).ToArray())
    End Sub

    ' States DAC_S1 and DAC_S2 share one start link (9501), DAC_S3 stands alone; DAC_S4 has no
    ' display name.
    Friend Shared Sub DacStates()
        ' The fixed rows are deleted and inserted again by id. Every test that calls this gets the
        ' same four states, even after States has changed a flag or a search name.
        Exec("DELETE FROM confsys.workflow_state_master WHERE txt_state_id BETWEEN 9501 AND 9504")
        Exec("INSERT INTO confsys.workflow_state_master (txt_state_id, txt_state_name, txt_state_display_name, txt_state_search_name, txt_start_comp_link_id, txt_thru_prod_config) VALUES " &
             "(9501, 'DAC_S1', 'Dac one', 'Dac No1', 9501, 0), (9502, 'DAC_S2', 'Dac two', NULL, 9501, 0), (9503, 'DAC_S3', 'Dac three', 'Dac No3', 9503, 0), (9504, 'DAC_S4', NULL, NULL, 9504, 0)")
    End Sub

    <Fact>
    Public Sub States()
        Dim objDAL As New DataAccessClass()
        Dim strErr As String = ""
        DacStates()
        ' DAC_S4, which has no display name, is not in the all-states list.
        Assert.Equal({"DAC_S1", "DAC_S2", "DAC_S3"}, Rows(objDAL.cfGetAllStateDataTable(), "TXT_STATE_NAME").Where(Function(x) x.StartsWith("DAC_")))
        ' Of the three names passed, only DAC_S1 and DAC_S3 come back. Sorting makes the check
        ' independent of row order.
        Assert.Equal({"DAC_S1", "DAC_S3"}, Rows(objDAL.cfGetLinkDataTable("'DAC_S1', 'DAC_S3', 'DAC_S4'"), "TXT_STATE_NAME").OrderBy(Function(x) x))
        ' DAC_S2 has a NULL search name, so only two search names come back for the three states.
        Assert.Equal({"Dac No1", "Dac No3"}, Rows(objDAL.cfGetSearchIDDataTable("'DAC_S1','DAC_S2','DAC_S3'"), "TXT_STATE_SEARCH_NAME").OrderBy(Function(x) x))
        ' An empty name list returns the search names of all states rather than none.
        Assert.Contains("Dac No3", Rows(objDAL.cfGetSearchIDDataTable(""), "TXT_STATE_SEARCH_NAME"))

        Exec("DELETE FROM confsys.workflow_state_disp_seq WHERE txt_workflow_id = 'DAC3'")
        ' Saving 9501 a second time replaces its sequence 2 with 3. A non-numeric sequence for
        ' 9503 returns 0, and no row is written for it.
        Assert.Equal(1, objDAL.cfSaveStateDisplaySequence("DAC3", "9502", "1", 0, When1))
        Assert.Equal(1, objDAL.cfSaveStateDisplaySequence("DAC3", "9501", "2", 0, When1))
        Assert.Equal(1, objDAL.cfSaveStateDisplaySequence("DAC3", "9501", "3", 0, When2))
        Assert.Equal(0, objDAL.cfSaveStateDisplaySequence("DAC3", "9503", "first", 0, When1))
        ' The states come back in sequence order: DAC_S2 (1), then DAC_S1 (3). DAC_S3 has no
        ' sequence row and still comes back, last.
        Assert.Equal({"DAC_S2", "DAC_S1", "DAC_S3"}, Rows(objDAL.cfGetStateForDispSeqDataTable("DAC3", "'DAC_S1','DAC_S2','DAC_S3'"), "TXT_STATE_NAME"))
        ' A list that is not a quoted, comma-separated name list returns Nothing rather than a
        ' table.
        Assert.Null(objDAL.cfGetStateForDispSeqDataTable("DAC3", "DAC_S1; DROP"))

        ' In the seeded data the product-configurator page has id 9001. That id is passed to the
        ' state updates below.
        Dim strPage As String = objDAL.cfGetThruProdConfigPageID()
        Assert.Equal("9001", strPage)
        ' DAC_S2 made through the product configurator leaves the plain state lists.
        Assert.Equal(1, objDAL.cfUpdateState(strPage, "9502", "Dac No2", 1, New DataObjectClass(), 0, When2, strErr))
        Assert.True(objDAL.cfIsProductConfigState("9502"))
        Assert.Equal("1", objDAL.CheckCurrentStateID("DAC_S2"))
        ' By default, product-configurator states (here DAC_S2) and DAC_S4 are left out. "ALL"
        ' brings DAC_S2 back, but not DAC_S4.
        Assert.Equal({"DAC_S1", "DAC_S3"}, Rows(objDAL.cfGetStateDataTable("'DAC_S1','DAC_S2','DAC_S3','DAC_S4'"), "TXT_STATE_NAME").OrderBy(Function(x) x))
        Assert.Equal({"DAC_S1", "DAC_S2", "DAC_S3"}, Rows(objDAL.cfGetStateDataTable("'DAC_S1','DAC_S2','DAC_S3','DAC_S4'", "ALL"), "TXT_STATE_NAME").OrderBy(Function(x) x))
        Dim arrAll As String() = Rows(objDAL.cfGetStateDataTable(), "TXT_STATE_NAME")
        Assert.Contains("DAC_S1", arrAll)
        Assert.DoesNotContain("DAC_S2", arrAll)
        ' Setting the flag back to 0 returns DAC_S2 to the plain lists. CheckCurrentStateID gives
        ' the flag as "0" for it, and "" for an unknown name.
        Assert.Equal(1, objDAL.cfUpdateState(strPage, "9502", "Dac No2", 0, New DataObjectClass(), 0, When2, strErr))
        Assert.False(objDAL.cfIsProductConfigState("9502"))
        Assert.Equal("0", objDAL.CheckCurrentStateID("DAC_S2"))
        Assert.Equal("", objDAL.CheckCurrentStateID("DAC_NONE"))
        ' The same update also set 9502's search name, so DAC_S2 now has one.
        Assert.Contains("Dac No2", Rows(objDAL.cfGetSearchIDDataTable("'DAC_S2'"), "TXT_STATE_SEARCH_NAME"))

        Assert.True(objDAL.cfIsStartState("DAC_S1"))
        Assert.False(objDAL.cfIsStartState("DAC_S4"))
        ' DAC_S1 and DAC_S2 share a start link, and that list passes for DAC_S1. The list with
        ' DAC_S3 fails. The completed-state check gives the opposite results for these cases.
        Assert.True(objDAL.cfValidateWorkflow("DAC_S1", "'DAC_S1','DAC_S2'"))
        Assert.False(objDAL.cfValidateWorkflow("DAC_S1", "'DAC_S1','DAC_S3'"))
        Assert.True(objDAL.cfValidateWorkflowForCompletedState("DAC_S3", "'DAC_S1','DAC_S3'"))
        Assert.False(objDAL.cfValidateWorkflowForCompletedState("DAC_S1", "'DAC_S1','DAC_S2'"))
        ' The notification lookups take a state name and a display name respectively. An unknown
        ' display name gives an empty table, not Nothing.
        Assert.Equal({"9503"}, Rows(objDAL.cfGetNotificationWorkFlowStateID("DAC_S3"), "TXT_STATE_ID"))
        Assert.Equal({"9502"}, Rows(objDAL.cfGetNotificationStateID("Dac two"), "TXT_STATE_ID"))
        Assert.Empty(objDAL.cfGetNotificationStateID("Nobody").Rows.Cast(Of DataRow))
    End Sub

    ' Registers a transaction of the workflow (user DBU_U1 of group DBU_SALES) and returns its id.
    Friend Shared Function NewTransaction(ByVal strWorkflow As String, Optional ByVal strLOB As String = "MOTOR") As String
        ' The calls must run in this order: map a new GUID to the workflow, give it a sequence
        ' number, then read that number back. The returned id is the sequence number, not the
        ' GUID.
        Dim objDAL As New DataAccessClass()
        Dim strGUID As String = Guid.NewGuid().ToString()
        objDAL.csMapWF_ID_GUID(strGUID, strWorkflow, "DBU_U1", "1.0.0.0", "v4.0.30319", "01/02/2026 10:00:00 AM", "", "NEWPOLICY", strLOB, 0, "DBU_SALES")
        objDAL.csUpdateWFSequenceNo(strGUID)
        Return objDAL.cfGetWFSeqNo(strGUID)
    End Function

    <Fact>
    Public Sub AdditionalSearchNames()
        Dim objDAL As New DataAccessClass()
        Dim strErr As String = ""
        DacStates()
        ' Clears the extra search names of the four DAC states, so the two inserts below are the
        ' only ones.
        Exec("DELETE FROM confsys.workflow_state_other_link WHERE txt_state_id BETWEEN 9501 AND 9504")
        objDAL.cfInsertAdditionalSearchName("9501", "Dac Extra A", strErr)
        objDAL.cfInsertAdditionalSearchName("9501", "Dac Extra B", strErr)
        ' The names come back in insert order, so the second row's LINK_ID belongs to Dac Extra B.
        Dim dtLinks As DataTable = objDAL.cfGetExistingAdditionalSearchName("9501")
        Assert.Equal({"Dac Extra A", "Dac Extra B"}, Rows(dtLinks, "TXT_STATE_SEARCH_NAME"))
        Dim strLinkB As String = dtLinks.Rows(1)("LINK_ID").ToString()
        objDAL.cfUpdateAdditionalSearchName(strLinkB, "Dac Extra C", strErr)
        ' Looked up by state name, DAC_S1's extra names show the update. DAC_S2 adds none.
        Assert.Equal({"Dac Extra A", "Dac Extra C"}, Rows(objDAL.cfGetAdditionalIDDataTable("'DAC_S1','DAC_S2'"), "TXT_STATE_SEARCH_NAME"))
        Assert.Equal("", strErr)

        ' A transaction gives the two search names their link ids, then changes them on a repeat.
        Exec("DELETE FROM confsys.workflow_lob_grp_workflow_map WHERE txt_map_id = 9541")
        ' This mapping row is written before NewTransaction, which registers its transaction with
        ' the same group, LOB and process.
        Exec("INSERT INTO confsys.workflow_lob_grp_workflow_map (txt_map_id, txt_grp_id, txtlob_id, txt_process_id, txt_workflow_id) VALUES (9541, 'DBU_SALES', 'DACLOB4', 'NEWPOLICY', '9001')")
        Dim strID As String = NewTransaction("WF_DEMO", "DACLOB4")
        ' The link ids are passed as one comma-separated string. Each carries the transaction id,
        ' so ids from earlier runs cannot match.
        objDAL.csGUIDAdditionalLinkIDMapping(strID, "X1" & strID & ",X2" & strID, "DAC_S1", "info")
        Assert.Equal(strID, objDAL.cfGetWorkFlowIDByAdditionalLinkIDForFetch("X2" & strID, "9501", "WF_DEMO", "DBU_SALES"))
        ' With the extra True argument, the new ids replace the old ones: X2 no longer finds the
        ' transaction, while Y2 does.
        objDAL.csGUIDAdditionalLinkIDMapping(strID, "Y1" & strID & ",Y2" & strID, "DAC_S1", "info", "", True)
        Assert.Equal("", objDAL.cfGetWorkFlowIDByAdditionalLinkIDForFetch("X2" & strID, "9501", "WF_DEMO", "DBU_SALES"))
        Assert.Equal(strID, objDAL.cfGetWorkFlowIDByAdditionalLinkIDForFetch("Y2" & strID, "9501", "WF_DEMO", "DBU_SALES"))
        ' The same link id looked up for another group finds nothing.
        Assert.Equal("", objDAL.cfGetWorkFlowIDByAdditionalLinkIDForFetch("Y2" & strID, "9501", "WF_DEMO", "DBU_UW"))
        ' The transaction ids are passed as a quoted list. The row found carries the display name
        ' of state 9501.
        Dim dtFound As DataTable = objDAL.cfGetSearchedDataRowByTransactionID("'" & strID & "'", "9501", "DACLOB4", "NEWPOLICY", "'DBU_SALES'")
        Assert.Equal({strID}, Rows(dtFound, "TXT_WF_TRANS_ID"))
        Assert.Equal("Dac one", dtFound.Rows(0)("TXT_STATE_DISPLAY_NAME"))

        objDAL.cfDeleteAdditionalSearchName(strLinkB, strErr)
        Assert.Equal({"Dac Extra A"}, Rows(objDAL.cfGetExistingAdditionalSearchName("9501"), "TXT_STATE_SEARCH_NAME"))
        ' A link id that is no number is refused before any SQL.
        objDAL.cfDeleteAdditionalSearchName("B", strErr)
        Assert.NotEqual("", strErr)
    End Sub

    <Fact>
    Public Sub PagesAndComponents()
        Dim objDAL As New DataAccessClass()
        Dim strErr As String = ""
        DacStates()
        Exec("DELETE FROM confsys.workflow_component WHERE txt_component_name LIKE 'DacComp%'")
        Exec("INSERT INTO confsys.workflow_component (txt_workflow_comp_id, txt_component_name) SELECT '9500', 'DacComp0' WHERE NOT EXISTS (SELECT 1 FROM confsys.workflow_component)")
        Exec("DELETE FROM confsys.workflow_page_param_map WHERE txt_page_name LIKE 'Dac%'")
        Exec("DELETE FROM confsys.workflow_state_page_map WHERE txt_state_id IN (9501, 9502)")
        Exec("DELETE FROM confsys.workflow_wf_state_page_map WHERE txt_workflow_id = 'DAC5'")

        ' Workflow "0" gives a state-wide component, and "DAC5" gives one for that workflow only.
        ' The lookup for DAC5 at 9501 returns Nothing, so a workflow lookup does not fall back to
        ' the state-wide row.
        Assert.Equal(1, objDAL.cfInsertComponent("0", "9501", "DacComp1", "Dac.dll", "Run", strErr))
        Assert.Equal(1, objDAL.cfInsertComponent("DAC5", "9502", "DacComp2", "Dac.dll", "Check", strErr))
        Dim rowComp As DataRow = objDAL.cfGetComponentDataRow("9501")
        Assert.Equal("DacComp1", rowComp("TXT_COMPONENT_NAME"))
        Assert.Equal("Check", objDAL.cfGetComponentDataRow("DAC5", "9502")("TXT_COMP_METHOD_NAME"))
        Assert.Null(objDAL.cfGetComponentDataRow("DAC5", "9501"))
        ' Components are changed and deleted by their TXT_WORKFLOW_COMP_ID, which is read from the
        ' row found for 9501.
        Assert.Equal(1, objDAL.cfUpdateComponent(rowComp("TXT_WORKFLOW_COMP_ID").ToString(), "DacComp1b", "Dac2.dll", "Go", strErr))
        Assert.Equal("Dac2.dll", objDAL.cfGetComponentDataRow("9501")("TXT_COMPONENT_PATH"))
        Assert.Equal(1, objDAL.cfDeleteComponent(rowComp("TXT_WORKFLOW_COMP_ID").ToString(), strErr))
        Assert.Null(objDAL.cfGetComponentDataRow("9501"))

        ' The row with the third argument True (PROPOSAL) names a search name instead of a fixed
        ' value. At run time its value becomes the transaction's link id, as the URL below shows.
        Assert.Equal(1, objDAL.cfInsertPage("0", "9501", False, "Dac1.aspx", "MODE", "NEW", "", 0, When1, False, strErr))
        Assert.Equal(1, objDAL.cfInsertPage("0", "9501", True, "Dac1.aspx", "PROPOSAL", "", "Dac No3", 0, When1, False, strErr))
        Assert.Equal(1, objDAL.cfInsertPage("DAC5", "9502", False, "Dac2.aspx", "MODE", "EDIT", "", 0, When1, True, strErr))
        ' A state id that is no number fails, and the page row it began is rolled back.
        Assert.Equal(0, objDAL.cfInsertPage("0", "x", False, "DacX.aspx", "MODE", "NEW", "", 0, When1, False, strErr))
        Assert.NotEqual("", strErr)
        ' For 9501, the flags True, False list both parameter rows, and True, True list none. For
        ' DAC5 at 9502, False, True list EDIT, and True, False list none.
        Dim dtPages As DataTable = objDAL.cfGetPageParamMapDataTable("9501", True, False)
        Assert.Equal({"MODE", "PROPOSAL"}, Rows(dtPages, "TXT_PARAM_NAME").OrderBy(Function(x) x))
        Assert.Empty(objDAL.cfGetPageParamMapDataTable("9501", True, True).Rows.Cast(Of DataRow))
        Assert.Equal({"EDIT"}, Rows(objDAL.cfGetPageParamMapDataTable("DAC5", "9502", False, True), "TXT_PARAM_VALUE"))
        Assert.Empty(objDAL.cfGetPageParamMapDataTable("DAC5", "9502", True, False).Rows.Cast(Of DataRow))

        ' The PROPOSAL row's id is taken so the row can be changed to POLICY with search name Dac
        ' No1.
        Dim strDynamic As String = dtPages.Select("TXT_PARAM_NAME = 'PROPOSAL'")(0)("TXT_PAGE_PARAM_ID").ToString()
        Assert.Equal(1, objDAL.cfUpdatePage(strDynamic, True, "Dac1.aspx", "POLICY", "", "Dac No1", 0, When2, False, strErr))
        ' The rename changes the page name of every row of state 9501 in workflow "0".
        Assert.Equal(1, objDAL.cfUpdatePageName("0", "9501", "Dac1b.aspx", strErr))
        Dim strID As String = NewTransaction("WF_DEMO")
        objDAL.csGUIDLinkIDMapping(strID, "P" & strID, "DAC_S1", "")
        ' Worked example: page Dac1b.aspx, the fixed MODE=NEW, then POLICY set to the link id "P"
        ' & strID mapped at DAC_S1, joined with ? and &.
        Assert.Equal("Dac1b.aspx?MODE=NEW&POLICY=P" & strID, objDAL.cfGetPageURL("DAC_S1", "WF_DEMO", strID))
        Assert.Equal(1, objDAL.cfDeletePage(strDynamic, strErr))
        ' With the dynamic row gone, only the fixed parameter is left in the URL.
        Assert.Equal("Dac1b.aspx?MODE=NEW", objDAL.cfGetPageURL("DAC_S1", "WF_DEMO", strID))
        ' A row without a parameter name adds no item, and alone it still gives the page.
        Assert.Equal(1, objDAL.cfInsertPage("0", "9501", False, "Dac1b.aspx", "", "", "", 0, When1, False, strErr))
        Assert.Equal("Dac1b.aspx?MODE=NEW", objDAL.cfGetPageURL("DAC_S1", "WF_DEMO", strID))
        Assert.Equal(1, objDAL.cfDeletePage(dtPages.Select("TXT_PARAM_NAME = 'MODE'")(0)("TXT_PAGE_PARAM_ID").ToString(), strErr))
        ' With no named parameter rows left, the URL is the bare page name.
        Assert.Equal("Dac1b.aspx", objDAL.cfGetPageURL("DAC_S1", "WF_DEMO", strID))
        Assert.Equal(1, objDAL.cfUpdatePageName("DAC5", "9502", "Dac2b.aspx", strErr))
        Assert.Equal({"Dac2b.aspx"}, Rows(objDAL.cfGetPageParamMapDataTable("DAC5", "9502", True, True), "TXT_PAGE_NAME"))

        ' Deletes every parameter row of a state: state-wide without a workflow, or for one
        ' workflow when it is given.
        Assert.Equal(1, objDAL.cfDeletePageParamMapDataTable("9501"))
        Assert.Equal(1, objDAL.cfDeletePageParamMapDataTable("9502", "DAC5"))
        Assert.Empty(objDAL.cfGetPageParamMapDataTable("9501", True, False).Rows.Cast(Of DataRow))
        Assert.Empty(objDAL.cfGetPageParamMapDataTable("DAC5", "9502", True, True).Rows.Cast(Of DataRow))
        ' With no page rows at all, cfGetPageURL returns a string starting "?Error=" instead of
        ' throwing.
        Assert.StartsWith("?Error=", objDAL.cfGetPageURL("DAC_S1", "WF_DEMO", strID))
    End Sub

    ' Workflow DAC_WF<n> (id 950<n>) over the DAC states, its rules cleared.
    Friend Shared Function DacWorkflow(ByVal n As Integer) As String
        ' The id is 9500 + n, so n = 6 gives 9506, named DAC_WF6.
        Dim strID As String = (9500 + n).ToString()
        DacStates()
        ' The delete matches the id or the name, so a leftover row holding either one cannot clash
        ' with the insert.
        Exec("DELETE FROM confsys.workflow_master WHERE txt_workflow_id = @p0 OR txt_workflow_name = @p1", strID, "DAC_WF" & n)
        Exec("INSERT INTO confsys.workflow_master (txt_workflow_id, txt_workflow_name, txt_workflow_caption) VALUES (@p0, @p1, @p2)", strID, "DAC_WF" & n, "Dac workflow " & n)
        ' Clears the workflow's rows from every rule and notification table, so each test starts
        ' with no rules for its own workflow.
        For Each strTable As String In {"workflow_state_dependency_rule", "workflow_app_rej_stat_dep_rule", "workflow_comp_state_dep_rule", "workflow_imd_state_dep_rule", "workflow_special_dep_rule", "workflow_notification_config", "workflow_state_notification"}
            Exec("DELETE FROM confsys." & strTable & " WHERE txt_workflow_id = @p0", strID)
        Next
        Return strID
    End Function

    <Fact>
    Public Sub DependencyRules()
        Dim objDAL As New DataAccessClass()
        Dim strErr As String = ""
        Dim strWF As String = DacWorkflow(6)
        Assert.Equal(1, objDAL.cfInsertDependentState(strWF, "9501", "9502", 0, When1, strErr))
        ' Two dependents are saved, but the lookup below returns only 9502. The dependent 9504 is
        ' DAC_S4, which has no display name.
        Assert.Equal(1, objDAL.cfInsertDependentState(strWF, "9501", "9504", 0, When1, strErr))
        ' A non-numeric state id returns 0 and sets strErr.
        Assert.Equal(0, objDAL.cfInsertDependentState(strWF, "x", "9502", 0, When1, strErr))
        Assert.NotEqual("", strErr)
        Assert.Equal({"9502"}, Rows(objDAL.cfGetDependentStateDataTable(strWF, "9501"), "TXT_STATE_DEPENDENCY_ID"))
        Assert.Equal(1, objDAL.cfInsertAppRejDependentState(strWF, "9503", "9501", 0, When1, strErr))
        Assert.Equal(1, objDAL.cfInsertAppRejDependentState(strWF, "9503", "9502", 0, When1, strErr))
        Assert.Equal({"9501", "9502"}, Rows(objDAL.cfGetAppRejDependentStateDataTable(strWF, "9503"), "TXT_APP_REJ_STAT_DEP_ID").OrderBy(Function(x) x))
        Assert.Equal(1, objDAL.cfInsertCompDependentState(strWF, "9501", "9502", True, 0, When1, strErr))
        Assert.Equal(1, objDAL.cfInsertCompDependentState(strWF, "9501", "9503", False, 0, When1, strErr))
        Dim dtComp As DataTable = objDAL.cfGetCompDependentStateDataTable(strWF, "9501")
        ' Columns 1 and 2 are the dependent state and its on-complete flag. True is stored as 1
        ' and False as 0.
        Assert.Equal({"9502:1", "9503:0"}, dtComp.Rows.Cast(Of DataRow).Select(Function(r) r(1).ToString() & ":" & r(2).ToString()).OrderBy(Function(x) x))

        ' The rejection targets of DAC_S3 come from its approve/reject rules: DAC_S1 and DAC_S2.
        ' The result is a comma-terminated string, hence TrimEnd before Split.
        Assert.Equal({"DAC_S1", "DAC_S2"}, objDAL.cfGetTargetSatesforRejection("DAC_WF6", "DAC_S3").TrimEnd(","c).Split(","c).OrderBy(Function(x) x))
        ' DAC_S1 has no approve/reject rules of its own, so it gets an empty string.
        Assert.Equal("", objDAL.cfGetTargetSatesforRejection("DAC_WF6", "DAC_S1"))
        ' Immediate rules are written directly: DAC_S1 enables 9502 and 9503.
        Exec("INSERT INTO confsys.workflow_imd_state_dep_rule (txt_workflow_id, txt_state_id, txt_enable_state_id) VALUES (@p0, 9501, 9502), (@p0, 9501, 9503)", strWF)
        ' Asked for DAC_S2, the call returns the two states the DAC_S1 rules enable, the same list
        ' as the workflow-wide call.
        Assert.Equal({"DAC_S2", "DAC_S3"}, objDAL.cfGetTargetSatesforEnableDisable("DAC_WF6", "DAC_S2").TrimEnd(","c).Split(","c).OrderBy(Function(x) x))
        Assert.Equal({"DAC_S2", "DAC_S3"}, objDAL.GetWorkFlowSatesforEnableDisable("DAC_WF6").TrimEnd(","c).Split(","c).OrderBy(Function(x) x))

        ' DAC_S1 opens once DAC_S2 and DAC_S4 are complete in the transaction.
        Dim strID As String = NewTransaction("DAC_WF6")
        objDAL.cfInserCompletedState(strID, "DAC_S2", "Complete", 0, When1)
        ' cfValidateState returns "0" or "1" as a string. With only DAC_S2 complete the answer is
        ' "0".
        Assert.Equal("0", objDAL.cfValidateState(strID, "DAC_S1", "'DAC_S1','DAC_S2'", "DAC_WF6"))
        objDAL.cfInserCompletedState(strID, "DAC_S4", "Complete", 0, When1)
        Assert.Equal("1", objDAL.cfValidateState(strID, "DAC_S1", "'DAC_S1','DAC_S2'", "DAC_WF6"))

        ' Rules that name a state no longer in the workflow go.
        Assert.Equal(1, objDAL.cfDeleteNotReferencedStatesFromDependentTable(strWF, "'DAC_S1','DAC_S2'", strErr))
        Assert.Equal({"9502:1"}, objDAL.cfGetCompDependentStateDataTable(strWF, "9501").Rows.Cast(Of DataRow).Select(Function(r) r(1).ToString() & ":" & r(2).ToString()))
        Assert.Empty(objDAL.cfGetAppRejDependentStateDataTable(strWF, "9503").Rows.Cast(Of DataRow))
        ' The workflow can instead be named by its last argument with an empty id. Keeping only
        ' DAC_S1 removes the plain rule to 9502.
        Assert.Equal(1, objDAL.cfDeleteNotReferencedStatesFromDependentTable("", "'DAC_S1'", strErr, "DAC_WF6"))
        Assert.Empty(objDAL.cfGetDependentStateDataTable(strWF, "9501").Rows.Cast(Of DataRow))

        ' A rule of each kind is added and then deleted by the same workflow, state and dependent,
        ' which leaves all three tables empty for 9502.
        Assert.Equal(1, objDAL.cfInsertDependentState(strWF, "9502", "9501", 0, When2, strErr))
        Assert.Equal(1, objDAL.cfInsertAppRejDependentState(strWF, "9502", "9501", 0, When2, strErr))
        Assert.Equal(1, objDAL.cfInsertCompDependentState(strWF, "9502", "9501", False, 0, When2, strErr))
        Assert.Equal(1, objDAL.cfDeleteDependentState(strWF, "9502", "9501", strErr))
        Assert.Equal(1, objDAL.cfDeleteAppRejDependentState(strWF, "9502", "9501", strErr))
        Assert.Equal(1, objDAL.cfDeleteCompDependentState(strWF, "9502", "9501", strErr))
        Assert.Empty(objDAL.cfGetDependentStateDataTable(strWF, "9502").Rows.Cast(Of DataRow))
        Assert.Empty(objDAL.cfGetAppRejDependentStateDataTable(strWF, "9502").Rows.Cast(Of DataRow))
        Assert.Empty(objDAL.cfGetCompDependentStateDataTable(strWF, "9502").Rows.Cast(Of DataRow))
    End Sub

    <Fact>
    Public Sub SpecialRules()
        Dim objDAL As New DataAccessClass()
        Dim strErr As String = ""
        Dim strWF As String = DacWorkflow(7)
        ' Each rule carries a parameter name, an operator, a value and the value's type. Here
        ' there are two rules from 9501, one to 9502 and one to 9503.
        Assert.Equal(1, objDAL.cfInsertSpecialDependentState(strWF, "9501", "9502", False, "SI", ">", "1000", "NUMBER", False, 0, When1, strErr))
        Assert.Equal(1, objDAL.cfInsertSpecialDependentState(strWF, "9501", "9503", True, "ZONE", "=", "A", "STRING", True, 0, When1, strErr))
        Dim dtRules As DataTable = objDAL.cfGetSpecialDependentStateDataTable(strWF, "9501")
        Assert.Equal({"Dac three", "Dac two"}, Rows(dtRules, "TXT_STATE_DISPLAY_NAME").OrderBy(Function(x) x))
        ' The rule ids are found by parameter name, since insert returns only 1 or 0.
        Dim strRule1 As String = dtRules.Select("TXT_PARAM_NAME = 'SI'")(0)("SPECIAL_DEP_RULE_ID").ToString()
        Dim strRule2 As String = dtRules.Select("TXT_PARAM_NAME = 'ZONE'")(0)("SPECIAL_DEP_RULE_ID").ToString()
        ' The update is checked through strErr and by reading the row back. The value with a quote
        ' in it is stored as given.
        objDAL.cfUpdateSpecialDependentState(strRule1, strWF, "9501", "9502", False, "SI", ">=", "O'Brien", "STRING", True, 0, When2, strErr)
        Assert.Equal("", strErr)
        Dim rowRule As DataRow = objDAL.cfGetSpecialRuleDataRow(CInt(strRule1))
        Assert.Equal({"SI", ">=", "O'Brien"}, {rowRule("TXT_PARAM_NAME"), rowRule("TXT_OPERATOR"), rowRule("TXT_PARAM_VALUE")})
        ' An id with no rule returns Nothing rather than an empty row.
        Assert.Null(objDAL.cfGetSpecialRuleDataRow(-1))

        objDAL.cfInsertSpecialDependencyRuleMapping(strRule1, strRule2, "AND", "Both rules' message", strErr)
        ' The first cell is "1" for the pair in the order it was mapped and "0" the other way
        ' round, so a mapping has a direction.
        Assert.Equal("1", objDAL.getRuleMappingTable(strRule1, strRule2).Rows(0)(0).ToString())
        Assert.Equal("0", objDAL.getRuleMappingTable(strRule2, strRule1).Rows(0)(0).ToString())
        Assert.Contains(strRule1 & ":" & strRule2, objDAL.GetRuleID().Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString() & ":" & r(1).ToString()))
        Assert.Equal({"Both rules' message"}, Rows(objDAL.cfGetSpecialDependentMappingMessage(strWF, "9501"), "TXT_MAPPING_DISPLAY_MSG"))
        Dim dtSpecial As DataTable = objDAL.cfGetSpecialRuleTable("DAC_WF7", "DAC_S1", "DAC_S2")
        ' From DAC_S1 to DAC_S2, the row holds rule 1, its partner rule 2, the join AND and a 1.
        Assert.Equal({strRule1 & ":" & strRule2 & ":AND:1"}, dtSpecial.Rows.Cast(Of DataRow).Select(Function(r) String.Join(":", r.ItemArray)))
        dtSpecial = objDAL.cfGetSpecialRuleTable("DAC_WF7", "DAC_S1", "DAC_S3", "1")
        ' From DAC_S1 to DAC_S3, with "1" passed, only rule 2 comes back, its mapping columns
        ' empty.
        Assert.Equal({strRule2 & ":::1"}, dtSpecial.Rows.Cast(Of DataRow).Select(Function(r) String.Join(":", r.ItemArray)))
        objDAL.cfDeleteSpecialDependencyRuleMappingByID(strRule1, strErr)
        ' Deleting by the first rule's id removes the mapping, so the pair counts "0".
        Assert.Equal("0", objDAL.getRuleMappingTable(strRule1, strRule2).Rows(0)(0).ToString())

        Dim strID As String = NewTransaction("DAC_WF7")
        objDAL.csInsertSpecialRuleStateInfo(strID, "DAC_S1", "DAC_S2")
        objDAL.csInsertSpecialRuleStateInfo(strID, "DAC_S1", "DAC_S3", "1")
        ' The DAC_S2 entry holds the flag 0 and its source state.
        Assert.Equal("0:DAC_S1", String.Join(":", objDAL.cfGetSpecialRuleTrans(strID, "DAC_S1", "DAC_S2").Rows(0).ItemArray))
        Assert.True(objDAL.csDeleteSpecialRuleStateInfo(strID, "DAC_S1"))
        ' After the delete, the DAC_S2 entry is gone but the DAC_S3 entry written with "1" is
        ' still found.
        Assert.Null(objDAL.cfGetSpecialRuleTrans(strID, "DAC_S1", "DAC_S2"))
        Assert.Equal("1:DAC_S1", String.Join(":", objDAL.cfGetSpecialRuleTrans(strID, "DAC_S1", "DAC_S3").Rows(0).ItemArray))

        ' An unknown rule id returns 0. A real id returns 1 and removes that rule.
        Assert.Equal(0, objDAL.cfSpecialDeleteDependentState(strWF, "9501", "-1", strErr))
        Assert.Equal(1, objDAL.cfSpecialDeleteDependentState(strWF, "9501", strRule2, strErr))
        Assert.Equal(1, objDAL.cfDeleteSpecialDependentState(strWF, "9501", "9502", strErr))
        Assert.Empty(objDAL.cfGetSpecialDependentStateDataTable(strWF, "9501").Rows.Cast(Of DataRow))
    End Sub

    ' LOB DACLOB ("Dac Motor", sub-directory DACSUB) of module M000004 with products DACP1 and
    ' DACP3 (code 9511, 9513) and, under DACSUB, DACP2 (9512); DACP3 is not shown. Group DBU_SALES
    ' may use all three.
    Friend Shared Sub DacProducts()
        ' The list covers every table the inserts below write, so the fixed keys can be inserted
        ' again on each call.
        Dim strDelete As String() = {
            "confsys.cnfgtr_dir_mstr WHERE dirindx IN ('DACLOB', 'DACSUB')", "confsys.cnfgtr_mod_node_map WHERE nodeindx LIKE 'DAC%'",
            "confsys.cnfgtr_dir_map WHERE dirindx = 'DACSUB'", "confsys.cnfgtr_node_mstr WHERE nodeindx LIKE 'DACP%'",
            "confsys.cnfgtr_dir_prod_map WHERE nodeindx LIKE 'DACP%'", "ins.uw_index_code_map WHERE prodindex LIKE 'DACP%'",
            "confsys.cnfgtr_priv_grp_prod_mop WHERE prodindx LIKE 'DACP%'", "confsys.cnfgtr_node_dtls WHERE nodeindx LIKE 'DACP%'",
            "confsys.cnfgtr_trans_prod_map WHERE trnno = 'DACT1'", "confsys.cnfgtr_frm_seq WHERE trnno = 'DACT1'",
            "ins.cnfgtr_product_general_params WHERE txt_product_code = '9511'"}
        For Each strItem As String In strDelete
            Exec("DELETE FROM " & strItem)
        Next
        Exec("INSERT INTO confsys.cnfgtr_dir_mstr VALUES ('DACLOB', 'Dac Motor'), ('DACSUB', 'Dac Motor Sub')")
        Exec("INSERT INTO confsys.cnfgtr_mod_node_map VALUES ('M000004', 'DACLOB', NULL), ('M000004', 'DACP1', 1), ('M000004', 'DACP2', 1), ('M000004', 'DACP3', 0)")
        Exec("INSERT INTO confsys.cnfgtr_dir_map VALUES ('DACSUB', 'DACLOB')")
        Exec("INSERT INTO confsys.cnfgtr_node_mstr VALUES ('DACP1', 'DacProd1', 'Dac product 1'), ('DACP2', 'DacProd2', 'Dac product 2'), ('DACP3', 'DacProd3', 'Dac product 3')")
        Exec("INSERT INTO confsys.cnfgtr_dir_prod_map VALUES ('DACLOB', 'DACP1'), ('DACSUB', 'DACP2'), ('DACLOB', 'DACP3')")
        Exec("INSERT INTO ins.uw_index_code_map VALUES ('DACP1', 9511), ('DACP2', 9512), ('DACP3', 9513)")
        Exec("INSERT INTO confsys.cnfgtr_priv_grp_prod_mop VALUES ('DBU_SALES', 'DACP1', 'MOP1'), ('DBU_SALES', 'DACP2', 'MOP2'), ('DBU_SALES', 'DACP3', 'MOP1')")
        ' These property rows are what ProductReferenceAndExclusions reads back. DACP1 comes out
        ' multi-block with parent DACP0. DACP2 comes out a package product that is not
        ' multi-block.
        Exec("INSERT INTO confsys.cnfgtr_node_dtls (nodeindx, prop_id, defval) VALUES ('DACP1', 36, 'true'), ('DACP1', 37, 'DACP0'), ('DACP2', 45, 'TRUE'), ('DACP2', 36, 'false')")
        Exec("INSERT INTO confsys.cnfgtr_trans_prod_map VALUES ('DACT1', 'DACP1')")
        ' Sequence 2 is inserted first, yet cfGetFormIndex gives DACF1. The form is chosen by its
        ' sequence number, not by insert order.
        Exec("INSERT INTO confsys.cnfgtr_frm_seq VALUES ('DACT1', 2, 'DACF2'), ('DACT1', 1, 'DACF1')")
        ' Only product code 9511 (DACP1) has a declaration mode row. DACP2 without one reads as 0.
        Exec("INSERT INTO ins.cnfgtr_product_general_params VALUES ('9511', 'DECLARATION_MODE', '2', 1)")
    End Sub

    <Fact>
    Public Sub GroupingAndMap()
        Dim objDAL As New DataAccessClass()
        Dim strErr As String = ""
        Dim strWF As String = DacWorkflow(8)
        DacProducts()
        Exec("DELETE FROM confsys.workflow_lob_grp_workflow_map WHERE txt_grp_id LIKE 'DAC_G8%'")
        ' The same group, LOB, process and workflow a second time returns 0 with the message
        ' checked next.
        Assert.Equal(1, objDAL.cfInsertGrouping("DAC_G8", "DACLOB", "9001", strWF, 0, When1, strErr))
        Assert.Equal(0, objDAL.cfInsertGrouping("DAC_G8", "DACLOB", "9001", strWF, 0, When1, strErr))
        Assert.Equal("This combination is already exists", strErr)
        ' Single also checks that the group has exactly one row.
        Dim rowGroup As DataRow = objDAL.cfGetGroupDetailsDataTable().Select("TXT_GRP_ID = 'DAC_G8'").Single()
        Assert.Equal({"Dac Motor", "NEWPOLICY", "DAC_WF8"}, {rowGroup("DIRCAPTION"), rowGroup("TXT_PROCESS_NAME"), rowGroup("TXT_WORKFLOW_NAME")})
        Assert.Equal("DAC_WF8", objDAL.cfGetWorkFlowName("DAC_G8", "DACLOB", "9001"))
        ' Another process id for the same group and LOB returns an empty name.
        Assert.Equal("", objDAL.cfGetWorkFlowName("DAC_G8", "DACLOB", "9002"))
        ' The lowercase group id still finds the row.
        Assert.Equal({"DACLOB"}, Rows(objDAL.cfGetLobForUserGroup("dac_g8"), "TXTLOB_ID"))
        Assert.Equal({"9001"}, Rows(objDAL.cfGetProcessForUserGroup("DAC_G8"), "TXT_PROCESS_ID"))
        Assert.Equal({"9001"}, Rows(objDAL.cfGetProcessForUserGroup("DAC_G8", "DACLOB"), "TXT_PROCESS_ID"))
        ' The grouping is for DACLOB only, so the sub-directory DACSUB has no process.
        Assert.Empty(objDAL.cfGetProcessForUserGroup("DAC_G8", "DACSUB").Rows.Cast(Of DataRow))
        Assert.Equal({"9001"}, Rows(objDAL.cfGetNotificationWorkFlowProcessID(strWF, "DACLOB", "DAC_G8"), "TXT_PROCESS_ID"))
        ' A grouping saved without product pages needs no product filter. The one saved with pages
        ' below does.
        Assert.False(objDAL.cfProductfilterRequered("DAC_G8", "DACLOB", "9001"))

        ' A Silverlight map with a page per product, saved again with both pages changed, then with
        ' one product's page changed and the other product left out.
        Dim arrChild(2, 2) As String
        ' Each row holds the map id (empty for a new map), the product's page address and the
        ' product code. Dim (2, 2) makes three rows, and the third, left Nothing, adds no product.
        arrChild(0, 0) = "" : arrChild(0, 1) = "http://sl/1" : arrChild(0, 2) = "9511"
        arrChild(1, 0) = "" : arrChild(1, 1) = "http://sl/2" : arrChild(1, 2) = "9512"
        Assert.Equal(1, objDAL.cfSaveGrouping("DAC_G8S", "DACLOB", "9001", strWF, 0, When1, strErr, True, arrChild, ""))
        ' The map id is read back here, since the save returns only 1 or 0.
        Dim strMap As String = objDAL.cfGetMapID("DAC_G8S", "DACLOB", "9001")
        Assert.NotEqual("", strMap)
        Assert.True(objDAL.cfProductfilterRequered("DAC_G8S", "DACLOB", "9001"))
        Assert.Equal({"Dac product 1:http://sl/1", "Dac product 2:http://sl/2"}, objDAL.cfGetGroupChildDetailsDataTable(strMap).Rows.Cast(Of DataRow).Select(Function(r) r("NODECAP").ToString() & ":" & r("TXT_SILVERLIGHT_URL").ToString()).OrderBy(Function(x) x))
        Assert.Equal("http://sl/2", objDAL.cfGetSilverLightURL("DAC_G8S", "DACLOB", "9001", "DACP2"))
        ' The group without a page map returns an empty address for the same product.
        Assert.Equal("", objDAL.cfGetSilverLightURL("DAC_G8", "DACLOB", "9001", "DACP2"))
        Assert.StartsWith("http://sl/", objDAL.cfGetSilverLightURLWWithMapID(strMap))
        Dim arrBoth(2, 2) As String
        ' Passing the existing map id, in each row and as the last argument, updates the map in
        ' place. The read below shows both products with their new addresses.
        arrBoth(0, 0) = strMap : arrBoth(0, 1) = "http://sl/1b" : arrBoth(0, 2) = "9511"
        arrBoth(1, 0) = strMap : arrBoth(1, 1) = "http://sl/2b" : arrBoth(1, 2) = "9512"
        Assert.Equal(1, objDAL.cfSaveGrouping("DAC_G8S", "DACLOB", "9001", strWF, 0, When2, strErr, True, arrBoth, strMap))
        ' The stored rows are read directly, ordered by product code, so the check does not depend
        ' on the API's order.
        Assert.Equal("9511:http://sl/1b,9512:http://sl/2b", New DataObjectClass().getSQLDataRow("SELECT string_agg(num_product_code || ':' || txt_silverlight_url, ',' ORDER BY num_product_code) FROM confsys.wf_silverlight_workflow_map WHERE txt_map_id = '" & strMap & "'")(0))
        ' A page address longer than its column is refused, and the save with it.
        arrBoth(1, 1) = "http://sl/" & New String("x"c, 1000)
        Assert.Equal(0, objDAL.cfSaveGrouping("DAC_G8S", "DACLOB", "9001", strWF, 0, When2, strErr, True, arrBoth, strMap))
        Assert.NotEqual("", strErr)
        ' This array has two rows, the second left empty. Saving only product 9511 drops the row
        ' of 9512.
        Dim arrAgain(1, 2) As String
        arrAgain(0, 0) = strMap : arrAgain(0, 1) = "http://sl/1b" : arrAgain(0, 2) = "9511"
        Assert.Equal(1, objDAL.cfSaveGrouping("DAC_G8S", "DACLOB", "9001", strWF, 0, When2, strErr, True, arrAgain, strMap))
        Assert.Equal({"Dac product 1:http://sl/1b"}, objDAL.cfGetGroupChildDetailsDataTable(strMap).Rows.Cast(Of DataRow).Select(Function(r) r("NODECAP").ToString() & ":" & r("TXT_SILVERLIGHT_URL").ToString()))

        ' Deleting the map removes the grouping and its pages: both lookups come back empty.
        Assert.Equal(1, objDAL.cfDeleteGrouping(strMap, strErr))
        Assert.Equal("", objDAL.cfGetMapID("DAC_G8S", "DACLOB", "9001"))
        Assert.Equal("", objDAL.cfGetSilverLightURLWWithMapID(strMap))
    End Sub

    <Fact>
    Public Sub ProductReferenceAndExclusions()
        Dim objDAL As New DataAccessClass()
        Dim strErr As String = ""
        Dim strWF As String = DacWorkflow(9)
        DacProducts()
        ' The LOB list holds top-level directories only. The sub-directory DACSUB is left out.
        Dim arrLOB As String() = Rows(objDAL.cfGetLOBDataTable(), "DIRINDX")
        Assert.Contains("DACLOB", arrLOB)
        Assert.DoesNotContain("DACSUB", arrLOB)
        Assert.Contains("DBU_SALES", Rows(objDAL.cfGetGroupDataTable(), "GRPID"))
        ' DBU_SALES gets DACP1 and DACSUB's DACP2, in that order. DACP3 is left out, though the
        ' group may use it.
        Assert.Equal({"DACP1:9511", "DACP2:9512"}, objDAL.cfGetProductDataTable("DACLOB", "DBU_SALES").Rows.Cast(Of DataRow).Select(Function(r) r("NODEINDX").ToString() & ":" & r("PRODCODE").ToString()))
        ' A group with no product privileges gets an empty table.
        Assert.Empty(objDAL.cfGetProductDataTable("DACLOB", "DBU_UW").Rows.Cast(Of DataRow))
        Assert.Equal("DACP0", objDAL.cfGetParentProduct("DACP1"))
        Assert.Equal("", objDAL.cfGetParentProduct("DACP2"))
        Assert.Equal("9512", objDAL.cfGetProductCode("DACP2"))
        Assert.Equal("DACP2", objDAL.cfGetProductIndex("9512"))
        ' An unknown product code gives an empty index rather than Nothing.
        Assert.Equal("", objDAL.cfGetProductIndex("1"))
        Assert.Equal("DACF1", objDAL.cfGetFormIndex("DACP1"))
        Assert.True(objDAL.cfIsMultiBlock("DACP1"))
        Assert.False(objDAL.cfIsMultiBlock("DACP2"))
        Assert.Equal(2, objDAL.cfProductDeclMode("DACP1"))
        Assert.Equal(0, objDAL.cfProductDeclMode("DACP2"))
        Assert.True(objDAL.IsPackageProduct("DACP2"))
        Assert.False(objDAL.IsPackageProduct("DACP1"))
        ' The LOB name is matched without regard to case.
        Assert.Equal({"DACLOB"}, Rows(objDAL.cfGetLOBIndxFromLOBName("dac motor"), "DIRINDX"))
        Assert.Equal({"MOP2"}, Rows(objDAL.cfGetWorkFlowModeOfOperation("DBU_SALES", "DACP2"), "MOPID"))

        Exec("DELETE FROM confsys.workflow_lob_grp_workflow_map WHERE txt_grp_id = 'DAC_G9'")
        ' This grouping row links DAC_G9 to this workflow. The excluded-products list is read
        ' through it below.
        Exec("INSERT INTO confsys.workflow_lob_grp_workflow_map (txt_grp_id, txtlob_id, txt_process_id, txt_workflow_id) VALUES ('DAC_G9', 'DACLOB', '9001', @p0)", strWF)
        ' The excluded products are passed as one comma-terminated string.
        Assert.True(objDAL.cfUpdateProcessLOBWiseExcludedProducts("9001", "DACLOB", "DACP1,DACP3,", strErr))
        Dim dtExcluded As DataTable = objDAL.cfGetProcessLOBWiseExcludedProducts("DACLOB", "DBU_SALES")
        ' NODE_INDEX is filled for an excluded product and empty otherwise. DACP3 is not a product
        ' of this listing, so it does not show.
        Assert.Equal({"DACP1:DACP1", "DACP2:"}, dtExcluded.Rows.Cast(Of DataRow).Select(Function(r) r("NODEINDX").ToString() & ":" & r("NODE_INDEX").ToString()))
        ' The list comes back without its trailing comma. A group with no grouping for this
        ' workflow gets an empty string.
        Assert.Equal("DACP1,DACP3", objDAL.cfGetProcessLOBWiseExcludedProdList("DAC_WF9", "DACLOB", "DAC_G9"))
        Assert.Equal("", objDAL.cfGetProcessLOBWiseExcludedProdList("DAC_WF9", "DACLOB", "DAC_G8"))
        ' Saving an empty list clears the exclusions.
        Assert.True(objDAL.cfUpdateProcessLOBWiseExcludedProducts("9001", "DACLOB", "", strErr))
        Assert.Equal("", objDAL.cfGetProcessLOBWiseExcludedProdList("DAC_WF9", "DACLOB", "DAC_G9"))
    End Sub

    <Fact>
    Public Sub GroupNotificationConfig()
        Dim objDAL As New DataAccessClass()
        Dim strErr As String = ""
        Dim strWF As String = DacWorkflow(10)
        ' DAC_GA's row for 9501 ends in "1", "1" and DAC_GB's row for 9502 in "1", "0". The checks
        ' below find an owner at Dac one and a modifier at Dac two.
        Assert.Equal(1, objDAL.cfInsertNotification("DAC_GA", "9501", strWF, "Approve", "Mail", "Sms", "1", "1", 0, When1, strErr))
        Assert.Equal(1, objDAL.cfInsertNotification("DAC_GB", "9502", strWF, "Check", "", "", "1", "0", 0, When1, strErr))
        ' Another group for the same state and workflow is refused. A state of a workflow takes
        ' one row, whatever the group.
        Assert.Equal(0, objDAL.cfInsertNotification("DAC_GX", "9501", strWF, "Again", "", "", "1", "1", 0, When1, strErr))
        Assert.Equal("This combination is already exists", strErr)
        ' DataTable.Select filters the rows to this workflow. The LINQ Select then joins display
        ' name and group.
        Assert.Equal({"Dac one:DAC_GA", "Dac two:DAC_GB"}, objDAL.cfGetNotificationDetailsDataTable().Select("TXT_WORKFLOW_NAME = 'DAC_WF10'").Select(Function(r) r("TXT_STATE_DISPLAY_NAME").ToString() & ":" & r("TXT_NOTIFI_GRP_ID").ToString()))
        Assert.True(objDAL.cfOwnerOfWorkflowStateExists(strWF, "Dac one"))
        Assert.False(objDAL.cfOwnerOfWorkflowStateExists(strWF, "Dac two"))
        Assert.True(objDAL.cfOwnerOfAnyOtherStateExists(strWF, "Dac two"))
        Assert.False(objDAL.cfOwnerOfAnyOtherStateExists(strWF, "Dac one"))
        Assert.True(objDAL.cfOwnerOfAnyStateExists(strWF))
        Assert.True(objDAL.cfModifierOfWorkflowStateExists(strWF, "Dac two"))
        Assert.False(objDAL.cfModifierOfWorkflowStateExists(strWF, "Dac one"))
        Assert.True(objDAL.cfModifierOfAnyOtherStateExists(strWF, "Dac one"))
        Assert.False(objDAL.cfModifierOfAnyOtherStateExists(strWF, "Dac two"))
        Assert.True(objDAL.cfModifierOfAnyStateExists(strWF))

        ' The update replaces the group of 9501 with DAC_GC. DAC_GB at 9502 stays, but it has no
        ' details row of its own.
        Assert.Equal(1, objDAL.cfUpdateWorkflowNotification("DAC_GC", "9501", strWF, "Approve now", "", "", "1", "1", 0, When2, strErr))
        Assert.Equal({"DAC_GC"}, Rows(objDAL.cfGetNotificationWorkFlowDetails(strWF, "9501"), "TXT_NOTIFI_GRP_ID"))
        Assert.Empty(objDAL.cfGetNotificationWorkFlowDetails(strWF, "9502").Rows.Cast(Of DataRow))
        Assert.Equal({"1"}, Rows(objDAL.cfGetNotificationStatusForWF(strWF), "TXT_BACK_NOTIF_REQD"))
        Assert.True(objDAL.cfISBackNotificationEnabledForWorkFlow("DAC_WF10"))
        ' Setting the back-notification flag to "0" turns back notification off for the workflow
        ' by name.
        Assert.Equal(1, objDAL.cfUpdateNotifReqForWF(strWF, "0", strErr))
        Assert.Equal({"0"}, Rows(objDAL.cfGetNotificationStatusForWF(strWF), "TXT_BACK_NOTIF_REQD"))
        Assert.False(objDAL.cfISBackNotificationEnabledForWorkFlow("DAC_WF10"))
        Dim strID As String = NewTransaction("DAC_WF10")
        ' For a new transaction, the states to enable are the two that have notification rows.
        Assert.Equal({"DAC_S1", "DAC_S2"}, Rows(objDAL.cfGetStateforNotificationFetchToEnable(strID), "TXT_STATE_NAME").OrderBy(Function(x) x))

        ' The owner's state goes only after the other groups' states.
        Assert.Equal(0, objDAL.cfDeleteNotification("DAC_GC", "Dac one", strWF, "1", strErr))
        Assert.Equal("Before deleting state with owner group delete states with non-owner groups first.", strErr)
        Assert.True(objDAL.cfOwnerOfAnyStateExists(strWF))
        ' Deleting the non-owner group first lets the owner's state go next, which leaves no owner
        ' in the workflow.
        Assert.Equal(1, objDAL.cfDeleteNotification("DAC_GB", "Dac two", strWF, "0", strErr))
        Assert.Equal(1, objDAL.cfDeleteNotification("DAC_GC", "Dac one", strWF, "1", strErr))
        Assert.False(objDAL.cfOwnerOfAnyStateExists(strWF))
    End Sub

    <Fact>
    Public Sub StateMailAndSmsConfig()
        Dim objDAL As New DataAccessClass()
        Dim strErr As String = ""
        Dim strWF As String = DacWorkflow(11)
        ' The fifth argument picks the channel, 0 mail and 1 SMS. "Normal" and "Approval" rows of
        ' the same state are kept apart.
        Assert.Equal(1, objDAL.cfInsertStateNotification("9501", strWF, 1, 0, 0, "a@dac.test", "Body A", "Subject A", "", 0, "Normal", 0, When1, strErr))
        Assert.Equal(1, objDAL.cfInsertStateNotification("9501", strWF, 1, 0, 1, "", "Sms A", "", "", 1, "Normal", 0, When1, strErr))
        Assert.Equal(1, objDAL.cfInsertStateNotification("9501", strWF, 1, 0, 0, "b@dac.test", "Approve", "Subject B", "", 0, "Approval", 0, When1, strErr))
        Assert.Equal(1, objDAL.cfInsertStateNotification("9502", strWF, 1, 0, 0, "d@dac.test", "Body D", "Subject D", "", 0, "Normal", 0, When1, strErr))
        ' Another normal mail row for 9501 is refused, even with other flags.
        Assert.Equal(0, objDAL.cfInsertStateNotification("9501", strWF, 0, 1, 0, "x@dac.test", "Again", "", "", 0, "Normal", 0, When1, strErr))
        Assert.Equal("This combination already exists", strErr)
        ' Channel 0 lists the three mail rows of this workflow, channel 1 its one SMS row.
        Assert.Equal({"a@dac.test", "b@dac.test", "d@dac.test"}, objDAL.cfGetStateNotificationDetailsDataTable(0).Select("TXT_WORKFLOW_NAME = 'DAC_WF11'").Select(Function(r) r("TXT_TO_MAILID").ToString()).OrderBy(Function(x) x))
        Assert.Equal({"Sms A"}, objDAL.cfGetStateNotificationDetailsDataTable(1).Select("TXT_WORKFLOW_NAME = 'DAC_WF11'").Select(Function(r) r("TXT_MESSAGE_BODY").ToString()))
        ' The update replaces 9501's normal mail row. The lookups below then find the new address.
        Assert.Equal(1, objDAL.cfUpdateWorkflowStateNotification("9501", strWF, 0, 1, 0, "c@dac.test", "Body C", "Subject C", "", 0, "Normal", 0, When2, strErr))

        Dim strID As String = NewTransaction("DAC_WF11")
        Assert.Equal({"c@dac.test"}, Rows(objDAL.cfGetStateNotificationDetails(strID, "DAC_S1", 0), "TXT_TO_MAILID"))
        ' For a transaction, the normal mail, the SMS and the approval mail of a state are each
        ' found on their own.
        Assert.Equal({"Sms A"}, Rows(objDAL.cfGetStateNotificationDetails(strID, "DAC_S1", 1), "TXT_MESSAGE_BODY"))
        Assert.Equal({"b@dac.test"}, Rows(objDAL.cfGetStateNotificationDetailsForApproval(strID, "DAC_S1", 0), "TXT_TO_MAILID"))
        Assert.Empty(objDAL.cfGetStateNotificationDetails(strID, "DAC_S2", 1).Rows.Cast(Of DataRow))
        ' DAC_S1 completes DAC_S2 with it: the mail of DAC_S2 goes too.
        Exec("INSERT INTO confsys.workflow_comp_state_dep_rule (txt_state_id, txt_comp_state_dep_id, txt_workflow_id, txt_on_complete) VALUES (9501, 9502, @p0, 0)", strWF)
        Assert.Equal({"d@dac.test"}, Rows(objDAL.cfGetCompleteStateDetails(strID, "DAC_S1"), "TXT_TO_MAILID"))
        ' DAC_S2 completes no other state, so it has no completion details.
        Assert.Empty(objDAL.cfGetCompleteStateDetails(strID, "DAC_S2").Rows.Cast(Of DataRow))

        ' The normal mail row is deleted by display and workflow name. The approval row stays
        ' until its own delete.
        Assert.Equal(1, objDAL.cfDeleteStateNotification("Dac one", "DAC_WF11", 0, strErr))
        Assert.Empty(objDAL.cfGetStateNotificationDetails(strID, "DAC_S1", 0).Rows.Cast(Of DataRow))
        Assert.Equal({"b@dac.test"}, Rows(objDAL.cfGetStateNotificationDetailsForApproval(strID, "DAC_S1", 0), "TXT_TO_MAILID"))
        Assert.Equal(1, objDAL.cfDeleteStateApprovalNotification("Dac one", "DAC_WF11", 0, strErr))
        Assert.Empty(objDAL.cfGetStateNotificationDetailsForApproval(strID, "DAC_S1", 0).Rows.Cast(Of DataRow))
    End Sub

    <Fact>
    Public Sub ApprovalConditionsSuppressOpenAndViewRestriction()
        Dim objDAL As New DataAccessClass()
        Dim strErr As String = ""
        Dim strWF As String = DacWorkflow(12)
        DacProducts()
        Exec("DELETE FROM confsys.workflow_appr_cond WHERE txt_dir_indx LIKE 'DAC%'")
        ' Each LOB takes one approval condition. A second one for DACLOB is refused, and later
        ' changes go through the update.
        Assert.Equal(1, objDAL.cfInsertLOBApprCondDataTable("DACLOB", "SI > 100", 0, When1, strErr))
        Assert.Equal(1, objDAL.cfInsertLOBApprCondDataTable("DACSUB", "SI > 200", 0, When1, strErr))
        Assert.Equal(0, objDAL.cfInsertLOBApprCondDataTable("DACLOB", "SI > 300", 0, When1, strErr))
        Assert.Equal("Approval Condition for this LOB is already defined", strErr)
        Assert.Equal(1, objDAL.cfUpdateLOBApprCondDataTable("DACSUB", "SI > 250", 0, When2, strErr))
        ' Ordinal order puts "Dac Motor Sub:" first, because the space after Motor sorts before
        ' the colon.
        Assert.Equal({"Dac Motor Sub:SI > 250", "Dac Motor:SI > 100"}, objDAL.cfGetLOBApprCondDataTable().Select("DIRINDX LIKE 'DAC*'").Select(Function(r) r("DIRCAPTION").ToString() & ":" & r("TXT_APPR_COND").ToString()).OrderBy(Function(x) x, StringComparer.Ordinal))

        ' Approval requests of a transaction's proposal are kept open at DAC_S1 and closed at DAC_S2.
        Assert.Equal(1, objDAL.cfInsertStateApprovalSuppressOpenDetails(strWF, "9501", "1", 0, When1, strErr))
        Assert.Equal(1, objDAL.cfInsertStateApprovalSuppressOpenDetails(strWF, "9502", "1", 0, When1, strErr))
        ' A second save for 9502 replaces its "1" with "0" rather than adding a row.
        Assert.Equal(1, objDAL.cfInsertStateApprovalSuppressOpenDetails(strWF, "9502", "0", 0, When2, strErr))
        Dim dtOpen As DataTable = objDAL.cfGetStateApprovalSuppressOpenDetails(strWF, "'DAC_S1','DAC_S2','DAC_S3'")
        ' DAC_S3 has no row and still comes back, with an empty value, so every named state is
        ' listed.
        Assert.Equal({"Dac one:1", "Dac three:", "Dac two:0"}, dtOpen.Rows.Cast(Of DataRow).Select(Function(r) r("TXT_STATE_DISPLAY_NAME").ToString() & ":" & r("NUM_APRV_OPEN_SUPPRESS_STATE").ToString()).OrderBy(Function(x) x, StringComparer.Ordinal))
        Dim strID As String = NewTransaction("DAC_WF12")
        ' The link id DACR<id> ties the requests below to this transaction.
        objDAL.csGUIDLinkIDMapping(strID, "DACR" & strID, "DAC_S1", "")
        Exec("DELETE FROM ins.cnfgtr_request WHERE trans_no LIKE 'DACR%'")
        ' Both requests start as I: 9512 belongs to this transaction, 9513 to another one.
        Exec("INSERT INTO ins.cnfgtr_request (requestid, trans_no, request_status) VALUES (9512, @p0, 'I'), (9513, 'DACR-other', 'I')", "DACR" & strID)
        Dim Status As Func(Of String) = Function() New DataObjectClass().getSQLDataRow("SELECT string_agg(request_status, ',' ORDER BY requestid) FROM ins.cnfgtr_request WHERE trans_no LIKE 'DACR%'")(0).ToString()
        ' At DAC_S2 (flag 0) the call returns True and sets only this transaction's request to A,
        ' giving "A,I".
        Assert.True(objDAL.cfSuppressOpenApprovalState(strID, "DAC_S2", ""))
        Assert.Equal("A,I", Status())
        ' At DAC_S1 (flag 1) it returns False and sets the request back to I.
        Assert.False(objDAL.cfSuppressOpenApprovalState(strID, "DAC_S1", "DACR" & strID))
        Assert.Equal("I,I", Status())
        ' A state with no row returns False.
        Assert.False(objDAL.cfSuppressOpenApprovalState(strID, "DAC_S3", ""))
        ' A request approved "and modify" by a user of the group that held it.
        Exec("INSERT INTO ins.cnfgtr_request (requestid, trans_no, grpid, forwardedgprid, request_status, approveduserid, isapprovedandmodify) VALUES (9514, '95121', 'DBU_SALES', 'DBU_UW', 'A', 'DBU_U2', 'Y')")
        ' Only the approving user gets "1". Another user of the group gets "NA".
        Assert.Equal("1", objDAL.getWorkflowApprovalStatus("DBU_UW", "DBU_U2", "95121"))
        Assert.Equal("NA", objDAL.getWorkflowApprovalStatus("DBU_UW", "DBU_U1", "95121"))
        Exec("DELETE FROM ins.cnfgtr_request WHERE requestid = 9514")
        Assert.Equal(1, objDAL.cfDeleteStateApprovalSuppressOpenDetails(strWF, "9502", strErr))
        ' Once deleted, DAC_S2 shows an empty value again.
        Assert.Equal("", objDAL.cfGetStateApprovalSuppressOpenDetails(strWF, "'DAC_S2'").Rows(0)("NUM_APRV_OPEN_SUPPRESS_STATE").ToString())

        ' Role DAC_AGENTS sees only its own transactions, an intermediary also its children's.
        Exec("DELETE FROM confsys.wf_rolebased_trans_restriction WHERE txt_workflow_role LIKE 'DAC_%'")
        Exec("DELETE FROM confsys.cnfgtr_user_dtls WHERE userid LIKE 'DBU_U%'")
        Exec("DELETE FROM ins.genmst_intermediary WHERE txt_intermediary_cd LIKE 'DACI%'")
        ' DBU_U1, who made the transactions, is intermediary DACI2. DACI2's parent is DACI1.
        Exec("INSERT INTO confsys.cnfgtr_user_dtls (userid, category, code) VALUES ('DBU_U1', 'INTERMEDIARY', 'DACI2')")
        Exec("INSERT INTO ins.genmst_intermediary (txt_intermediary_cd, txt_parent_intermediary_cd) VALUES ('DACI2', 'DACI1'), ('DACI1', NULL)")
        ' The call returns "1" on success. A second insert for the same role returns " Record
        ' already exists", with its leading space.
        Assert.Equal("1", objDAL.cfUpdateorInsertTransactionRestriction("DAC_AGENTS", 1, 1, 0))
        Assert.Equal("1", objDAL.cfUpdateorInsertTransactionRestriction("DAC_CLERKS", 0, 0, 0))
        Assert.Equal(" Record already exists", objDAL.cfUpdateorInsertTransactionRestriction("DAC_AGENTS", 1, 0, 0))
        ' The two flags come back as Y and N.
        Assert.Equal({"DAC_AGENTS:Y:Y", "DAC_CLERKS:N:N"}, objDAL.cfGetTransactionRestriction().Select("TXT_WORKFLOW_ROLE LIKE 'DAC_*'").Select(Function(r) String.Join(":", r.ItemArray)).OrderBy(Function(x) x))
        ' The user's own intermediary code gives access, and the lowercase role name still
        ' matches.
        Assert.True(objDAL.IsAuthorized2Viewtransaction("DBU_U1", "DACI2", "dac_agents", "Intermediary", strID))
        ' DACI1, parent of the creator's DACI2, may view. DACI3 may not, and neither may DACI1
        ' under category AGENT.
        Assert.True(objDAL.IsAuthorized2Viewtransaction("OTHER", "DACI1", "DAC_AGENTS", "INTERMEDIARY", strID))
        Assert.False(objDAL.IsAuthorized2Viewtransaction("OTHER", "DACI3", "DAC_AGENTS", "INTERMEDIARY", strID))
        Assert.False(objDAL.IsAuthorized2Viewtransaction("OTHER", "DACI1", "DAC_AGENTS", "AGENT", strID))
        ' DAC_CLERKS has no restriction, so any intermediary may view.
        Assert.True(objDAL.IsAuthorized2Viewtransaction("OTHER", "DACI3", "DAC_CLERKS", "INTERMEDIARY", strID))
        ' The last argument 1 updates the existing row. Its second flag turns N, and the parent no
        ' longer sees the child's transaction.
        Assert.Equal("1", objDAL.cfUpdateorInsertTransactionRestriction("DAC_AGENTS", 1, 0, 1))
        Assert.Equal({"DAC_AGENTS:Y:N"}, objDAL.cfGetTransactionRestriction().Select("TXT_WORKFLOW_ROLE = 'DAC_AGENTS'").Select(Function(r) String.Join(":", r.ItemArray)))
        Assert.False(objDAL.IsAuthorized2Viewtransaction("OTHER", "DACI1", "DAC_AGENTS", "INTERMEDIARY", strID))
        Assert.Equal(1, objDAL.cfDeleteTransactionRestriction("DAC_AGENTS", 1, 0))
        ' Once the restriction row is deleted, any intermediary may view again.
        Assert.True(objDAL.IsAuthorized2Viewtransaction("OTHER", "DACI3", "DAC_AGENTS", "INTERMEDIARY", strID))
        Assert.Equal({"DAC_CLERKS"}, objDAL.cfGetTransactionRestriction().Select("TXT_WORKFLOW_ROLE LIKE 'DAC_*'").Select(Function(r) r(0).ToString()))
    End Sub
End Class
