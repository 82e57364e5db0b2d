' These wrappers run Oracle stored procedures and SQL that copy reference data between temporary
' and main tables, remove it again, allocate block IDs, update section dates, resolve node paths
' and indexes, and read the database date. Each procedure wrapper fills an OracleParameter array
' and passes it to getProcArrayList on a caller-supplied data object. It then reads output values
' from the returned list, with index 0 taken as the first output or return parameter. The list is
' read only when the data object's ErrorMessage is empty; otherwise that message is copied into
' O_Msg. Most wrappers treat a message of "" or "NA" as success, clear it, and return 1, or 0 on
' failure; GetFullPath and GetBlockIDForBlockAddModify use other return codes.
#Region " Imports "

Imports System.Data
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports DbUtility.DataObjectClass
Imports System.Web
Imports System.Web.HttpContext
#End Region

Partial Public Class dbutil

    ''' <summary>
    ''' Updates a sequence with the fixed code "REF_NUM" and the supplied value, reading the
    ''' procedure's return value. Returns -1 when that value is -1, 1 for any other value, and 0
    ''' when an exception is raised, for example when the list comes back empty.
    ''' </summary>
    Public Function CNFGTR_ctrl_num_SEQ_updation(ByVal strLVRefNo As String, ByRef objObject As DataObjectClass) As Integer
        Dim objProArrayList As ArrayList
        ' VB array bounds are upper indexes, so param(2) holds three parameters, indices 0 to 2.
        Dim param(2) As System.Data.OracleClient.OracleParameter
        Dim intResult As Integer
        Try
            With param
                .SetValue(New OracleParameter("SEQ_CODE", OracleType.VarChar), 0)
                param(0).Direction = ParameterDirection.Input
                param(0).Value = "REF_NUM"
                .SetValue(New OracleParameter("SEQ_VALUE", OracleType.Number), 1)
                param(1).Direction = ParameterDirection.Input
                param(1).Value = strLVRefNo
                .SetValue(New OracleParameter("Result", OracleType.Number), 2)
                ' ReturnValue direction captures the stored function's own result rather than an
                ' out argument; the code reads it as item 0 of the list.
                param(2).Direction = ParameterDirection.ReturnValue
                objProArrayList = objObject.getProcArrayList("confsys.CNFGTR_ctrl_num_SEQ_updation", param)
            End With

            ' The list item is an Object, so this comparison is late-bound; a DBNull item would
            ' fall into the exception path and return 0.
            If objProArrayList(0) = -1 Then
                intResult = -1
            Else
                intResult = 1
            End If
        Catch ex As Exception
            intResult = 0
        Finally
            param = Nothing
        End Try
        Return intResult
    End Function

    ''' <summary>
    ''' Its return codes are the reverse of the other wrappers: 0 when O_Msg ends empty and 1 when
    ''' it holds text. O_Msg is never cleared here, so the caller must pass it empty, or a
    ''' successful call still returns 1.
    ''' </summary>
    Public Function GetFullPath(ByVal strLVNodeIndx As String, ByRef FullPath As String, ByRef O_Msg As String, ByRef objLVDataObjectClass As Object) As Integer
        Dim intLVReturn As Integer
        Dim params(1) As OracleParameter
        Dim objLVArrayList As ArrayList
        Try
            With params
                .SetValue(New OracleParameter("NINDEX", OracleType.VarChar, 1000), 0)
                params(0).Direction = ParameterDirection.Input
                params(0).Value = strLVNodeIndx
                .SetValue(New OracleParameter("path", OracleType.VarChar, 1000), 1)
                ' The single output, limited to 1000 characters, arrives as item 0 of the returned
                ' list.
                params(1).Direction = ParameterDirection.Output

                objLVArrayList = objLVDataObjectClass.getProcArrayList("CONFSYS.CNFGTR_GETFULLPATH", params)
            End With
            If objLVDataObjectClass.ErrorMessage = "" Then
                ' A NULL path from the procedure becomes an empty string rather than DBNull.
                FullPath = IIf(IsDBNull(objLVArrayList.Item(0)) = True, "", objLVArrayList.Item(0))
            Else
                O_Msg = objLVDataObjectClass.ErrorMessage
            End If

        Catch ex As Exception
            intLVReturn = 0
            O_Msg = ex.Message
        Finally
            ' The result depends only on O_Msg, so the 0 set in the Catch block is overwritten. An
            ' exception puts its message in O_Msg, which makes the return value 1.
            If O_Msg <> "" Then intLVReturn = 1 Else intLVReturn = 0
            params = Nothing
        End Try
        Return intLVReturn
    End Function

    ''' <summary>
    ''' Returns the NODEINDX rows whose NODENAME matches, searched only within the subtree rooted at
    ''' strProdIndx. CONNECT BY PRIOR NODEINDX = PARENTINDX walks CNFGTR_NODE_MAP downward from the
    ''' start node and includes that node. The result is Nothing on an exception or when
    ''' getSQLDataTable yields Nothing, because the function value is then never assigned.
    ''' </summary>
    Public Function cfGetNodeIndexFromNodeName(ByVal strProdIndx As String, ByVal strNodeName As String) As DataTable
        Dim tblLVRiskState As DataTable
        Dim objLVDataObjectClass As New DataObjectClass
        Try
            With Me
                ' Single quotes are doubled before the values go into the SQL text, so an input
                ' A'B becomes 'A''B' and stays one literal.
                Dim strLVSQL As String = "SELECT NODEINDX FROM CNFGTR_NODE_MSTR  " & _
                                        "WHERE NODEINDX IN (SELECT NODEINDX FROM CNFGTR_NODE_MAP " & _
                                        "START WITH NODEINDX = '" & Replace(strProdIndx, "'", "''") & "' CONNECT BY PRIOR NODEINDX = PARENTINDX) " & _
                                        "AND NODENAME='" & Replace(strNodeName, "'", "''") & "'"

                tblLVRiskState = objLVDataObjectClass.getSQLDataTable(strLVSQL)
                If Not IsNothing(tblLVRiskState) Then
                    cfGetNodeIndexFromNodeName = tblLVRiskState
                End If
            End With

        Catch ex As Exception
            cfGetNodeIndexFromNodeName = Nothing
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Removes the data for one reference number and date through a procedure whose only output is
    ''' o_msg. A message of "" or "NA" gives 1; any other text gives 0.
    ''' </summary>
    Public Function RemoveDataFromMainTable(ByVal strLVRefNo As String, ByVal dateLVRefDate As Date, ByRef O_Msg As String, ByRef objLVDataObjectClass As Object) As Integer
        Dim intLVReturn As Integer
        Dim params(2) As OracleParameter
        Dim objLVArrayList As ArrayList
        Try
            With params
                .SetValue(New OracleParameter("vReference_no", OracleType.Number), 0)
                params(0).Direction = ParameterDirection.Input
                ' A string goes into a Number-typed parameter, so strLVRefNo must hold numeric
                ' text for the call to succeed.
                params(0).Value = strLVRefNo
                .SetValue(New OracleParameter("vReference_date", OracleType.DateTime), 1)
                params(1).Direction = ParameterDirection.Input
                params(1).Value = dateLVRefDate
                .SetValue(New OracleParameter("o_msg", OracleType.VarChar, 1000), 2)
                params(2).Direction = ParameterDirection.Output


                objLVArrayList = objLVDataObjectClass.getProcArrayList("INS.Proc_Pkg_Remove_From_Tab", params)
            End With
            If objLVDataObjectClass.ErrorMessage = "" Then
                ' o_msg is the only output, so it is item 0; a NULL message becomes "".
                O_Msg = IIf(IsDBNull(objLVArrayList.Item(0)) = True, "", objLVArrayList.Item(0))
            Else
                O_Msg = objLVDataObjectClass.ErrorMessage
            End If

        Catch ex As Exception
            intLVReturn = 0
            O_Msg = ex.Message
        Finally
            ' The colon places both O_Msg = "" and intLVReturn = 1 under Then. Example: "NA"
            ' becomes "" and returns 1; any other text is kept and returns 0.
            If O_Msg = "" Or O_Msg = "NA" Then O_Msg = "" : intLVReturn = 1 Else intLVReturn = 0
            params = Nothing
        End Try
        Return intLVReturn
    End Function
    ''' <summary>
    ''' Copies the data of the old reference (the i_fetch_* pair) onto the new reference (i_reff_*).
    ''' It follows the same success rule as RemoveDataFromMainTable, with o_msg as the only output.
    ''' </summary>
    Public Function InsertTempToTabWithoutTempRemove(ByVal strLVRefNo As String, ByVal dateLVRefDate As Date, ByVal strLVRefNoOld As String, ByVal dateLVRefDateOld As Date, ByRef O_Msg As String, ByRef objLVDataObjectClass As Object) As Integer
        Dim intLVReturn As Integer
        Dim params(4) As OracleParameter
        Dim objLVArrayList As ArrayList
        Try
            With params
                .SetValue(New OracleParameter("i_reff_no", OracleType.Number), 0)
                params(0).Direction = ParameterDirection.Input
                params(0).Value = strLVRefNo
                .SetValue(New OracleParameter("i_reff_date", OracleType.DateTime), 1)
                params(1).Direction = ParameterDirection.Input
                params(1).Value = dateLVRefDate
                .SetValue(New OracleParameter("i_fetch_reff_no", OracleType.Number), 2)
                params(2).Direction = ParameterDirection.Input
                params(2).Value = strLVRefNoOld
                .SetValue(New OracleParameter("i_fetch_reff_date", OracleType.DateTime), 3)
                params(3).Direction = ParameterDirection.Input
                params(3).Value = dateLVRefDateOld
                .SetValue(New OracleParameter("o_msg", OracleType.VarChar, 1000), 4)
                params(4).Direction = ParameterDirection.Output


                objLVArrayList = objLVDataObjectClass.getProcArrayList("INS.Proc_Pkg_Update_Gen_Prop_Data", params)
            End With
            If objLVDataObjectClass.ErrorMessage = "" Then
                O_Msg = IIf(IsDBNull(objLVArrayList.Item(0)) = True, "", objLVArrayList.Item(0))
            Else
                O_Msg = objLVDataObjectClass.ErrorMessage
            End If

        Catch ex As Exception
            intLVReturn = 0
            O_Msg = ex.Message
        Finally
            If O_Msg = "" Or O_Msg = "NA" Then O_Msg = "" : intLVReturn = 1 Else intLVReturn = 0
            params = Nothing
        End Try
        Return intLVReturn
    End Function
    ''' <summary>
    ''' Works like InsertTempToTabWithoutTempRemove, with an added section number. When strSectionNo
    ''' is Nothing or empty, the SectionID member is used, so strSectionNo "3" sends 3 and "" sends
    ''' CInt(SectionID).
    ''' </summary>
    Public Function InsertSelectedTempToTab(ByVal strLVRefNo As String, ByVal dateLVRefDate As Date, ByVal strLVOldRefNo As String, ByVal dateLVOldRefDate As Date, ByRef O_Msg As String, ByRef objLVDataObjectClass As Object, Optional ByVal strSectionNo As String = "") As Integer
        Dim intLVReturn As Integer
        Dim params(5) As OracleParameter
        Dim objLVArrayList As ArrayList
        Try
            With params
                .SetValue(New OracleParameter("i_reff_no", OracleType.Number), 0)
                params(0).Direction = ParameterDirection.Input
                params(0).Value = strLVRefNo
                .SetValue(New OracleParameter("i_reff_date", OracleType.DateTime), 1)
                params(1).Direction = ParameterDirection.Input
                params(1).Value = dateLVRefDate
                .SetValue(New OracleParameter("i_fetch_reff_no", OracleType.Number), 2)
                params(2).Direction = ParameterDirection.Input
                params(2).Value = strLVOldRefNo
                .SetValue(New OracleParameter("i_fetch_reff_date", OracleType.DateTime), 3)
                params(3).Direction = ParameterDirection.Input
                params(3).Value = dateLVOldRefDate
                ' o_msg is declared before the section input, but it is still the only output, so
                ' its value remains item 0 of the list.
                .SetValue(New OracleParameter("o_msg", OracleType.VarChar, 1000), 4)
                params(4).Direction = ParameterDirection.Output
                .SetValue(New OracleParameter("i_fetch_section_no", OracleType.Number), 5)
                params(5).Direction = ParameterDirection.Input
                If String.IsNullOrEmpty(strSectionNo) Then
                    params(5).Value = CInt(SectionID)
                Else
                    ' CInt raises an exception for non-numeric text. The Catch block then stores
                    ' the exception message in O_Msg, and the call returns 0.
                    params(5).Value = CInt(strSectionNo)
                End If


                objLVArrayList = objLVDataObjectClass.getProcArrayList("INS.Proc_Pkg_Update_Sec_Prop_Data", params)
            End With
            If objLVDataObjectClass.ErrorMessage = "" Then
                O_Msg = IIf(IsDBNull(objLVArrayList.Item(0)) = True, "", objLVArrayList.Item(0))
            Else
                O_Msg = objLVDataObjectClass.ErrorMessage
            End If

        Catch ex As Exception
            intLVReturn = 0
            O_Msg = ex.Message
        Finally
            If O_Msg = "" Or O_Msg = "NA" Then O_Msg = "" : intLVReturn = 1 Else intLVReturn = 0
            params = Nothing
        End Try
        Return intLVReturn
    End Function
    ''' <summary>
    ''' Returns the new block ID chosen by the procedure for an add or modify from the old reference
    ''' to the new one, or -1 on any error. O_Msg carries the error text, or "" on success.
    ''' </summary>
    Public Function GetBlockIDForBlockAddModify(ByVal strLVOldRefNo As String, ByVal dateLVOldRefDate As Date, ByVal strLVRefNo As String, ByVal dateLVRefDate As Date, ByVal strLVAddModifyFlag As String, ByVal intLVOldBlkID As Integer, ByRef O_Msg As String, ByRef objLVDataObjectClass As Object) As Integer
        Dim intLVReturn As Integer
        Dim intLVNewBlkID As Integer
        Dim params(7) As OracleParameter
        Dim objLVArrayList As ArrayList
        Try
            With params
                .SetValue(New OracleParameter("i_TRANS_ID_OLD", OracleType.Number), 0)
                params(0).Direction = ParameterDirection.Input
                params(0).Value = strLVOldRefNo
                .SetValue(New OracleParameter("i_TRANS_DT_OLD", OracleType.DateTime), 1)
                params(1).Direction = ParameterDirection.Input
                params(1).Value = dateLVOldRefDate
                .SetValue(New OracleParameter("i_TRANS_ID_NEW", OracleType.Number), 2)
                params(2).Direction = ParameterDirection.Input
                params(2).Value = strLVRefNo
                .SetValue(New OracleParameter("i_TRANS_DT_NEW", OracleType.DateTime), 3)
                params(3).Direction = ParameterDirection.Input
                params(3).Value = dateLVRefDate
                ' The add/modify flag is sent as a VarChar limited to 6 characters.
                .SetValue(New OracleParameter("i_ADD_MOD_FLAG", OracleType.VarChar, 6), 4)
                params(4).Direction = ParameterDirection.Input
                params(4).Value = strLVAddModifyFlag
                .SetValue(New OracleParameter("i_OLD_BLK_ID", OracleType.Number), 5)
                params(5).Direction = ParameterDirection.Input
                params(5).Value = intLVOldBlkID
                .SetValue(New OracleParameter("O_NEW_BLK_ID", OracleType.Number), 6)
                params(6).Direction = ParameterDirection.Output
                .SetValue(New OracleParameter("O_ERRTXT", OracleType.VarChar, 1000), 7)
                params(7).Direction = ParameterDirection.Output


                objLVArrayList = objLVDataObjectClass.getProcArrayList("INS.GetRiskSerialAtModPkgMB", params)
            End With
            If objLVDataObjectClass.ErrorMessage = "" Then
                ' Two outputs are declared, O_NEW_BLK_ID then O_ERRTXT, so the error text is item
                ' 1 and the block ID is item 0.
                O_Msg = IIf(IsDBNull(objLVArrayList.Item(1)) = True, "", objLVArrayList.Item(1))
            Else
                O_Msg = objLVDataObjectClass.ErrorMessage
            End If
            If O_Msg = "" Or O_Msg = "NA" Then
                O_Msg = ""
                ' The block ID is read only after the message shows success; a NULL ID becomes -1.
                intLVNewBlkID = IIf(IsDBNull(objLVArrayList.Item(0)) = True, -1, objLVArrayList.Item(0))
            End If

        Catch ex As Exception
            intLVReturn = -1
            O_Msg = ex.Message
        Finally
            ' Example: O_ERRTXT "NA" with O_NEW_BLK_ID 5 returns 5 and clears O_Msg. Any other
            ' text, including an exception message, returns -1 and keeps the text.
            If O_Msg = "" Or O_Msg = "NA" Then O_Msg = "" : intLVReturn = intLVNewBlkID Else intLVReturn = -1
            params = Nothing
        End Try
        Return intLVReturn
    End Function
    ''' <summary>
    ''' Shared, and creates its own DataObjectClass, so it needs no instance or caller-supplied
    ''' connection object.
    ''' </summary>
    Public Shared Function GetDBSystemDate() As Date
        Dim objLVDataRow As DataRow
        Dim strLVSQL As String
        ' The server formats SYSDATE as DD/MM/YYYY, so the time of day is dropped and the parsed
        ' Date falls at midnight.
        strLVSQL = "SELECT TO_CHAR(SYSDATE, 'DD/MM/YYYY') AS SYSTEMDATE FROM DUAL"
        Dim objLVDataObjectClass As DataObjectClass
        Try
            objLVDataObjectClass = New DataObjectClass
            objLVDataRow = objLVDataObjectClass.getSQLDataRow(strLVSQL)
            If Not (objLVDataRow Is Nothing) Then
                ' The parse pattern dd/MM/yyyy and the invariant culture match the SQL format
                ' whatever the server's or the process's locale.
                GetDBSystemDate = Date.ParseExact(CStr(objLVDataRow("SYSTEMDATE")), "dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
            End If
        Catch ex As Exception
        Finally
            ' When no row comes back or any exception is swallowed, the function value is never
            ' set, so the caller gets the default Date, Date.MinValue.
            objLVDataObjectClass = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Updates section dates for the new reference and reads O_ERRTXT as item 0. A message of "" or
    ''' "NA" returns 1; any other text, including an exception message, returns 0.
    ''' </summary>
    Public Function UpdateSectionDateAfterPackageFinalize(ByVal strLVRefNo As String, ByVal dateLVRefDate As Date, ByRef O_Msg As String, ByRef objLVDataObjectClass As Object) As Integer
        Dim intLVReturn As Integer
        Dim params(2) As OracleParameter
        Dim objLVArrayList As ArrayList
        Try
            With params
                .SetValue(New OracleParameter("i_TRANS_ID_NEW", OracleType.Number), 0)
                params(0).Direction = ParameterDirection.Input
                params(0).Value = strLVRefNo
                .SetValue(New OracleParameter("i_TRANS_DT_NEW", OracleType.DateTime), 1)
                params(1).Direction = ParameterDirection.Input
                params(1).Value = dateLVRefDate
                .SetValue(New OracleParameter("O_ERRTXT", OracleType.VarChar, 1000), 2)
                params(2).Direction = ParameterDirection.Output


                objLVArrayList = objLVDataObjectClass.getProcArrayList("INS.UPDATE_PKG_SECTION_DATE", params)
            End With
            If objLVDataObjectClass.ErrorMessage = "" Then
                O_Msg = IIf(IsDBNull(objLVArrayList.Item(0)) = True, "", objLVArrayList.Item(0))
            Else
                O_Msg = objLVDataObjectClass.ErrorMessage
            End If

        Catch ex As Exception
            intLVReturn = 0
            O_Msg = ex.Message
        Finally
            If O_Msg = "" Or O_Msg = "NA" Then O_Msg = "" : intLVReturn = 1 Else intLVReturn = 0
            params = Nothing
        End Try
        Return intLVReturn
    End Function

End Class
