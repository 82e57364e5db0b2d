' Translates display text for a web application, either through a remote translator object or
' through localized entries in a global resource file. The constructor reads settings from
' application state, connects to the remote object at the address stored under "remoteConnection",
' and picks the target language from the default-language setting; TargetLanguage can later
' override it. Both translation methods return the input unchanged when the multilingual setting
' is exactly "No". The static path also sets the current thread's culture and UI culture, so later
' formatting on that thread follows the target language.
Imports System.Data.OleDb

Public Class Translator

    Dim objCVTranslator As translatorLib.translator
    Dim objCVResourceManager As Resources.ResourceManager
    ''' <summary>
    ''' Stays 0 when the default-language name matches none of the five names checked in the
    ''' constructor, or when multilingual support is off.
    ''' </summary>
    Private objCVTargetLanguage As translatorLib.translator.Language = 0
    Private objCVisMultiLingualApplicable As String
    Private objCVdefaultLanguage As String

    Public Property TargetLanguage() As translatorLib.translator.Language
        Get
            Return objCVTargetLanguage
        End Get
        Set(ByVal Value As translatorLib.translator.Language)
            objCVTargetLanguage = Value
        End Set
    End Property

    Sub New()
        ' Activator.GetObject only builds a remoting proxy here, so a wrong address shows up on
        ' the first getTranslatedString call, not at construction.
        objCVTranslator = CType(Activator.GetObject(GetType(translatorLib.translator), CStr((System.Web.HttpContext.Current.Application("remoteConnection")))), translatorLib.translator)
        objCVResourceManager = New Resources.ResourceManager("Resources.CMC", System.Reflection.Assembly.Load("App_GlobalResources"))
        ' ToString throws if this application key is missing, so the setting must exist before any
        ' Translator is created.
        objCVisMultiLingualApplicable = System.Web.HttpContext.Current.Application("isMultiLingualApplicable").ToString()
        If Not objCVisMultiLingualApplicable = "No" Then
            objCVdefaultLanguage = System.Web.HttpContext.Current.Application("defaultLanguage").ToString()
            ' ToUpper makes the match case-insensitive, so "hindi" and "Hindi" both select hindi.
            If objCVdefaultLanguage.ToUpper() = "HINDI" Then
                objCVTargetLanguage = translatorLib.translator.Language.hindi
            End If
            If objCVdefaultLanguage.ToUpper() = "CHINESE" Then
                objCVTargetLanguage = translatorLib.translator.Language.chinese
            End If
            If objCVdefaultLanguage.ToUpper() = "ESPANOL" Then
                objCVTargetLanguage = translatorLib.translator.Language.espanol
            End If
            If objCVdefaultLanguage.ToUpper() = "JAPANESE" Then
                objCVTargetLanguage = translatorLib.translator.Language.japanese
            End If
            If objCVdefaultLanguage.ToUpper() = "RUSSIAN" Then
                objCVTargetLanguage = translatorLib.translator.Language.russian
            End If
        End If
    End Sub

    Public Function getTranslatedString(ByVal inputString As String) As String
        If Not objCVisMultiLingualApplicable = "No" Then
            ' Each call crosses the remoting proxy, so a failure in the remote object reaches the
            ' caller here.
            Return objCVTranslator.getTranslatedString(inputString, objCVTargetLanguage)
        Else
            Return inputString
        End If
    End Function
    'Static translation function
    Public Function getStaticTranslatedString(ByVal inputString As String) As String

        If Not objCVisMultiLingualApplicable = "No" Then
            ' A target language other than the five listed, including 0, keeps en-US.
            Dim objCVCulture As String
            objCVCulture = "en-US"
            If objCVTargetLanguage = translatorLib.translator.Language.chinese Then
                objCVCulture = "zh-CN"
            End If
            If objCVTargetLanguage = translatorLib.translator.Language.hindi Then
                objCVCulture = "hi-In"
            End If
            If objCVTargetLanguage = translatorLib.translator.Language.espanol Then
                objCVCulture = "es-AR"
            End If
            If objCVTargetLanguage = translatorLib.translator.Language.japanese Then
                objCVCulture = "ja-JP"
            End If
            If objCVTargetLanguage = translatorLib.translator.Language.russian Then
                objCVCulture = "ru-MD"
            End If

            ' If the culture cannot be created, the thread falls back to en-US and the lookup
            ' still runs.
            Try
                Dim objCVStringgCulture As New Globalization.CultureInfo(objCVCulture)
                System.Threading.Thread.CurrentThread.CurrentCulture = objCVStringgCulture
                System.Threading.Thread.CurrentThread.CurrentUICulture = objCVStringgCulture
            Catch ex As Exception
                Dim objCVStringgCulture As New Globalization.CultureInfo("en-US")
                System.Threading.Thread.CurrentThread.CurrentCulture = objCVStringgCulture
                System.Threading.Thread.CurrentThread.CurrentUICulture = objCVStringgCulture
            End Try

            Try
                ' GetString looks up the text itself as the resource key for CurrentUICulture.
                ' A key with no entry gives Nothing, and the input is returned instead.
                Dim objCVResult As String = objCVResourceManager.GetString(inputString)
                If objCVResult Is Nothing Then
                    Return inputString
                End If
                Return objCVResult
            Catch ex As Exception
                ' Any lookup failure, such as a missing resource set, returns the untranslated
                ' input rather than failing.
                Return inputString
            End Try

        Else
            Return inputString
        End If
    End Function


End Class
