' Saves a product by calling the Oracle routine CNFGTR_SAVE_PRODUCT through a late-bound database
' object that the caller supplies, in two ways. SaveProductTemp adds named parameters to that
' object, runs an anonymous PL/SQL block and returns the routine's result. It then clears the
' parameters so the object can be reused. SaveProductNew builds a typed OracleParameter array,
' hands it to the object's getProcArrayList and derives its return code only from the message that
' comes back. SaveProduct forwards to SaveProductNew, turning the numeric application session id
' into text, and errors surface through the ByRef E_MSG together with a return of -1.
Imports System.Data.OracleClient
Imports System.Web

Partial Public Class dbutil

#Region "SaveProduct"

   ''' <summary>
   ''' Returns the routine's result, or -1 if any step throws, with the exception text in E_MSG.
   ''' When objCVOraDatabase is Nothing it returns 0, because the function ends without a Return and
   ''' Visual Basic yields the Integer default. Reference_typ is late-bound and must expose
   ''' REFERENCE_NUM, REFERENCE_DATE and CNFGTR_STATUS.
   ''' </summary>
   Public Function SaveProductTemp(ByVal PRODUCT_INDEX As String, _
               ByVal Reference_typ As Object, _
               ByRef E_MSG As String, ByVal REPEAT As Object, _
               Optional ByRef objCVOraDatabase As Object = Nothing, _
               Optional ByVal App_Session_ID As Integer = 0, Optional ByVal Web_Session_ID As String = "X", _
               Optional ByVal User_ID As String = "X", Optional ByVal Office_Code As Integer = 0) As Integer
       ' Left as Nothing so that ParseExact below falls back to the current culture's format
       ' information.
       Dim objProvider As IFormatProvider = Nothing
       Dim objDateClass As New Datedll.DateClass
       Try
           If IsNothing(objCVOraDatabase) = False Then
               objCVOraDatabase.Parameters.Add("PRODUCT_INDEX", PRODUCT_INDEX, 1, 1)
               objCVOraDatabase.Parameters.Add("REPEAT", REPEAT, 1, 2)
               ' The transaction id and time are read from the ASP.NET session, so this only works
               ' inside a request that has session state.
               objCVOraDatabase.Parameters.Add("INSERT_TRANS_ID", HttpContext.Current.Session("TransactionID"), 1, 2)
               objCVOraDatabase.Parameters.Add("INSERT_DATE", CDate(objDateClass.FormatString(HttpContext.Current.Session("TransactionTime"), "dd/mm/yyyy hh24:mi:ss")), 1, 12)
               objCVOraDatabase.Parameters.Add("num_reference_number", Reference_typ.REFERENCE_NUM, 1, 2)
               ' The date is reformatted and then parsed back with the exact pattern dd/MM/yyyy,
               ' so the value sent always carries midnight as its time.
               objCVOraDatabase.Parameters.Add("dat_reference_date", Date.ParseExact(objDateClass.FormatString(Reference_typ.REFERENCE_DATE, "dd/MM/yyyy"), "dd/MM/yyyy", objProvider), 1, 12)
               objCVOraDatabase.Parameters.Add("txt_status", Reference_typ.CNFGTR_STATUS, 1, 1)
               objCVOraDatabase.Parameters.Add("V_APPSESSIONID", App_Session_ID, 1, 2)
               objCVOraDatabase.Parameters.Add("V_WEBSESSIONID", Web_Session_ID, 1, 1)
               objCVOraDatabase.Parameters.Add("V_USERID", User_ID, 1, 1)
               objCVOraDatabase.Parameters.Add("V_OFFICE_CODE", Office_Code, 1, 2)
               objCVOraDatabase.Parameters.Add("E_MSG", E_MSG, 2, 1)
               objCVOraDatabase.Parameters.Add("result", 0, 2)
               objCVOraDatabase.Parameters("result").serverType = 2
               Dim strSQL As String
               ' The anonymous block binds each placeholder by name to the parameters added above
               ' and stores the function's return in :result.
               strSQL = "declare result Number; Begin :result:=CNFGTR_SAVE_PRODUCT(:PRODUCT_INDEX,:REPEAT,:INSERT_TRANS_ID,:INSERT_DATE,:num_reference_number,:dat_reference_date,:txt_status,:V_APPSESSIONID,:V_WEBSESSIONID,:V_USERID,:V_OFFICE_CODE,:E_MSG); end;"
               objCVOraDatabase.ExecuteSQL(strSQL)
               ' A database NULL message becomes an empty string.
               E_MSG = IIf(IsDBNull(objCVOraDatabase.Parameters("E_MSG").Value) = True, "", objCVOraDatabase.Parameters("E_MSG").Value)
               ' The value is read here, before the Finally block removes the parameters.
               Return objCVOraDatabase.Parameters("result").Value
           End If
       Catch ex As Exception
           E_MSG = ex.Message
           Return -1
       Finally
           If IsNothing(objCVOraDatabase) = False Then
               ' Removing every parameter, on success and on failure alike, leaves the shared
               ' object empty, so a later call that adds the same names again starts clean.
               While objCVOraDatabase.Parameters.Count > 0
                   objCVOraDatabase.Parameters.Remove(0)
               End While
           End If
       End Try
   End Function
#End Region

#Region "SAVE WITH NEW PACKAGE"

   Public Function SaveProductNew(ByVal PRODUCT_INDEX As String, _
                ByVal Reference_typ As Object, _
                ByRef E_MSG As String, ByVal REPEAT As Object, _
                Optional ByRef objObject As Object = Nothing, _
                Optional ByVal App_Session_ID As String = "", Optional ByVal Web_Session_ID As String = "X", _
                Optional ByVal User_ID As String = "X", Optional ByVal Office_Code As Integer = 0, Optional ByVal strLVTransID As String = "9999999999", Optional ByVal strLVTransTime As String = "01/01/1100 01:01:01") As Integer

       Try
           If IsNothing(objObject) = False Then
               ' An upper bound of 13 gives fourteen parameters, and this order is the order
               ' handed to getProcArrayList.
               Dim ocommon1(13) As OracleParameter
               ocommon1(0) = New OracleParameter("PRODUCT_INDEX", OracleType.VarChar, 7)
               ocommon1(1) = New OracleParameter("REPEAT", OracleType.Number)
               ocommon1(2) = New OracleParameter("INSERT_TRANS_ID", OracleType.Number)
               ocommon1(3) = New OracleParameter("INSERT_DATE", OracleType.DateTime)
               ocommon1(4) = New OracleParameter("num_reference_number", OracleType.Number)
               ocommon1(5) = New OracleParameter("dat_reference_date", OracleType.DateTime)
               ocommon1(6) = New OracleParameter("txt_status", OracleType.VarChar)
               ocommon1(7) = New OracleParameter("V_APPSESSIONID", OracleType.Number)
               ocommon1(8) = New OracleParameter("V_WEBSESSIONID", OracleType.VarChar, 50)
               ocommon1(9) = New OracleParameter("V_USERID", OracleType.VarChar, 50)
               ocommon1(10) = New OracleParameter("V_OFFICE_CODE", OracleType.Number)
               ocommon1(11) = New OracleParameter("E_MSG", OracleType.VarChar, 50)
               ocommon1(12) = New OracleParameter("result", OracleType.Number)
               ocommon1(13) = New OracleParameter("UserGrpName", OracleType.VarChar, 100)
               '1- Set Parameter Values
               '///Input Flags/////
               ' 1 Oracle Direction
               ocommon1(0).Direction = ParameterDirection.Input
               ocommon1(0).Value = PRODUCT_INDEX
               '2 Oracle Direction
               ocommon1(1).Direction = ParameterDirection.Input
               ocommon1(1).Value = REPEAT
               '3 Oracle Direction
               ocommon1(2).Direction = ParameterDirection.Input
               ' The transaction id arrives as text and is bound to a Number parameter; 9999999999
               ' is used when the caller passes none.
               ocommon1(2).Value = strLVTransID
               '4 Oracle Direction
               ocommon1(3).Direction = ParameterDirection.Input
               ' Because strLVTransTime is a String, the format specifier leaves it unchanged and
               ' CDate parses the whole text, time included. With the default 01/01/1100 01:01:01
               ' that gives 1 January 1100 at 01:01:01.
               ocommon1(3).Value = CDate(String.Format("{0:dd/MM/yyyy}", strLVTransTime))
               '5 Oracle Direction
               ocommon1(4).Direction = ParameterDirection.Input
               ocommon1(4).Value = Reference_typ.REFERENCE_NUM
               '6 Oracle Direction
               ocommon1(5).Direction = ParameterDirection.Input
               ' REFERENCE_DATE is converted with CDate and only its date part is kept,
               ' dropping the time.
               ocommon1(5).Value = CDate(Reference_typ.REFERENCE_DATE).Date
               '7 Oracle Direction
               ocommon1(6).Direction = ParameterDirection.Input
               ocommon1(6).Value = Reference_typ.CNFGTR_STATUS
               '8 Oracle Direction
               ocommon1(7).Direction = ParameterDirection.Input
               ' The session id is passed as text to a Number parameter; SaveProduct supplies it
               ' through ToString, so 42 becomes "42".
               ocommon1(7).Value = App_Session_ID
               '9 Oracle Direction
               ocommon1(8).Direction = ParameterDirection.Input
               ocommon1(8).Value = Web_Session_ID
               '10 Oracle Direction
               ocommon1(9).Direction = ParameterDirection.Input
               ocommon1(9).Value = User_ID
               '11 Oracle Direction
               ocommon1(10).Direction = ParameterDirection.Input
               ocommon1(10).Value = Office_Code
               '///Output Parameter/////
               ' 12 Oracle Direction    
               ocommon1(11).Direction = ParameterDirection.Output
               '13 Oracle Direction 
               ocommon1(12).Direction = ParameterDirection.ReturnValue
               ocommon1(13).Direction = ParameterDirection.Input
               ' UserGrpName takes the class-level strCVUserGroupName rather than a parameter of
               ' this method.
               ocommon1(13).Value = strCVUserGroupName
               ' The first element of the returned list is taken as the message, and the value of
               ' the result parameter is never read.
               Dim common As ArrayList = objObject.getProcArrayList("INS.CNFGTR_SAVE_PRODUCT", ocommon1)
               If objObject.ErrorMessage = "" Then
                   E_MSG = IIf(IsDBNull(common(0)) = True, "", common(0))
               Else
                   E_MSG = objObject.ErrorMessage
               End If
           End If
       Catch ex As Exception
           ' This value is overwritten in Finally, which decides the return from E_MSG alone.
           SaveProductNew = -1
           E_MSG = ex.Message
       Finally
           ' Only an empty message or NA counts as success: NA is cleared and 0 is returned, and
           ' anything else gives -1. If objObject is Nothing nothing runs, so the E_MSG the caller
           ' passed in decides the outcome.
           If E_MSG = "" Or E_MSG = "NA" Then
               E_MSG = ""
               SaveProductNew = 0
           Else
               SaveProductNew = -1
           End If
       End Try
   End Function

#End Region

#Region "SAVE WITH NEW PACKAGE - 2012-08-13"

   ''' <summary>
   ''' Keeps an Integer App_Session_ID in its signature and delegates to SaveProductNew, so its
   ''' return follows the same E_MSG rule.
   ''' </summary>
   Public Function SaveProduct(ByVal PRODUCT_INDEX As String, _
                ByVal Reference_typ As Object, _
                ByRef E_MSG As String, ByVal REPEAT As Object, _
                Optional ByRef objObject As Object = Nothing, _
                Optional ByVal App_Session_ID As Integer = 0, Optional ByVal Web_Session_ID As String = "X", _
                Optional ByVal User_ID As String = "X", Optional ByVal Office_Code As Integer = 0, Optional ByVal strLVTransID As String = "9999999999", Optional ByVal strLVTransTime As String = "01/01/1100 01:01:01") As Integer
       Return SaveProductNew(PRODUCT_INDEX, Reference_typ, E_MSG, REPEAT, objObject, App_Session_ID.ToString(), Web_Session_ID, User_ID, Office_Code, strLVTransID, strLVTransTime)
   End Function

#End Region

End Class
