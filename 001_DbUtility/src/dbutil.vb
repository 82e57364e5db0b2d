' Keeps a few per-caller string settings (user group name, mode of operation, endorsement
' sub-type, product code, old block id, section id) and offers helpers that run Oracle stored
' code. The two audit-log savers fill fixed OracleParameter arrays, turn Nothing text inputs into
' empty strings, pass the array to a late-bound object's getProcArrayList and read the output
' values back by list position. GetReferenceType describes its call as a list of InProcParameter
' entries and gets a type-table result from another late-bound object. SaveType adds parameters to
' a caller-supplied database object, runs an anonymous PL/SQL block and then empties that object's
' parameter collection. The helpers take everything from their arguments and read none of the
' class's own settings.
Option Explicit On 
Imports System
Imports Datedll
Imports System.Collections
Imports areaCalculate
Imports BaseUnloadInit
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web.HttpServerUtility
Imports System.Web.HttpApplication
Imports System.Web.HttpApplicationState
Imports System.Web.HttpRequest
Imports System.Web.HttpResponse
Imports System.Collections.Specialized.NameObjectCollectionBase
Imports System.Web
Imports System.Xml.XPath
Imports System.Xml.Xsl
Imports System.Web.UI.WebControls.DataGridItem
Imports System.Data
Imports System.Data.OracleClient
Imports System.DBNull
Imports DbUtility.ReportUtil
Imports System.Reflection
Imports LoggingUtility.clsLoggingUtility
Imports System.Web.UI.WebControls.ListControl
Imports System.Web.HttpClientCertificate
Imports System.EventArgs
Imports System.Web.Caching
Imports System.Web.UI.Page

Imports System.Security.Cryptography
Partial Public Class dbutil
    Dim objCVDataObjectClass As DataObjectClass
    Dim objCVInProcParam As InProcParameter
    Public oradatabase As Object
    Public strSectionID As String
    ''' <summary>
    ''' This default is what Prop_UserGroupName returns until a caller sets it.
    ''' </summary>
    Private strCVUserGroupName As String = "UserGroupName-Dbutility"
    Private strCVModeOfOperation As String
    Private strCVEndorsementSubType As String = ""
    ''' <summary>
    ''' ProductCode and OldBlockId both start as "0" and are only changed through their properties.
    ''' </summary>
    Private strProductCode As String = "0"
    Private strOldBlockId As String = "0"
    Public Property Prop_UserGroupName() As String
        Get
            Prop_UserGroupName = strCVUserGroupName
        End Get
        Set(ByVal Value As String)
            strCVUserGroupName = Value
        End Set
    End Property
    Public Property ModeOfOperation() As String
        Get
            ModeOfOperation = Me.strCVModeOfOperation
        End Get
        Set(ByVal Value As String)
            strCVModeOfOperation = Value
        End Set
    End Property
    Public Property EndorsementSubType() As String
        Get
            EndorsementSubType = Me.strCVEndorsementSubType
        End Get
        Set(ByVal Value As String)
            strCVEndorsementSubType = Value
        End Set
    End Property
    Public Property ProductCode() As String
        Get
            ProductCode = Me.strProductCode
        End Get
        Set(ByVal Value As String)
            strProductCode = Value
        End Set
    End Property
    Public Property OldBlockId() As String
        Get
            OldBlockId = Me.strOldBlockId
        End Get
        Set(ByVal Value As String)
            strOldBlockId = Value
        End Set
    End Property
    ''' <summary>
    ''' Six inputs and one output go to INS.PROC_INSERT_AUDIT_LOG_DTLS_UW. ObjObject is declared As
    ''' Object, so getProcArrayList is bound at run time, and a missing member surfaces as an
    ''' exception that the Catch below wraps. The first element of the returned list is taken as the
    ''' error text.
    ''' </summary>
    Public Sub SaveTransactionAuditLogDetailsUW(ByRef ObjObject As Object, ByVal TransactionId As String, ByVal ProductIndx As String, ByVal ProductCode As String, ByVal ModeOfOperartion As String, ByVal BlockId As String, ByVal SectionId As String, ByRef ErrorMsg As String)
        Dim objArraylist As ArrayList
        ' A VB array declared with upper bound 6 has seven slots, 0 to 6, one for each parameter
        ' below.
        Dim objParameter(6) As OracleParameter
        Try
            objParameter(0) = New OracleParameter("I_NUM_TRANSACTION_ID", OracleType.VarChar, 15)
            objParameter(1) = New OracleParameter("I_TXT_PRODUCT_INDEX", OracleType.VarChar, 10)
            objParameter(2) = New OracleParameter("I_TXT_PRODUCT_CODE", OracleType.VarChar, 5)
            objParameter(3) = New OracleParameter("I_TXT_MODE_OF_OPERATION", OracleType.VarChar, 50)
            objParameter(4) = New OracleParameter("I_NUM_BLOCKID", OracleType.VarChar, 8)
            objParameter(5) = New OracleParameter("I_NUM_SECTIONID", OracleType.VarChar, 8)
            objParameter(6) = New OracleParameter("O_TXT_ERROR_TEXT", OracleType.VarChar, 4000)

            objParameter(0).Direction = ParameterDirection.Input
            ' Only Nothing is replaced. Any other string, including whitespace, is sent unchanged,
            ' so lengths beyond the declared sizes are left to the provider and the procedure.
            objParameter(0).Value = IIf(IsNothing(TransactionId), "", TransactionId)
            objParameter(1).Direction = ParameterDirection.Input
            objParameter(1).Value = IIf(IsNothing(ProductIndx), "", ProductIndx)
            objParameter(2).Direction = ParameterDirection.Input
            objParameter(2).Value = IIf(IsNothing(ProductCode), "", ProductCode)
            objParameter(3).Direction = ParameterDirection.Input
            objParameter(3).Value = IIf(IsNothing(ModeOfOperartion), "", ModeOfOperartion)
            objParameter(4).Direction = ParameterDirection.Input
            objParameter(4).Value = IIf(IsNothing(BlockId), "", BlockId)
            objParameter(5).Direction = ParameterDirection.Input
            objParameter(5).Value = IIf(IsNothing(SectionId), "", SectionId)
            objParameter(6).Direction = ParameterDirection.Output


            objArraylist = ObjObject.getProcArrayList("INS.PROC_INSERT_AUDIT_LOG_DTLS_UW", objParameter)

            ErrorMsg = objArraylist(0)
        Catch objExp As Exception
            ' Every failure, including one from the late-bound call, is rethrown with this fixed
            ' message and the original exception kept as InnerException. Callers therefore need
            ' the inner exception to see the real cause.
            Throw (New System.ApplicationException("Error while processing Transaction Audit Log Details for UW", objExp))
        Finally

        End Try
    End Sub
    ''' <summary>
    ''' Sixteen parameters (slots 0 to 15) call INS.PROC_INSERT_AUDIT_LOG: fourteen inputs and two
    ''' outputs. ErrorMsg and OutTransactionId are read from positions 0 and 1 of the returned list.
    ''' </summary>
    Public Sub SaveMainTransactionAuditLogDetails(ByRef ObjObject As Object, ByVal AuthenticationTokenId As String, ByVal TransactionId As String, ByVal TransactionDate As String, ByVal TransactionType As String, ByVal UserId As String, ByVal WorkFlowGUId As String, ByVal ReferenceNo As String, ByVal Status As Integer, ByVal GCModule As Integer, ByVal NodeIndx As String, ByVal TransName As String, ByVal ContextSourceType As String, ByVal UserRole As String, ByRef ErrorMsg As String, ByRef OutTransactionId As String)
        Dim objArraylist As ArrayList
        Dim objParameter(15) As OracleParameter
        '(1)Authentication Token ID,(2)Transaction ID,(3)Transaction Date,
        '(4)Transaction Type,(5)User ID,(6)Transaction Type, (7)Work Flow GUId,
        '(8)Reference No/Endt/Renewal No,(9)Transaction Status,(10)Module Name 
        Try
            objParameter(0) = New OracleParameter("I_NUM_AUTH_TOKEN_ID", OracleType.VarChar, 50)
            objParameter(1) = New OracleParameter("I_NUM_TRANSACTION_ID", OracleType.VarChar, 50)
            objParameter(2) = New OracleParameter("I_DAT_TRANS_DATE", OracleType.DateTime)
            objParameter(3) = New OracleParameter("I_TXT_TRANS_TYPE", OracleType.VarChar, 500)
            objParameter(4) = New OracleParameter("I_TXT_USER_ID", OracleType.VarChar, 50)
            ' The TransactionType argument goes to I_TXT_TRANS_TYPE. This numeric slot always
            ' receives 0.
            objParameter(5) = New OracleParameter("I_NUM_TRANS_TYPE", OracleType.Number, 6)
            objParameter(6) = New OracleParameter("I_NUM_WORKFLOW_GUID", OracleType.VarChar, 50)
            objParameter(7) = New OracleParameter("I_NUM_REFERENCE_NO", OracleType.VarChar, 50)
            objParameter(8) = New OracleParameter("I_STATUS", OracleType.Number, 2)
            objParameter(9) = New OracleParameter("I_NUM_MODULE", OracleType.Number, 2)
            objParameter(10) = New OracleParameter("I_TXT_NODE_INDEX", OracleType.VarChar, 10)
            objParameter(11) = New OracleParameter("I_TXT_TRANSNAME", OracleType.VarChar, 100)
            objParameter(12) = New OracleParameter("I_TXT_CONTEXTSOURCETYPE", OracleType.VarChar, 50)
            objParameter(13) = New OracleParameter("I_TXT_USER_ROLE", OracleType.VarChar, 50)
            objParameter(14) = New OracleParameter("O_TXT_ERROR_TEXT", OracleType.VarChar, 4000)
            objParameter(15) = New OracleParameter("O_NUM_TRANSACTION_ID", OracleType.Number, 50)

            objParameter(0).Direction = ParameterDirection.Input
            objParameter(0).Value = IIf(IsNothing(AuthenticationTokenId), "", AuthenticationTokenId)
            objParameter(1).Direction = ParameterDirection.Input
            objParameter(1).Value = IIf(IsNothing(TransactionId), "", TransactionId)
            objParameter(2).Direction = ParameterDirection.Input
            ' A missing date is replaced by the fixed value 01/01/1100 01:01:01. The text is read
            ' day-first whatever the server culture, so a date like 03/04/2020 is 3 April 2020.
            objParameter(2).Value = DateTime.Parse(CStr(IIf(IsNothing(TransactionDate), "01/01/1100 01:01:01", TransactionDate)), New System.Globalization.CultureInfo("en-GB"))
            objParameter(3).Direction = ParameterDirection.Input
            objParameter(3).Value = IIf(IsNothing(TransactionType), "", TransactionType)

            objParameter(4).Direction = ParameterDirection.Input
            objParameter(4).Value = IIf(IsNothing(UserId), "", UserId)
            objParameter(5).Direction = ParameterDirection.Input
            objParameter(5).Value = 0
            objParameter(6).Direction = ParameterDirection.Input
            objParameter(6).Value = IIf(IsNothing(WorkFlowGUId), "", WorkFlowGUId)
            objParameter(7).Direction = ParameterDirection.Input
            objParameter(7).Value = IIf(IsNothing(ReferenceNo), "", ReferenceNo)
            objParameter(8).Direction = ParameterDirection.Input
            ' Status and GCModule are Integers, so they need no Nothing check and are passed as
            ' they are.
            objParameter(8).Value = Status
            objParameter(9).Direction = ParameterDirection.Input
            objParameter(9).Value = GCModule
            objParameter(10).Direction = ParameterDirection.Input
            objParameter(10).Value = IIf(IsNothing(NodeIndx), "", NodeIndx)
            objParameter(11).Direction = ParameterDirection.Input
            objParameter(11).Value = IIf(IsNothing(TransName), "", TransName)
            objParameter(12).Direction = ParameterDirection.Input
            objParameter(12).Value = IIf(IsNothing(ContextSourceType), "", ContextSourceType)
            objParameter(13).Direction = ParameterDirection.Input
            objParameter(13).Value = IIf(IsNothing(UserRole), "", UserRole)
            objParameter(14).Direction = ParameterDirection.Output
            objParameter(15).Direction = ParameterDirection.Output

            objArraylist = ObjObject.getProcArrayList("INS.PROC_INSERT_AUDIT_LOG", objParameter)

            ' ToString is called on both elements, so a Nothing element raises an exception that
            ' the Catch wraps.
            ErrorMsg = objArraylist(0).ToString()
            OutTransactionId = objArraylist(1).ToString

        Catch objExp As Exception
            Throw (New System.ApplicationException("Error while processing Transaction Audit Log Details for", objExp))
        Finally

        End Try
    End Sub
    ''' <summary>
    ''' Five InProcParameter entries, all tagged with package CNFGTR_GET_REFERENCE_TYP, are sent to
    ''' getArrayListForTypeTable: three plain inputs, REFERENCE_IN (type code 108, object
    ''' INS.REFERENCE_TYP) and E_MSG. Element 1 of the returned list is the result and element 0 the
    ''' message. If the call or the read fails, Nothing is returned and E_MSG keeps the value it
    ''' came in with.
    ''' </summary>
    Public Function GetReferenceType(ByVal ProductIndex As String, ByVal MODULE_ID As String, ByVal STATUS As String, ByRef E_MSG As String, ByRef objObjectClass As Object) As Object
        ' With no As clause this is an Object, and it is still Nothing when it is placed in the
        ' REFERENCE_IN entry.
        Dim objReferenceType
        Dim objArayListForParameters As New ArrayList
        Dim objArayListForTable As ArrayList
        Dim objInProcParam As InProcParameter

        objInProcParam = New InProcParameter()
        objInProcParam.PackageName = "CNFGTR_GET_REFERENCE_TYP"
        objInProcParam.ParameterName = "PRODUCT_INDEX"
        objInProcParam.Value = ProductIndex
        objInProcParam.Direction = 1
        objInProcParam.DataType = 1
        objInProcParam.ObjectName = ""
        objArayListForParameters.Add(objInProcParam)

        objInProcParam = New InProcParameter()
        objInProcParam.PackageName = "CNFGTR_GET_REFERENCE_TYP"
        objInProcParam.ParameterName = "MODULE_ID"
        objInProcParam.Value = MODULE_ID
        objInProcParam.Direction = 1
        objInProcParam.DataType = 1
        objInProcParam.ObjectName = ""
        objArayListForParameters.Add(objInProcParam)

        objInProcParam = New InProcParameter()
        objInProcParam.PackageName = "CNFGTR_GET_REFERENCE_TYP"
        objInProcParam.ParameterName = "STATUS"
        objInProcParam.Value = STATUS
        objInProcParam.Direction = 1
        objInProcParam.DataType = 1
        objInProcParam.ObjectName = ""
        objArayListForParameters.Add(objInProcParam)

        objInProcParam = New InProcParameter()
        objInProcParam.PackageName = "CNFGTR_GET_REFERENCE_TYP"
        objInProcParam.ParameterName = "REFERENCE_IN"
        ' This value is Nothing at this point. The result is read from the returned list, not from
        ' this entry.
        objInProcParam.Value = objReferenceType
        objInProcParam.Direction = 2
        objInProcParam.DataType = 108
        objInProcParam.ObjectName = "INS.REFERENCE_TYP"
        objArayListForParameters.Add(objInProcParam)

        objInProcParam = New InProcParameter()
        objInProcParam.PackageName = "CNFGTR_GET_REFERENCE_TYP"
        objInProcParam.ParameterName = "E_MSG"
        ' The caller's current E_MSG value is copied into the entry as its starting value.
        objInProcParam.Value = E_MSG
        objInProcParam.Direction = 2
        objInProcParam.DataType = 1
        objInProcParam.ObjectName = ""
        objArayListForParameters.Add(objInProcParam)

        Try
            ' The second argument names which of the five entries carries the type table.
            objArayListForTable = objObjectClass.getArrayListForTypeTable(objArayListForParameters, "REFERENCE_IN")
            objReferenceType = objArayListForTable(1)
            ' A database NULL message becomes an empty string, so callers can test E_MSG as text.
            E_MSG = IIf(IsDBNull(objArayListForTable(0)), "", objArayListForTable(0))
            Return objReferenceType
        Catch objExp As Exception
            If Not IsNothing(objReferenceType) Then
                objReferenceType = Nothing
            End If
            Return Nothing
        Finally
            ' Finally runs after the Return, but clearing these locals does not affect the object
            ' already returned.
            objArayListForParameters = Nothing
            objArayListForTable = Nothing
        End Try
    End Function
    ''' <summary>
    ''' The property wraps the public field strSectionID, so code can also change the value directly
    ''' without the property.
    ''' </summary>
    Public Property SectionID() As String
        Get
            SectionID = strSectionID
        End Get
        Set(ByVal Value As String)
            strSectionID = Value
        End Set
    End Property

    ''' <summary>
    ''' When no database object is passed, nothing runs and 0 is returned with E_MSG unchanged.
    ''' Otherwise ProcedureName must name a function that takes the type value and an E_MSG
    ''' argument. Its numeric return becomes the result, and -1 is reserved for exceptions caught
    ''' here.
    ''' </summary>
    Public Function SaveType(ByVal ProcedureName As String, ByVal DbTypeName As String, ByVal DbType As Object, ByRef E_MSG As String, Optional ByRef objCVOraDatabase As Object = Nothing) As Integer
        '=========================================================================================================
        'Purpose : This Fucntion is used to Save - UNDERWRITING , POLICY , MULTI PAYMENT DETAILS - Global TYPE   '
        '          It calls the Appropriate PL/SQL Procedure By Passed. 
        '=========================================================================================================
        Dim StrCommand As String
        Dim Result As Integer
        Try
            If Not IsNothing(objCVOraDatabase) Then
                ' The type name gets the schema prefix, so DbTypeName "POLICY_TYP" is bound as
                ' "INS.POLICY_TYP".
                objCVOraDatabase.Parameters.Add("TYPEVAL_IN", DbType, 1, 108, "INS." & DbTypeName)
                objCVOraDatabase.Parameters.Add("E_MSG", E_MSG, 2, 1)
                objCVOraDatabase.Parameters.Add("result", 0, 2)
                ' The result parameter is added with only a value and a direction code, and its
                ' server type is set here as a separate step.
                objCVOraDatabase.Parameters("result").serverType = 2
                ' For ProcedureName "INS.PKG.SAVE" the text becomes "declare result Number; Begin
                ' :result := INS.PKG.SAVE(:TYPEVAL_IN,  :E_MSG); end;". The placeholders must
                ' match the names added above.
                StrCommand = "declare result Number; Begin :result := " & ProcedureName & "(:TYPEVAL_IN, " & " :E_MSG); end;"
                objCVOraDatabase.ExecuteSQL(StrCommand)
                ' A NULL message from the database becomes an empty string before it is returned
                ' through E_MSG.
                E_MSG = IIf(IsDBNull(objCVOraDatabase.Parameters("E_MSG").Value), "", objCVOraDatabase.Parameters("E_MSG").Value)
                Result = objCVOraDatabase.Parameters("result").Value
                ' These removals by name run only on success. The Finally loop below handles every
                ' other case.
                objCVOraDatabase.Parameters.Remove("result")
                objCVOraDatabase.Parameters.Remove("TYPEVAL_IN")
                objCVOraDatabase.Parameters.Remove("E_MSG")
            End If
        Catch objExp As Exception

            ' On failure the message names the type, for example "<error> In Save Type Of
            ' POLICY_TYP".
            Result = -1
            E_MSG = objExp.Message + " In Save Type Of " + DbTypeName
        Finally
            If Not IsNothing(objCVOraDatabase) Then
                ' Removing index 0 until the count reaches zero empties the whole collection. This
                ' includes parameters the caller added before the call and any left behind when an
                ' exception stopped the Try partway.
                While objCVOraDatabase.Parameters.Count > 0
                    objCVOraDatabase.Parameters.Remove(0)
                End While
            End If
        End Try
        Return Result
    End Function
End Class
