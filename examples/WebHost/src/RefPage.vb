' ReturnReference: ref.ashx?type=<object type>&table=<object table>&num=..&date=dd/MM/yyyy makes
' the caller's reference with CreateOracleObject, asks ReturnReference for the REF of the object
' table's row of that reference and prints the attributes of the object it points to (the type's
' own attributes named in attrs, comma-separated, then the reference number it holds).
Imports System.Globalization
Imports System.Threading
Imports System.Web
Imports DbUtility

Public Class RefPage
    Implements IHttpHandler

    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-GB")
        Dim req As HttpRequest = context.Request
        Dim objDbUtil As New dbutil
        Dim objDb As Object = New DataObjectClass().getCommandObject()
        objDbUtil.Connect(objDb)
        Dim objRef As Object = objDbUtil.CreateOracleObject("REFERENCE_TYP")
        objRef.REFERENCE_NUM = req("num")
        objRef.REFERENCE_DATE = req("date")
        context.Response.ContentType = "text/plain"
        Try
            Dim objValue As Object = objDbUtil.ReturnReference(req("type"), req("table"), objRef, objDb)
            For Each strAttr As String In req("attrs").Split(","c)
                context.Response.Write(objValue(strAttr) & vbLf)
            Next
            context.Response.Write(objValue("REFERENCE")("REFERENCE_NUM") & vbLf)
        Catch ex As Exception
            context.Response.Write("ReturnReference: " & ex.Message & vbLf)
        Finally
            objDb.Close()
        End Try
    End Sub
End Class
