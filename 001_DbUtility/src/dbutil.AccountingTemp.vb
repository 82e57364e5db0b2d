' Sends one accounting record for a policy or endorsement to the Oracle procedure
' PROC_UW_POPULATE_AC_DATA_CALL through a database object that the caller supplies.
' InsertACDataTemp binds each argument as a named parameter and adds the transaction ID and time
' taken from the current web session. It then runs an anonymous PL/SQL block and copies the
' procedure's output message into O_Msg. Afterwards the parameter collection is emptied, and the
' result is 1 when O_Msg is empty and 0 otherwise.
Option Strict Off
Imports Microsoft.VisualBasic
Imports System
Imports System.Configuration.ConfigurationSettings
Imports TRANSLATORLib
Imports System.Data.OleDb
Imports System.Data.OracleClient

Imports LoggingUtility
Imports System.Web

Imports ADODB
Imports System.Data.Sql
Partial Public Class dbutil

#Region "Insert AC Data"
    Function InsertACDataTemp(ByVal Ref_No As Double, ByVal Ref_Date As String, ByVal Policy_No As String, _
                              ByVal Endorsement_No As String, ByVal Dept_Code As Double, ByVal Prod_Code As Double, _
                              ByVal Area_Off_Code As String, ByVal Customer_ID As String, _
                              ByVal Prop_Status As String, ByVal Net_Prm As Double, _
                              ByVal Service_Tax As Double, ByVal Stamp_Duty As Double, _
                              ByVal ERF_Amount As Double, ByVal Commission As Double, _
                              ByVal Intermediary_Code As String, ByVal User_Group As String, ByRef O_Msg As String, _
                              ByVal Fetch_Ref_No As Double, ByVal Fetch_Ref_Date As String, ByVal Fetch_Mode As Int32, _
                              ByVal TotalSI As Double, ByVal EndorsementSI As Double, _
                              Optional ByRef OraDatabase As Object = Nothing, _
                              Optional ByVal TransferFee As Double = 0, _
                              Optional ByVal Payee_Customer_id As String = "NULL") As Integer
        Dim s As String
        Dim k As Integer
        Dim ErrMsg As Exception
        Dim dtcls As New Datedll.DateClass
        'DBUtil. - A0638-Renewal process by creating Endorsements in prior approval Start
        If Payee_Customer_id = "NULL" Then
            ' Payee_Customer_id defaults to the literal text "NULL", so a call that omits it is
            ' rejected before any parameter is bound, with the reason in O_Msg.
            O_Msg = "Payer Customer ID cannot be null"
            Return 0
        End If
        'DBUtil. - A0638-Renewal process by creating Endorsements in prior approval End
        User_Group = Replace(User_Group, "'", "")
        Try

            ' The third argument of Add is 1 for every input here and 2 only for o_msg.
            OraDatabase.Parameters.Add("i_ref_no", Ref_No, 1, 2)
            ' The date text is first normalized by FormatString and then parsed exactly. Text that
            ' still does not fit the pattern throws, which the Catch turns into a return of 0 with
            ' the exception message.
            OraDatabase.Parameters.Add("i_ref_date", Date.ParseExact(dtcls.FormatString(Ref_Date, "dd/MM/yyyy"), "dd/MM/yyyy", Nothing), 1, 12)


            'For Translation CR
            OraDatabase.Parameters.Add("i_Fetch_Ref_No", Fetch_Ref_No, 1, 2)
            OraDatabase.Parameters.Add("i_Fetch_Ref_Date", Date.ParseExact(dtcls.FormatString(Fetch_Ref_Date, "dd/MM/yyyy"), "dd/MM/yyyy", Nothing), 1, 12)
            OraDatabase.Parameters.Add("i_Fetch_Mode", Fetch_Mode, 1, 2)
            'For Translation CR

            OraDatabase.Parameters.Add("i_policy_no", Policy_No, 1, 1)
            OraDatabase.Parameters.Add("i_endt_number", Endorsement_No, 1, 1)
            OraDatabase.Parameters.Add("i_dept_code", Dept_Code, 1, 2)
            OraDatabase.Parameters.Add("i_prod_code", Prod_Code, 1, 2)
            OraDatabase.Parameters.Add("i_area_off_code", Area_Off_Code, 1, 1)
            OraDatabase.Parameters.Add("i_customer_id", Customer_ID, 1, 1)
            OraDatabase.Parameters.Add("i_prop_status", Prop_Status, 1, 1)
            OraDatabase.Parameters.Add("i_net_prem", Net_Prm, 1, 2)
            OraDatabase.Parameters.Add("i_ser_tax", Service_Tax, 1, 2)
            OraDatabase.Parameters.Add("i_stamp_dutty", Stamp_Duty, 1, 2)
            OraDatabase.Parameters.Add("i_erf_amount", ERF_Amount, 1, 2)
            OraDatabase.Parameters.Add("i_commission", Commission, 1, 2)
            OraDatabase.Parameters.Add("i_Intermediary_Cd", Intermediary_Code, 1, 1)


            OraDatabase.Parameters.Add("i_transfer_fee", TransferFee, 1, 2)
            'DBUtil. - A0638-Renewal process by creating Endorsements in prior approval Start
            OraDatabase.Parameters.Add("i_payercustid", Payee_Customer_id, 1, 2)
            'DBUtil. - A0638-Renewal process by creating Endorsements in prior approval End
            OraDatabase.Parameters.Add("i_user_group", User_Group, 1, 2)

            OraDatabase.Parameters.Add("i_TotalSI", TotalSI, 1, 2)
            OraDatabase.Parameters.Add("i_EndorsementSI", EndorsementSI, 1, 2)
            'Transaction ID implementation starts
            OraDatabase.Parameters.Add("i_TRANS_ID", HttpContext.Current.Session("TransactionID"), 1, 2)
            ' The session time must normalize to the pattern with seconds, or parsing throws and
            ' the call fails like a bad date argument.
            OraDatabase.Parameters.Add("i_TRANS_DATE", Date.ParseExact(dtcls.FormatString(HttpContext.Current.Session("TransactionTime"), "dd/MM/yyyy HH:mm:ss"), "dd/MM/yyyy HH:mm:ss", Nothing), 1, 12)
            'Transaction ID implementation ends


            OraDatabase.Parameters.Add("o_msg", O_Msg, 2, 1)
            ' Every placeholder name in the block matches one of the names added above.
            s = "Begin PROC_UW_POPULATE_AC_DATA_CALL(:i_ref_no,:i_ref_date,:i_Fetch_Ref_No,:i_Fetch_Ref_Date,:i_Fetch_Mode,:i_policy_no,:i_endt_number,:i_dept_code,:i_prod_code,:i_area_off_code,:i_customer_id,:i_prop_status,:i_net_prem,:i_ser_tax,:i_stamp_dutty,:i_erf_amount,:i_commission,:i_Intermediary_Cd,:i_transfer_fee,:i_payercustid,:i_user_group,:i_TotalSI,:i_EndorsementSI,:i_TRANS_ID,:i_TRANS_DATE,:o_msg); End;"
            'DBUtil. - A0638-Renewal process by creating Endorsements in prior approval 

            OraDatabase.ExecuteSQL(s)
            ' A DBNull output becomes an empty string, which the Finally block reads as success.
            ' Any message from the procedure makes the result 0.
            O_Msg = IIf(IsDBNull(OraDatabase.Parameters("o_msg").Value) = True, "", OraDatabase.Parameters("o_msg").Value)

        Catch ErrMsg
            ' The Finally block recomputes the result from O_Msg. This 0 stands only when the
            ' exception message is not empty.
            InsertACDataTemp = 0
            O_Msg = ErrMsg.Message

        Finally
            ' Removes from the highest index down, so no remaining item shifts before its turn.
            ' With Count 3, indices 2, 1 and 0 are removed in that order.
            For k = OraDatabase.Parameters.Count To 1 Step -1
                OraDatabase.Parameters.Remove(k - 1)
            Next

            ' Success is judged only by an empty O_Msg, after both normal and failed runs.
            If O_Msg = "" Then
                InsertACDataTemp = 1

            Else
                InsertACDataTemp = 0
            End If
        End Try
    End Function

#End Region

End Class
