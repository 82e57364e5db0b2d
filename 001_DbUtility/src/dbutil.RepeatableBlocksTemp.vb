' Builds Oracle parameter sets for stored procedures that record a transaction's accounting data
' and copy its repeatable blocks between temporary transaction records, and turns each procedure's
' outcome into an integer status. InsertACData is the entry point for accounting data. When the
' transaction is not being finalized, it hands off to InsertACData4TempToTabDataTransfer, which
' calls a different procedure with a smaller parameter set. Both accounting methods run their
' procedure through the caller-supplied late-bound ObjObject, read a message back, and return 1
' only when that message is empty or "NA". Copy_Repeatable_BlocksTemp instead binds named
' parameters on a caller-supplied database object, runs an anonymous PL/SQL block, and clears
' those parameters afterwards so the object is left empty for its next use.
Imports System.Data.SqlClient
Imports System.Data.OracleClient
Imports logging.logclass
Imports Datedll
Imports CORM.Data


Partial Public Class dbutil

    ''' <summary>
    ''' Non-finalizing path reached from InsertACData when IsFinalizeTrans is False: sends the
    ''' reference, fetch and sum-insured values plus the transaction id and time to
    ''' Update_Proposal_Data and returns 1 or 0 according to the message that comes back.
    ''' </summary>
    Public Overloads Function InsertACData4TempToTabDataTransfer(ByVal Ref_No As Double, ByVal Ref_Date As String, ByVal Fetch_Ref_No As Double, ByVal Fetch_Ref_Date As String, ByVal Fetch_Mode As Integer, ByVal TotalSI As Double, ByVal EndorsementSI As Double, ByRef ObjObject As Object, ByRef O_Msg As String, ByVal dclass As Datedll.DateClass, Optional ByVal strLVTransID As String = "9999999999", Optional ByVal strLVTransTime As String = "01/01/1100 01:01:01", Optional ByVal strProductCode As String = "0") As Integer
        Try
            ' Thirteen slots, indices 0 to 12; o_flag and o_msg are the only outputs, every other
            ' slot is an input set below.
            Dim AccsParam(12) As OracleParameter
            AccsParam(0) = New OracleParameter("i_reff_no", OracleType.Number)
            AccsParam(1) = New OracleParameter("i_reff_date", OracleType.DateTime)
            AccsParam(2) = New OracleParameter("i_Fetch_Ref_No", OracleType.Number)
            AccsParam(3) = New OracleParameter("i_Fetch_Ref_Date", OracleType.DateTime)
            AccsParam(4) = New OracleParameter("i_Fetch_Mode", OracleType.Number)
            AccsParam(5) = New OracleParameter("i_totalSI", OracleType.Number)
            AccsParam(6) = New OracleParameter("i_endorsementSI", OracleType.Number)
            AccsParam(7) = New OracleParameter("i_TRANS_ID", OracleType.Number)
            AccsParam(8) = New OracleParameter("i_Trans_Date", OracleType.DateTime)

            AccsParam(9) = New OracleParameter("o_flag", OracleType.VarChar, 100)
            AccsParam(10) = New OracleParameter("o_msg", OracleType.VarChar, 100)
            AccsParam(11) = New OracleParameter("i_IsFinalizeTrans", OracleType.Number)
            AccsParam(12) = New OracleParameter("i_Product_Code", OracleType.Number)
            AccsParam(0).Direction = ParameterDirection.Input
            AccsParam(0).Value = Ref_No
            AccsParam(1).Direction = ParameterDirection.Input
            ' Because Ref_Date is a String, String.Format returns it unchanged, so CDate parses
            ' the raw text with the current culture's date rules; unparseable text throws and ends
            ' in the Catch.
            AccsParam(1).Value = CDate(String.Format("{0:dd/MM/yyyy}", Ref_Date))
            AccsParam(2).Direction = ParameterDirection.Input
            AccsParam(2).Value = Fetch_Ref_No
            AccsParam(3).Direction = ParameterDirection.Input
            AccsParam(3).Value = CDate(String.Format("{0:dd/MM/yyyy}", Fetch_Ref_Date))
            AccsParam(4).Direction = ParameterDirection.Input
            AccsParam(4).Value = Fetch_Mode
            AccsParam(5).Direction = ParameterDirection.Input
            AccsParam(5).Value = TotalSI
            AccsParam(6).Direction = ParameterDirection.Input
            AccsParam(6).Value = EndorsementSI
            AccsParam(7).Direction = ParameterDirection.Input
            ' The transaction id arrives as a string (default "9999999999") while the parameter is
            ' typed Number, so converting it is left to the provider when the call runs.
            AccsParam(7).Value = strLVTransID
            AccsParam(8).Direction = ParameterDirection.Input
            ' The time text is reshaped through DateClass with an Oracle-style mask before
            ' binding; the default "01/01/1100 01:01:01" applies when the caller supplies none.
            AccsParam(8).Value = dclass.FormatString(strLVTransTime, "dd/mm/yyyy hh24:mi:ss")
            AccsParam(9).Direction = ParameterDirection.Output
            AccsParam(10).Direction = ParameterDirection.Output
            AccsParam(11).Direction = ParameterDirection.Input
            ' Fixed at 0 because this method only runs for a transaction that is not being
            ' finalized.
            AccsParam(11).Value = 0
            AccsParam(12).Direction = ParameterDirection.Input
            ' CInt throws on non-numeric text, which the Catch turns into 0; InsertACData passes
            ' its Double Prod_Code here, so 12 arrives as "12" and binds as 12.
            AccsParam(12).Value = CInt(strProductCode)
            Dim varArrayList As ArrayList = ObjObject.getProcArrayList("Update_Proposal_Data", AccsParam)
            ' The second entry of the returned list is taken as the message; a DBNull becomes "",
            ' which the Finally treats as success.
            O_Msg = IIf(IsDBNull(varArrayList(1)), "", varArrayList(1))
        Catch e As Exception
            InsertACData4TempToTabDataTransfer = 0
            O_Msg = e.Message
        Finally

            ' Runs after both the normal path and the Catch, so the result depends only on O_Msg:
            ' "" or "NA" gives 1, while anything else, including an exception message, gives 0 and
            ' overrides the value set in the Catch.
            If O_Msg = "" Or O_Msg = "NA" Then
                InsertACData4TempToTabDataTransfer = 1
            Else
                InsertACData4TempToTabDataTransfer = 0
            End If

        End Try
    End Function
    ''' <summary>
    ''' Records accounting data for a transaction through PROC_UW_POPULATE_AC_DATA_CALL. It returns
    ''' 1 when the resulting message is "" or "NA" and 0 otherwise, with the message left in O_Msg.
    ''' </summary>
    Overloads Function InsertACData(ByVal Ref_No As Double, ByVal Ref_Date As String, ByVal Policy_No As String, ByVal Endorsement_No As String, ByVal Dept_Code As Double, ByVal Prod_Code As Double, ByVal Area_Off_Code As String, ByVal Customer_ID As String, ByVal Prop_Status As String, ByVal Net_Prm As Double, ByVal Service_Tax As Double, ByVal Stamp_Duty As Double, ByVal ERF_Amount As Double, ByVal Commission As Double, ByVal Intermediary_Code As String, ByVal User_Group As String, ByRef O_Msg As String, ByVal Fetch_Ref_No As Double, ByVal Fetch_Ref_Date As String, ByVal Fetch_Mode As Integer, ByVal TotalSI As Double, ByVal EndorsementSI As Double, Optional ByRef ObjObject As Object = Nothing, Optional ByVal TransferFee As Double = 0, Optional ByVal Payee_Customer_id As String = "NULL", Optional ByVal IsFinalizeTrans As Boolean = True, Optional ByVal IsMultiblock As Integer = 0, Optional ByVal strLVTransID As String = "9999999999", Optional ByVal strLVTransTime As String = "01/01/1100 01:01:01", Optional ByVal strLVModeOfOperation As String = "", Optional ByVal strLVProductIndex As String = "") As Integer
        'added paramters: Sp.Payercustid
        Dim dclass As New Datedll.DateClass
        ' Checked first, so the non-final path skips the payer check and the user-group cleanup,
        ' and uses only the reference, fetch, sum-insured and transaction values.
        If IsFinalizeTrans = False Then
            Return InsertACData4TempToTabDataTransfer(Ref_No, Ref_Date, Fetch_Ref_No, Fetch_Ref_Date, Fetch_Mode, TotalSI, EndorsementSI, ObjObject, O_Msg, dclass, strLVTransID, strLVTransTime, Prod_Code)
        End If
        ' "NULL" is the literal default text, not Nothing; a finalizing caller must pass a real
        ' payer id or gets 0 with this message and no procedure call.
        If Payee_Customer_id = "NULL" Then
            O_Msg = "Payer Customer ID cannot be null"
            Return 0
        End If
        ' Single quotes are stripped, so "'ADMIN'" is sent as "ADMIN".
        User_Group = Replace(User_Group, "'", "")
        Try
            ' Twenty-nine slots, indices 0 to 28; o_msg is the only output and is sized for 4000
            ' characters, unlike the 100 used on the temporary path.
            Dim AccsParam(28) As OracleParameter
            AccsParam(0) = New OracleParameter("i_reff_no", OracleType.Number)
            AccsParam(1) = New OracleParameter("i_reff_date", OracleType.DateTime)
            AccsParam(2) = New OracleParameter("i_Fetch_Ref_No", OracleType.Number)
            AccsParam(3) = New OracleParameter("i_Fetch_Ref_Date", OracleType.DateTime)
            AccsParam(4) = New OracleParameter("i_Fetch_Mode", OracleType.Number)
            AccsParam(5) = New OracleParameter("i_policy_no", OracleType.VarChar, 15)
            AccsParam(6) = New OracleParameter("i_endt_number", OracleType.VarChar, 15)
            AccsParam(7) = New OracleParameter("i_dept_code", OracleType.Number)
            AccsParam(8) = New OracleParameter("i_prod_code", OracleType.Number)
            AccsParam(9) = New OracleParameter("i_area_off_cd", OracleType.VarChar, 10)
            AccsParam(10) = New OracleParameter("i_customer_id", OracleType.VarChar, 20)
            AccsParam(11) = New OracleParameter("i_prop_status", OracleType.VarChar, 1)
            AccsParam(12) = New OracleParameter("i_net_prem", OracleType.Number)
            AccsParam(13) = New OracleParameter("i_ser_tax", OracleType.Number)
            AccsParam(14) = New OracleParameter("i_stamp_duty", OracleType.Number)
            AccsParam(15) = New OracleParameter("i_erf_amount", OracleType.Number)
            AccsParam(16) = New OracleParameter("i_commision", OracleType.Number)
            AccsParam(17) = New OracleParameter("i_intermediary_cd", OracleType.VarChar, 20)



            AccsParam(18) = New OracleParameter("i_transferfees", OracleType.Number)
            AccsParam(19) = New OracleParameter("i_payercustid", OracleType.VarChar, 20)


            AccsParam(20) = New OracleParameter("i_user_group", OracleType.VarChar, 20)
            AccsParam(21) = New OracleParameter("i_totalSI", OracleType.Number)
            AccsParam(22) = New OracleParameter("i_endorsementSI", OracleType.Number)
            AccsParam(23) = New OracleParameter("i_TRANS_ID", OracleType.Number)
            AccsParam(24) = New OracleParameter("i_Trans_Date", OracleType.DateTime)
            AccsParam(25) = New OracleParameter("o_msg", OracleType.VarChar, 4000)
            AccsParam(26) = New OracleParameter("I_MODEOFOPERATION", OracleType.VarChar, 30)
            AccsParam(27) = New OracleParameter("I_IsMultiblock", OracleType.Number)
            AccsParam(28) = New OracleParameter("I_ProductIndex", OracleType.VarChar, 10)

            AccsParam(0).Direction = ParameterDirection.Input
            AccsParam(0).Value = Ref_No
            AccsParam(1).Direction = ParameterDirection.Input
            ' As in the temporary path, Format leaves the string untouched and CDate alone does
            ' the parsing.
            AccsParam(1).Value = CDate(String.Format("{0:dd/MM/yyyy}", Ref_Date))
            AccsParam(2).Direction = ParameterDirection.Input
            AccsParam(2).Value = Fetch_Ref_No
            AccsParam(3).Direction = ParameterDirection.Input
            AccsParam(3).Value = CDate(String.Format("{0:dd/MM/yyyy}", Fetch_Ref_Date))
            AccsParam(4).Direction = ParameterDirection.Input
            AccsParam(4).Value = Fetch_Mode
            AccsParam(5).Direction = ParameterDirection.Input
            AccsParam(5).Value = Policy_No
            AccsParam(6).Direction = ParameterDirection.Input
            AccsParam(6).Value = Endorsement_No
            AccsParam(7).Direction = ParameterDirection.Input
            AccsParam(7).Value = Dept_Code
            AccsParam(8).Direction = ParameterDirection.Input
            AccsParam(8).Value = Prod_Code
            AccsParam(9).Direction = ParameterDirection.Input
            AccsParam(9).Value = Area_Off_Code
            AccsParam(10).Direction = ParameterDirection.Input
            AccsParam(10).Value = Customer_ID
            AccsParam(11).Direction = ParameterDirection.Input
            AccsParam(11).Value = Prop_Status
            AccsParam(12).Direction = ParameterDirection.Input
            AccsParam(12).Value = Net_Prm
            AccsParam(13).Direction = ParameterDirection.Input
            AccsParam(13).Value = Service_Tax
            AccsParam(14).Direction = ParameterDirection.Input
            AccsParam(14).Value = Stamp_Duty
            AccsParam(15).Direction = ParameterDirection.Input
            AccsParam(15).Value = ERF_Amount
            AccsParam(16).Direction = ParameterDirection.Input
            AccsParam(16).Value = Commission
            AccsParam(17).Direction = ParameterDirection.Input
            AccsParam(17).Value = Intermediary_Code



            AccsParam(18).Direction = ParameterDirection.Input
            AccsParam(18).Value = TransferFee
            AccsParam(19).Direction = ParameterDirection.Input
            AccsParam(19).Value = Payee_Customer_id

            AccsParam(20).Direction = ParameterDirection.Input
            AccsParam(20).Value = User_Group
            AccsParam(21).Direction = ParameterDirection.Input
            AccsParam(21).Value = TotalSI
            AccsParam(22).Direction = ParameterDirection.Input
            AccsParam(22).Value = EndorsementSI

            AccsParam(23).Direction = ParameterDirection.Input
            AccsParam(23).Value = strLVTransID
            AccsParam(24).Direction = ParameterDirection.Input
            AccsParam(24).Value = dclass.FormatString(strLVTransTime, "dd/mm/yyyy hh24:mi:ss")
            AccsParam(25).Direction = ParameterDirection.Output
            AccsParam(26).Direction = ParameterDirection.Input
            AccsParam(26).Value = strLVModeOfOperation
            AccsParam(27).Direction = ParameterDirection.Input
            ' IsMultiblock is an Integer flag defaulting to 0 and is passed through as a number.
            AccsParam(27).Value = IsMultiblock
            AccsParam(28).Direction = ParameterDirection.Input
            AccsParam(28).Value = strLVProductIndex
            ' ObjObject is late-bound and optional; left as Nothing, this call raises an
            ' exception, and the Catch and Finally turn it into 0 with the exception text in
            ' O_Msg.
            Dim varArrayList As ArrayList = ObjObject.getProcArrayList("PROC_UW_POPULATE_AC_DATA_CALL", AccsParam)
            ' An error reported by ObjObject takes precedence over the list; otherwise the first
            ' entry is the message here, whereas the temporary path reads the second.
            If ObjObject.ErrorMessage = "" Then
                O_Msg = IIf(IsDBNull(varArrayList(0)), "", varArrayList(0))
            Else
                O_Msg = ObjObject.ErrorMessage
            End If
        Catch e As Exception
            InsertACData = 0
            O_Msg = e.Message
        Finally

            ' Same status rule as the temporary path: only "" or "NA" counts as success, and this
            ' check overrides the 0 set in the Catch.
            If O_Msg = "" Or O_Msg = "NA" Then
                InsertACData = 1
            Else
                InsertACData = 0
            End If

        End Try
    End Function
    ' Function for copy repeatable blocks from temp to temp
    '
    Public Function Copy_Repeatable_BlocksTemp(ByVal TRANS_ID_OLD As String, ByVal TRANS_DT_OLD As String, ByVal TRANS_ID_NEW As String, ByVal TRANS_DT_NEW As String, ByVal RSKSRL As Integer, ByVal NEWSRL As Integer, ByVal DOUPDATE As String, ByRef ERRTEXT As String, Optional ByRef objCVOraDatabase As Object = Nothing) As Integer

        ' Despite its name, ErrorMsg holds the PL/SQL block text that gets executed, not an error.
        Dim ErrorMsg As String
        Try
            ' These names must match the colon-prefixed placeholders in the block text below,
            ' since binding is by name.
            objCVOraDatabase.Parameters.Add("i_TRANS_ID_OLD", TRANS_ID_OLD, 1, 1)
            objCVOraDatabase.Parameters.Add("i_TRANS_DT_OLD", TRANS_DT_OLD, 1, 12)
            objCVOraDatabase.Parameters.Add("i_TRANS_ID_NEW", TRANS_ID_NEW, 1, 1)
            objCVOraDatabase.Parameters.Add("i_TRANS_DT_NEW", TRANS_DT_NEW, 1, 12)
            objCVOraDatabase.Parameters.Add("i_RSKSRL", RSKSRL, 1, 2)
            objCVOraDatabase.Parameters.Add("i_NEWSRL", NEWSRL, 1, 2)
            objCVOraDatabase.Parameters.Add("i_DOUPDATE", DOUPDATE, 1, 1)
            ' The caller's current ERRTEXT is given as the starting value of the one parameter
            ' read back after execution.
            objCVOraDatabase.Parameters.Add("o_ERRTEXT", ERRTEXT, 2, 1)

            ErrorMsg = "Begin COPY_REPEATABLE_BLOCKS(:i_TRANS_ID_OLD,:i_TRANS_DT_OLD,:i_TRANS_ID_NEW,:i_TRANS_DT_NEW,:i_RSKSRL,:i_NEWSRL,:i_DOUPDATE,:o_ERRTEXT); End;"
            objCVOraDatabase.ExecuteSQL(ErrorMsg)
            ' A DBNull output becomes "", which the Finally reads as success.
            ERRTEXT = IIf(IsDBNull(objCVOraDatabase.Parameters("o_ERRTEXT").Value), "", objCVOraDatabase.Parameters("o_ERRTEXT").Value)
        Catch e As Exception
            ' Superseded in the Finally: ERRTEXT now holds the exception message, so the result
            ' stays -1 through that check.
            Copy_Repeatable_BlocksTemp = -1
            ERRTEXT = e.Message
        Finally
            ' Parameters live on the caller's database object, so all of them are removed one at a
            ' time from index 0 until none remain, on success and failure alike; otherwise these
            ' bindings would still be attached when the object is used again.
            While objCVOraDatabase.Parameters.Count > 0
                objCVOraDatabase.Parameters.Remove(0)
            End While
            ' Failure is -1 here rather than the 0 used by the accounting methods, so callers must
            ' test for 1 or -1.
            If ERRTEXT = "" Then 'Assumption that "" stands for successful completion
                Copy_Repeatable_BlocksTemp = 1
            Else
                Copy_Repeatable_BlocksTemp = -1
            End If

        End Try
    End Function
End Class
