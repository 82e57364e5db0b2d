' Wraps database work for the dbutil class. Most methods fill an OracleParameter array, pass it to
' a caller-supplied object's getProcArrayList to run a named stored procedure, and read the
' outputs back from the returned ArrayList in parameter order. The ADODB helpers open connections
' and recordsets and re-raise provider errors to the caller. CreateOracleObject depends on the
' oradatabase field that Connect sets, and ReturnReference binds values into a passed-in database
' object's Parameters collection. Outcomes come back as integer codes or Nothing plus a ByRef
' message, and each Finally block derives the code from that message.
Option Strict Off
Option Explicit On
Imports System.Text
Imports System.Data
Imports ADODB
Imports System.Data.OleDb
Imports Microsoft.Win32
Imports System.data.oracleclient
Imports System.Timers
Imports System.Web
Imports System.Web.HttpUnhandledExceptionEventArgs
Imports System.Web.HttpResponse
Imports System.Web.mail
Imports System.Debug
Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports System.reflection
Partial Public Class dbutil


#Region "Enumerations"
#End Region

#Region "Object Variables"
#End Region

#Region "Properties"
#End Region

#Region "Methods"
    ''' <summary>
    ''' Runs COPY_REPEATABLE_BLOCKS to copy blocks from the old transaction to the new one. The
    ''' Finally block sets the result after the Catch, so the result depends only on ERRTEXT: 1 when
    ''' it is empty or "NA", otherwise -1.
    ''' </summary>
    Public Function Copy_Repeatable_Blocks(ByVal TRANS_ID_OLD As String, _
                                           ByVal TRANS_DT_OLD As String, _
                                           ByVal TRANS_ID_NEW As String, _
                                           ByVal TRANS_DT_NEW As String, _
                                           ByVal RSKSRL As Integer, _
                                           ByVal NEWSRL As Integer, _
                                           ByVal DOUPDATE As String, _
                                           ByRef ERRTEXT As String, Optional ByRef objObject As Object = Nothing) As Integer
        Dim datefunc As New Datedll.DateClass
        Dim arrvListOut As ArrayList
        Dim arrvaraParam() As OracleParameter
        Try

            ' ReDim (8) gives nine slots, 0 to 8. ERRTXT at index 7 is the only output, so its
            ' value comes back as item 0 of the returned list.
            ReDim arrvaraParam(8)
            arrvaraParam(0) = New OracleParameter("TRANS_ID_OLD", OracleType.VarChar, 15)
            arrvaraParam(1) = New OracleParameter("TRANS_DT_OLD", OracleType.DateTime)
            arrvaraParam(2) = New OracleParameter("TRANS_ID_NEW", OracleType.VarChar, 15)
            arrvaraParam(3) = New OracleParameter("TRANS_DT_NEW", OracleType.DateTime)
            arrvaraParam(4) = New OracleParameter("RSKSRL", OracleType.Number)
            arrvaraParam(5) = New OracleParameter("NEWSRL", OracleType.Number)
            arrvaraParam(6) = New OracleParameter("DOUPDATE", OracleType.VarChar, 10)
            arrvaraParam(7) = New OracleParameter("ERRTXT", OracleType.VarChar, 100)
            arrvaraParam(8) = New OracleParameter("MODE_OF_OPERATION", OracleType.VarChar, 100)

            arrvaraParam(0).Direction = ParameterDirection.Input
            arrvaraParam(0).Value = TRANS_ID_OLD

            arrvaraParam(1).Direction = ParameterDirection.Input
            ' String.Format applies no date pattern to a String argument, so the text reaches
            ' CDate unchanged and is parsed by the current culture's date rules.
            arrvaraParam(1).Value = CDate(String.Format("{0:dd/MM/yyyy}", TRANS_DT_OLD))

            arrvaraParam(2).Direction = ParameterDirection.Input
            arrvaraParam(2).Value = TRANS_ID_NEW

            arrvaraParam(3).Direction = ParameterDirection.Input
            arrvaraParam(3).Value = CDate(String.Format("{0:dd/MM/yyyy}", TRANS_DT_NEW))

            arrvaraParam(4).Direction = ParameterDirection.Input
            arrvaraParam(4).Value = RSKSRL

            arrvaraParam(5).Direction = ParameterDirection.Input
            arrvaraParam(5).Value = NEWSRL

            arrvaraParam(6).Direction = ParameterDirection.Input
            arrvaraParam(6).Value = DOUPDATE

            arrvaraParam(7).Direction = ParameterDirection.Output

            arrvaraParam(8).Direction = ParameterDirection.Input
            ' A null, empty or whitespace-only ModeOfOperation is sent as Nothing. Any other value
            ' is sent untrimmed.
            arrvaraParam(8).Value = IIf(IsNothing(ModeOfOperation) OrElse ModeOfOperation.Trim() = "", Nothing, ModeOfOperation)

            ' objObject is late-bound under Option Strict Off. If it is omitted, the call on
            ' Nothing throws, the Catch puts the exception message into ERRTEXT, and the result is
            ' -1.
            arrvListOut = objObject.getProcArrayList("COPY_REPEATABLE_BLOCKS", arrvaraParam)
            ERRTEXT = IIf(IsDBNull(arrvListOut.Item(0)), "", arrvListOut.Item(0))
        Catch e As Exception
            Copy_Repeatable_Blocks = -1
            ERRTEXT = e.Message
        Finally
            datefunc = Nothing
            If ERRTEXT = "" Or ERRTEXT = "NA" Then
                Copy_Repeatable_Blocks = 1
            Else
                Copy_Repeatable_Blocks = -1
            End If
        End Try
    End Function

    'Connects to the object in the component
    Public Sub Connect(ByVal oradb As Object)
        ' Stores the database object that CreateOracleObject uses, so Connect must run before that
        ' method.
        oradatabase = oradb
    End Sub

    ''' <summary>
    ''' Opens an ADODB connection and returns it open. It is not closed here, so whoever receives it
    ''' must close it.
    ''' </summary>
    Public Function GetOpenConnection(ByRef ConnectString As String) As Object
        'creates a new connection object to the database
        Dim Conn As New ADODB.Connection
        Dim errLoop As ADODB.Error
        On Error GoTo ErrorHandler
        ' ADO only honours ConnectionTimeout when it is set before Open.
        Conn.ConnectionTimeout = 30
        Conn.Open(ConnectString)
        GetOpenConnection = Conn
        Exit Function
ErrorHandler:
        ' Err.Raise leaves the loop on the first provider error, so only that error reaches the
        ' caller. When Conn.Errors is empty, the original error is raised to the caller.
        If Conn.Errors.Count > 0 Then
            For Each errLoop In Conn.Errors
                Debug.Print(errLoop.Number)
                Debug.Print(errLoop.Description)
                Err.Raise(errLoop.Number, "Db Utility" & errLoop.Source, errLoop.Description)
            Next errLoop
        Else
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End If

    End Function

    ''' <summary>
    ''' Runs QueryString as a text command on an already open connection and returns the resulting
    ''' recordset. Conn.Errors is cleared first, so the handler below only sees errors from this
    ''' command.
    ''' </summary>
    Public Function GetOpenRecordset(ByRef Conn As ADODB.Connection, ByRef QueryString As String) As Object
        'creates a new recordset, filling it with data retrieved
        'returns the recordset object to the caller.
        Conn.Errors.Clear()
        Dim rst As New ADODB.Recordset
        Dim newcommand As New ADODB.Command
        Dim errLoop As ADODB.Error
        'set properties of the recordset to retrieve all the data
        'so that it will behave like an array
        rst.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
        rst.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        rst.LockType = ADODB.LockTypeEnum.adLockOptimistic

        ' The command is given 15 seconds to run before the provider raises a timeout error.
        newcommand.CommandTimeout = 15
        newcommand.CommandType = ADODB.CommandTypeEnum.adCmdText
        newcommand.CommandText = QueryString
        ' The command is bound to the caller's connection, so it runs in whatever transaction that
        ' connection has open.
        newcommand.ActiveConnection = Conn

        On Error GoTo ErrorHandler
        rst = newcommand.Execute
        GetOpenRecordset = rst
        newcommand = Nothing

        Exit Function
ErrorHandler:
        ' Only the first provider error is raised, with "Db Utility" prefixed to its source. When
        ' Conn.Errors is empty, the original error is raised to the caller.
        If Conn.Errors.Count > 0 Then
            For Each errLoop In Conn.Errors

                Debug.Print(errLoop.Number)
                Debug.Print(errLoop.Description)
                Err.Raise(errLoop.Number, "Db Utility" & errLoop.Source, errLoop.Description)

                MsgBox(QueryString)
            Next errLoop
        Else
            ' No provider errors were collected, so the original VB error is raised again
            ' unchanged.
            newcommand = Nothing
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End If
        newcommand = Nothing
        Exit Function
    End Function

    ''' <summary>
    ''' Prefixes the "INS." schema to the names, so ObjectName "X" is created as "INS.X". When
    ''' TableName is given, the qualified table is passed as a second argument. This needs Connect
    ''' to have set oradatabase.
    ''' </summary>
    Public Function CreateOracleObject(ByVal ObjectName As String, Optional ByVal TableName As String = "") As Object
        'creates a new object of the type specified and passes back the reference to the
        'caller
        If TableName = "" Then
            CreateOracleObject = oradatabase.CreateOraObject("INS." + ObjectName)
        Else
            CreateOracleObject = oradatabase.CreateOraObject("INS." + ObjectName, "INS." + TableName)
        End If
    End Function
    
    ''' <summary>
    ''' Sends each RCLArrayList item to Proc_Uw_Cls_Cond_Excl as "node,element;" pairs and parses
    ''' the reply into "node,element,exclude" records. Each parsed record's values are written into
    ''' a, and a is added to the returned list. The result is Nothing when the procedure or the
    ''' parsing reports a message.
    ''' </summary>
    Public Function ExclusionProcess(ByVal a As Object, ByVal ProdCode As Integer, ByVal RCLArrayList As ArrayList, _
      ByRef O_Msg As String, ByRef objCVOraDatabase As Object) As Object

        Dim arv_List_Data As ArrayList
        Dim i As Integer = Nothing
        Dim i_PROD_CODE As Integer = Nothing
        Dim RetArrayList As ArrayList
        Dim sbAllParamValues As System.Text.StringBuilder = New StringBuilder
        Dim retValues As String()
        Dim List As String()
        Dim strDBuff As String
        Dim oViewGraph As DataObjectClass = New DataObjectClass
        Dim SQLStr As String
        ' The loop runs before the Try, so a null list, or an item without node or element, throws
        ' out of the method uncaught. Items with node 1, element A and node 2, element B produce
        ' "1,A;2,B;".
        For i = 0 To RCLArrayList.Count - 1
            sbAllParamValues.Append(RCLArrayList(i).node)
            sbAllParamValues.Append(",")
            sbAllParamValues.Append(RCLArrayList(i).element)
            sbAllParamValues.Append(";")
        Next
        Try
            Dim objArrParam(3) As OracleParameter
            objArrParam(0) = New OracleParameter("i_prod_code", OracleType.Number)
            ' Both the input and the output string parameters allow 30000 characters.
            objArrParam(1) = New OracleParameter("i_param", OracleType.VarChar, 30000)
            objArrParam(2) = New OracleParameter("o_param", OracleType.VarChar, 30000)
            objArrParam(3) = New OracleParameter("o_msg", OracleType.VarChar, 400)

            objArrParam(0).Direction = ParameterDirection.Input
            objArrParam(0).Value = ProdCode

            objArrParam(1).Direction = ParameterDirection.Input
            objArrParam(1).Value = sbAllParamValues.ToString()

            objArrParam(2).Direction = ParameterDirection.Output

            objArrParam(3).Direction = ParameterDirection.Output

            ' Outputs come back in parameter order: item 0 is o_param and item 1 is o_msg.
            RetArrayList = oViewGraph.getProcArrayList("Proc_Uw_Cls_Cond_Excl", objArrParam)
            O_Msg = IIf(IsDBNull(RetArrayList.Item(1)), "", RetArrayList.Item(1))
            sbAllParamValues = New System.Text.StringBuilder(CType(RetArrayList.Item(0), String))
            strDBuff = sbAllParamValues.ToString()
            ' The trailing ";" leaves an empty last piece, which the check below skips. A record
            ' with fewer than three comma-separated fields makes List(2) throw, and the Catch
            ' turns that into the O_Msg text and a Nothing result.
            retValues = strDBuff.Split(";")
            arv_List_Data = New ArrayList
            Dim strArrData As String()
            For i = 0 To retValues.Length - 1
                If (retValues(i) <> "") Then
                    List = retValues(i).Split(",")
                    a.node = List(0)
                    a.element = List(1)
                    a.exclude = List(2)
                    arv_List_Data.Add(a)
                End If
            Next
            RetArrayList = Nothing
            objArrParam = Nothing
        Catch e As Exception
            ExclusionProcess = Nothing
            O_Msg = e.Message
        Finally
            ' An empty or "NA" message returns the parsed list. Any other message, including
            ' exception text from the Catch, returns Nothing.
            If O_Msg = "" Or O_Msg = "NA" Then
                ExclusionProcess = arv_List_Data
            Else
                ExclusionProcess = Nothing
            End If
            sbAllParamValues = Nothing
            retValues = Nothing
            List = Nothing
            oViewGraph = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Calls PROC_UW_CALC_CANC_ENDT_PREMIUM for one reference and rate. It returns 1 or 0 and
    ''' passes the procedure's message back through O_Msg.
    ''' </summary>
    Public Function InsertCancellationData_Temp(ByVal Ref_No As Double, ByVal Ref_Date As String, ByVal Rate As Double, ByRef O_Msg As String, ByRef objObject As Object) As Integer

        Dim provider As IFormatProvider
        Dim datefunc As Datedll.DateClass = New Datedll.DateClass
        Dim arrvListOut As ArrayList
        Dim arrvaraParam() As OracleParameter
        Dim npremiumbal As Double
        Try
            ReDim arrvaraParam(4)
            arrvaraParam(0) = New OracleParameter("i_ref_no", OracleType.Number)
            arrvaraParam(1) = New OracleParameter("i_ref_date", OracleType.DateTime)
            arrvaraParam(2) = New OracleParameter("i_rate", OracleType.Number)
            arrvaraParam(3) = New OracleParameter("o_retval", OracleType.Number)
            arrvaraParam(4) = New OracleParameter("o_msg", OracleType.VarChar, 50)

            arrvaraParam(0).Direction = ParameterDirection.Input
            arrvaraParam(0).Value = Ref_No

            arrvaraParam(1).Direction = ParameterDirection.Input
            ' provider is never assigned, so ParseExact uses the current culture. If the formatted
            ' text does not match dd/MM/yyyy, the resulting FormatException is caught and its
            ' message lands in O_Msg.
            arrvaraParam(1).Value = DateTime.ParseExact(datefunc.FormatString(Ref_Date, "dd/MM/yyyy"), _
                                                              "dd/MM/yyyy", provider)

            arrvaraParam(2).Direction = ParameterDirection.Input
            arrvaraParam(2).Value = Rate

            arrvaraParam(3).Direction = ParameterDirection.Output
            arrvaraParam(4).Direction = ParameterDirection.Output
            arrvListOut = objObject.getProcArrayList("PROC_UW_CALC_CANC_ENDT_PREMIUM", arrvaraParam)
            ' The list follows the parameters: index 0 is the premium balance and index 1 the
            ' message; getProcArrayList reports a null or zero value as "NA".
            O_Msg = IIf(IsDBNull(arrvListOut.Item(1)), "", IIf(arrvListOut.Item(1) = "NA", "", arrvListOut.Item(1)))
            npremiumbal = IIf(IsDBNull(arrvListOut.Item(0)), 0, IIf(arrvListOut.Item(0) = "NA", 0, arrvListOut.Item(0)))
        Catch e As Exception
            InsertCancellationData_Temp = 0
            O_Msg = e.Message
        Finally
            ' Success needs an empty O_Msg and a premium balance of zero or more. If an exception is
            ' raised first, the balance stays 0 and O_Msg holds the exception text, so the result is 0.
            If O_Msg = "" And npremiumbal >= 0 Then
                InsertCancellationData_Temp = 1
            Else
                InsertCancellationData_Temp = 0
            End If
        End Try
    End Function

    ''' <summary>
    ''' Calls the same premium procedure as InsertCancellationData_Temp, adding the reference to
    ''' fetch from and its date. It applies the same rule: 1 when O_Msg is empty and the returned
    ''' balance is not negative, otherwise 0.
    ''' </summary>
    Public Function InsertCancellationData(ByVal Ref_No As Double, ByVal Ref_Date As String, ByVal Rate As Double, ByRef O_Msg As String, ByRef objObject As Object, _
                                           ByVal Fetch_Ref_No As Double, ByVal Fetch_Ref_Date As String) As Integer

        Dim datefunc As Datedll.DateClass = New Datedll.DateClass
        Dim arrvListOut As ArrayList
        Dim arrvaraParam() As OracleParameter
        Dim npremiumbal As Double
        Try
            ReDim arrvaraParam(6)
            arrvaraParam(0) = New OracleParameter("i_reff_no", OracleType.Number)
            arrvaraParam(1) = New OracleParameter("i_reff_date", OracleType.DateTime)
            arrvaraParam(2) = New OracleParameter("i_rate", OracleType.Number)
            arrvaraParam(3) = New OracleParameter("i_fetch_reff_no", OracleType.Number)
            arrvaraParam(4) = New OracleParameter("i_fetch_reff_date", OracleType.DateTime)
            arrvaraParam(5) = New OracleParameter("o_retval", OracleType.Number)
            arrvaraParam(6) = New OracleParameter("o_msg", OracleType.VarChar, 500)

            arrvaraParam(0).Direction = ParameterDirection.Input
            arrvaraParam(0).Value = Ref_No

            arrvaraParam(1).Direction = ParameterDirection.Input
            ' As with the other CDate calls, the format pattern has no effect on a String, so the
            ' current culture decides how the date text is read.
            arrvaraParam(1).Value = CDate(String.Format("{0:dd/MM/yyyy}", Ref_Date))

            arrvaraParam(2).Direction = ParameterDirection.Input
            arrvaraParam(2).Value = Rate

            arrvaraParam(3).Direction = ParameterDirection.Input
            arrvaraParam(3).Value = Fetch_Ref_No

            arrvaraParam(4).Direction = ParameterDirection.Input
            arrvaraParam(4).Value = CDate(String.Format("{0:dd/MM/yyyy}", Fetch_Ref_Date))

            arrvaraParam(5).Direction = ParameterDirection.Output
            arrvaraParam(6).Direction = ParameterDirection.Output
            arrvListOut = objObject.getProcArrayList("PROC_UW_CALC_CANC_ENDT_PREMIUM", arrvaraParam)
            ' o_retval is item 0 and o_msg is item 1. An "NA" message counts as no message, and an
            ' "NA" balance counts as 0.
            O_Msg = IIf(IsDBNull(arrvListOut.Item(1)), "", IIf(arrvListOut.Item(1) = "NA", "", arrvListOut.Item(1)))
            npremiumbal = IIf(IsDBNull(arrvListOut.Item(0)), 0, IIf(arrvListOut.Item(0) = "NA", 0, arrvListOut.Item(0)))
        Catch e As Exception
            InsertCancellationData = 0
            O_Msg = e.Message
        Finally
            If O_Msg = "" And npremiumbal >= 0 Then
                InsertCancellationData = 1
            Else
                InsertCancellationData = 0
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns Default_Renamed when Value is DBNull, and Value otherwise. A Nothing Value is not
    ''' DBNull, so it comes back as Nothing. Because Default_Renamed is ByRef, a caller's Nothing
    ''' variable passed as the default is itself changed to "".
    ''' </summary>
    Public Function CheckNull(ByRef Value As Object, Optional ByRef Default_Renamed As Object = Nothing) As Object
        If IsNothing(Default_Renamed) Then Default_Renamed = ""
        CheckNull = IIf(IsDBNull(Value), Default_Renamed, Value)
    End Function

    ''' <summary>
    ''' Looks up the row of TableName whose reference.reference_num and reference.reference_date
    ''' match ReferenceType, and returns that row's REF value. It binds its inputs into
    ''' objCVOraDatabase's shared Parameters collection and removes them again before returning.
    ''' </summary>
    Public Function ReturnReference(ByVal ObjectName As String, ByVal TableName As String, ByVal ReferenceType As Object, ByRef objCVOraDatabase As Object) As Object
        Dim ObjectValue As Object
        Dim SQLStr As String
        Dim provider As IFormatProvider
        ' reference_date must be dd/MM/yyyy text, and it is rebound as dd-MMM-yyyy text. If
        ' parsing fails, the exception is thrown before any parameter is added, so there is
        ' nothing left to remove.
        Dim RefDateText As String = Format(DateTime.ParseExact(ReferenceType.reference_date, "dd/MM/yyyy", provider), "dd-MMM-yyyy")

        objCVOraDatabase.Parameters.Add(ObjectName, DBNull.Value, 2, 110, ObjectName)
        objCVOraDatabase.Parameters.Add("REFERENCE_TABLE", TableName, 1, 1)
        objCVOraDatabase.Parameters.Add("REFERENCE_NUM", ReferenceType.reference_num, 1, 2)
        objCVOraDatabase.Parameters.Add("REFERENCE_DATE", RefDateText, 1, 1)
        Try
            ' The table name passes through DBMS_ASSERT.QUALIFIED_SQL_NAME before it is
            ' concatenated into the query. The placeholders :1 and :2 are filled by position from
            ' USING, first REFERENCE_NUM and then REFERENCE_DATE. The REF is written into the
            ' output parameter named ObjectName.
            SQLStr = "BEGIN EXECUTE IMMEDIATE 'select Ref(c) from ' || DBMS_ASSERT.QUALIFIED_SQL_NAME(:REFERENCE_TABLE) || " & _
                "' c where c.reference.reference_num = :1 and c.reference.reference_date = :2' " & _
                "INTO :" & ObjectName & " USING :REFERENCE_NUM, :REFERENCE_DATE; end;"
            objCVOraDatabase.ExecuteSQL(SQLStr)
            ' The value must be read here, before the Finally block removes the parameter that
            ' holds it.
            ObjectValue = objCVOraDatabase.Parameters(ObjectName).Value
        Finally
            ' With no Catch, an ExecuteSQL failure still propagates, but only after all four
            ' parameters are removed, so the shared collection does not keep them into the next
            ' call.
            objCVOraDatabase.Parameters.Remove("REFERENCE_DATE")
            objCVOraDatabase.Parameters.Remove("REFERENCE_NUM")
            objCVOraDatabase.Parameters.Remove("REFERENCE_TABLE")
            objCVOraDatabase.Parameters.Remove(ObjectName)
        End Try
        ReturnReference = ObjectValue
    End Function

#End Region

End Class
