' dbutil's Oracle object-type I/O in a request over the OO4O session.
' types.ashx?prod=..&module=..&status=..&save=<function>&fetch=<function>&index=<FN_FETCH_ suffix>
' gets a reference with GetReferenceType, saves a copy made with CreateOracleObject through
' SaveType, reads it back with FetchType and fetches the product's rows with FetchData.
Imports System.Web
Imports DbUtility

Public Class TypesPage
    Implements IHttpHandler

    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Builds one output line as number|date|status, with the date formatted yyyy-MM-dd. The
    ''' reference is late bound, so a missing member fails only at run time. Both the reference read
    ''' first and the copy fetched back pass through here, which keeps their lines comparable.
    ''' </summary>
    Private Shared Function Show(ByVal ref As Object) As String
        Return ref.REFERENCE_NUM & "|" & CDate(ref.REFERENCE_DATE).ToString("yyyy-MM-dd") & "|" & ref.CNFGTR_STATUS
    End Function

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim req As HttpRequest = context.Request
        Dim out As New System.Text.StringBuilder
        Dim objDbUtil As New dbutil
        Dim objData As New DataObjectClass
        Dim strMsg As String = ""

        ' On failure the reason can sit in objData.ErrorMessage or in strMsg, so both are printed.
        ' A Nothing or DBNull result ends the request before any connection is opened.
        Dim objRef As Object = objDbUtil.GetReferenceType(req("prod"), req("module"), req("status"), strMsg, objData)
        If objRef Is Nothing OrElse IsDBNull(objRef) Then
            context.Response.Write("GetReferenceType: " & objData.ErrorMessage & strMsg & vbLf)
            Return
        End If
        out.Append(Show(objRef) & vbLf)

        ' SaveType, FetchType and FetchData all share this one command object. It is connected
        ' once here and closed only after FetchData, so new calls belong between the Connect and
        ' the Close.
        Dim objDb As Object = objData.getCommandObject()
        objDbUtil.Connect(objDb)
        ' The copy keeps the reference's number and date but has its status set to SAVED. If the
        ' save wrote it, the line fetched back shows SAVED rather than the original status.
        Dim objCopy As Object = objDbUtil.CreateOracleObject("REFERENCE_TYP")
        objCopy.REFERENCE_NUM = objRef.REFERENCE_NUM
        objCopy.REFERENCE_DATE = objRef.REFERENCE_DATE
        objCopy.CNFGTR_STATUS = "SAVED"
        out.Append(objDbUtil.SaveType(req("save"), "REFERENCE_TYP", objCopy, strMsg, objDb) & "|" & strMsg & vbLf)

        Dim objFetched As Object = Nothing
        ' objFetched starts as Nothing and is filled by FetchType. When nothing comes back it
        ' stays Nothing and no line is printed for it.
        out.Append(objDbUtil.FetchType(objRef, req("fetch"), "REFERENCE_TYP", objFetched, objDb, strMsg) & "|" & strMsg & vbLf)
        If objFetched IsNot Nothing Then out.Append(Show(objFetched) & vbLf)

        ' FetchData fills objTable and objCount. The output line shows the returned value, the
        ' count, the table length and the message, in that order.
        Dim objTable As Object = Nothing, objCount As Object = 0
        out.Append(objDbUtil.FetchData(req("index"), objTable, objRef, objCount, strMsg, objDb) & "|" & objCount & "|" & objTable.Length & "|" & strMsg & vbLf)
        objDb.Close()

        ' Every line collects in out and is written only here, so an exception part way writes
        ' none of the earlier lines.
        context.Response.ContentType = "text/plain"
        context.Response.Write(out.ToString())
    End Sub
End Class
