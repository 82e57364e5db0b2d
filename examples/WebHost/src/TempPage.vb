' On an OO4O database: dbutil's ...Temp forms in a request, as a product page calls them
' (day-first dates, the transaction's id and time in Session).
' temp.ashx?prod=..&module=..&trans=..&time=..&old=..&user=..&grp=..&forward=.. gets a new reference
' (GetReferenceType) and runs on it, printing each result and message: SaveProductTemp,
' UpdateStatus, getRiskSerialTemp, Copy_Repeatable_BlocksTemp (risk 1 of reference "old", of the
' same day, becomes risk 2), getRiskSerialTemp again, GenerateNumbersTemp, InsertACDataTemp,
' InsertCoverwiseLEDTemp, InsertCancellationData_Temp (over DataObjectClass, as it is written),
' GenerateRequestTemp and RequestForceForward of request "forward".
Imports System.Globalization
Imports System.Threading
Imports System.Web
Imports DbUtility

Public Class TempPage
    Implements IHttpHandler, System.Web.SessionState.IRequiresSessionState

    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-GB")
        Dim req As HttpRequest = context.Request
        context.Session("TransactionID") = req("trans")
        context.Session("TransactionTime") = req("time")
        Dim out As New System.Text.StringBuilder
        Dim objDbUtil As New dbutil
        Dim objData As New DataObjectClass
        Dim msg As String = ""

        Dim objRef As Object = objDbUtil.GetReferenceType(req("prod"), req("module"), "NEW", msg, objData)
        Dim strRef As String = objRef.REFERENCE_NUM.ToString()
        Dim strDate As String = CDate(objRef.REFERENCE_DATE).ToString("dd/MM/yyyy")
        out.Append(strRef & vbLf)

        Dim objDb As Object = objData.getCommandObject()
        out.Append("SaveProductTemp " & objDbUtil.SaveProductTemp(req("prod"), objRef, msg, 0, objDb, 5, "W1", req("user"), 10) & "|" & msg & vbLf)
        out.Append("UpdateStatus " & objDbUtil.UpdateStatus(objRef, msg, 1, "SAVED", objDb) & "|" & msg & vbLf)
        out.Append("getRiskSerialTemp " & objDbUtil.getRiskSerialTemp(objRef, msg, objDb) & "|" & msg & vbLf)
        out.Append("Copy_Repeatable_BlocksTemp " & objDbUtil.Copy_Repeatable_BlocksTemp(req("old"), strDate, strRef, strDate, 1, 2, "Y", msg, objDb) & "|" & msg & vbLf)
        out.Append("getRiskSerialTemp " & objDbUtil.getRiskSerialTemp(objRef, msg, objDb) & "|" & msg & vbLf)
        out.Append("GenerateNumbersTemp " & objDbUtil.GenerateNumbersTemp(strRef, strDate, "7001", "POLICY_NO", msg, objDb) & "|" & msg & vbLf)
        out.Append("InsertACDataTemp " & objDbUtil.InsertACDataTemp(CDbl(strRef), strDate, "P-1", "", 1, 11, "AO1", "C1", "A", 1000, 180, 10, 0, 50, "I1", req("grp"), msg,
                                                                 0, strDate, 0, 500000, 0, objDb, 0, "C1") & "|" & msg & vbLf)
        out.Append("InsertCoverwiseLEDTemp " & objDbUtil.InsertCoverwiseLEDTemp(CDbl(strRef), strDate, msg, objDb) & "|" & msg & vbLf)
        out.Append("InsertCancellationData_Temp " & objDbUtil.InsertCancellationData_Temp(CDbl(strRef), strDate, 0.5, msg, objData) & "|" & msg & vbLf)
        out.Append("GenerateRequestTemp " & objDbUtil.GenerateRequestTemp(strRef, strDate, "10", req("user"), req("grp"), "Motor", "Over limit", msg, objDb) & "|" & msg & vbLf)
        msg = ""
        objDbUtil.RequestForceForward(req("forward"), msg, objDb)
        out.Append("RequestForceForward " & msg & vbLf)
        objDb.Close()

        context.Response.ContentType = "text/plain"
        context.Response.Write(out.ToString())
    End Sub
End Class
