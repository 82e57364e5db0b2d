' DbUtility.Translator in a request. translate.ashx?text=..&key=..[&lang=hindi][&multilingual=No]
' prints getTranslatedString(text) (the remote translator) and getStaticTranslatedString(key)
' (Resources.CMC of App_GlobalResources). lang sets the target language as a caller does;
' multilingual switches Application("isMultiLingualApplicable") for this request.
Imports System.Web

Public Class TranslatePage
    Implements IHttpHandler

    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim app As HttpApplicationState = context.Application
        Dim previous As Object = app("isMultiLingualApplicable")
        app.Lock()
        Try
            If context.Request("multilingual") IsNot Nothing Then app("isMultiLingualApplicable") = context.Request("multilingual")
            Dim objTranslator As New DbUtility.Translator()
            If context.Request("lang") IsNot Nothing Then
                objTranslator.TargetLanguage = [Enum].Parse(GetType(translatorLib.translator.Language), context.Request("lang"))
            End If
            context.Response.ContentType = "text/plain"
            context.Response.Write(objTranslator.getTranslatedString(context.Request("text")) & vbLf)
            context.Response.Write(objTranslator.getStaticTranslatedString(context.Request("key")) & vbLf)
        Finally
            app("isMultiLingualApplicable") = previous
            app.UnLock()
        End Try
    End Sub
End Class
