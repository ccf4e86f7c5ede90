Imports System.IO
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.SessionState
Imports Xunit
Imports UD = UnifiedDirectory.UnifiedDirectory

' Each test runs inside an HttpContext made in this process over example/'s files.
Public Class WebTests
    Public Sub New()
        AppDomain.CurrentDomain.SetData(".appPath", Path.Combine(Root, "example") & "/")
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        Dim C As New HttpContext(New SimpleWorkerRequest("", "", New StringWriter))
        SessionStateUtility.AddHttpSessionStateToContext(C, New HttpSessionStateContainer("test", New SessionStateItemCollection,
            New HttpStaticObjectsCollection, 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        HttpContext.Current = C
    End Sub

    <Fact>
    Public Sub ColorsComeFromTheIniIntoTheSession()
        UD.Colors.BuildColors()
        Dim S As HttpSessionState = HttpContext.Current.Session
        Assert.Equal({"#FFFFFF", "#1F4E79", "#F4F8FB", "#1A1A1A", "#9DB9D3", "#143A5C"},
                     {S("FontHeadColor"), S("BackHeadColor"), S("BackColor"), S("FontColor"), S("BorderColor"), S("BorderHeadColor")})
    End Sub

    <Fact>
    Public Sub LogGetsALineOnlyWhenEnabled()
        Dim Folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString) & "/"
        Directory.CreateDirectory(Folder)
        RegistryTests.SetValue("LogPath", Folder)
        Try
            RegistryTests.SetValue("LogEnabled", 1)
            Call New UD.Log().Logmessage("first request")
            RegistryTests.SetValue("LogEnabled", 0)
            Call New UD.Log().Logmessage("second request")
            Dim Lines As String() = File.ReadAllLines(Folder & "127.0.0.1_Phonebook.log")
            Assert.Single(Lines)
            Assert.Contains("first request", Lines(0))
        Finally
            RegistryTests.SetValue("LogEnabled", Nothing)
            RegistryTests.SetValue("LogPath", Nothing)
            Directory.Delete(Folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub LanguageComesFromSystemConfigAndItsIni()
        Dim S As New UD.SQL(ConnectionString)
        S("UD_WEBPB_LANGUAGE") = "en-US"
        Dim L As New UD.Language(ConnectionString, "xx-XX")
        Assert.Equal("Job title", L.FindText("[Phonebook]", "Title", "Title"))
        Assert.Equal("Fax", L.FindText("[Phonebook]", "Fax", "Fax"))
        Dim French As String = Path.Combine(Root, "example/Languages/fr-FR.ini")
        File.WriteAllText(French, "[Phonebook]" & vbLf & "Title=Fonction" & vbLf)
        Try
            S("UD_WEBPB_LANGUAGE") = "fr-FR"
            Assert.Equal("Fonction", New UD.Language(ConnectionString).FindText("[Phonebook]", "Title", "Title"))
        Finally
            File.Delete(French)
        End Try
    End Sub
End Class
