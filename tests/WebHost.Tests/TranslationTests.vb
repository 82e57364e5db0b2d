Imports Xunit

' DbUtility.Translator in a request of the example host, through the translator's remoting
' stand-in and the site's Resources.CMC.
<Collection("example host")>
Public Class TranslationTests
    <Fact>
    Public Sub TranslatesToTheTargetLanguageAndReadsStaticTextsFromTheResource()
        ' Application("defaultLanguage") is Hindi; the caller may set another target language.
        Assert.Equal("[hindi] Sum insured" & vbLf & "Premium amount" & vbLf, ExampleHost.GetPage("translate.ashx?text=Sum%20insured&key=Premium"))
        Assert.Equal("[russian] Sum insured" & vbLf & "Premium amount" & vbLf, ExampleHost.GetPage("translate.ashx?text=Sum%20insured&key=Premium&lang=russian"))
    End Sub

    <Fact>
    Public Sub MultilingualOffGivesTheTextUnchanged()
        Assert.Equal("Sum insured" & vbLf & "Premium" & vbLf, ExampleHost.GetPage("translate.ashx?text=Sum%20insured&key=Premium&multilingual=No"))
    End Sub
End Class
