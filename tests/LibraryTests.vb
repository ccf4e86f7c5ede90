Imports Microsoft.Win32
Imports Xunit
Imports UD = UnifiedDirectory.UnifiedDirectory

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class TextTests
    <Fact>
    Public Sub URLQueryBecomesQuotedSQLFilter()
        Assert.Equal("[Department]='Sales Team' AND [Title]='O''Neil'", UD.ConvertURLQuerytoSQL("?Department=Sales%20Team&Title=O'Neil"))
        Assert.Equal("[a]]b]='1'", UD.ConvertURLQuerytoSQL("a]b=1"))
        Assert.Equal("[Department]='Comptabilité'", UD.ConvertURLQuerytoSQL("?Department=Comptabilit%C3%A9&Title"))
        Assert.Equal("", UD.ConvertURLQuerytoSQL(""))
    End Sub

    <Fact>
    Public Sub SQLValueOrDefault()
        Assert.Equal("-", UD.FormatSQLValue(DBNull.Value))
        Assert.Equal("n/a", UD.FormatSQLValue("", "n/a"))
        Assert.Equal("Sales", UD.FormatSQLValue("Sales"))
        Assert.Equal("2101", UD.FormatSQLValue(2101))
    End Sub

    <Fact>
    Public Sub LoginNameLosesItsDomain()
        Assert.Equal("JSMITH", UD.GetLoginName("CORP\jsmith"))
        Assert.Equal("JSMITH", UD.GetLoginName("jsmith"))
    End Sub

    <Fact>
    Public Sub EncryptThenDecrypt()
        Dim C As New UD.CryptoScan
        Dim E As String = C.Encrypt("secret text")
        Assert.NotEqual("secret text", E)
        Assert.Equal("secret text", New UD.CryptoScan().Decrypt(E))
    End Sub
End Class

Public Class RegistryTests
    Public Const KeyPath As String = "Software\Soldaria\TeamView\UnifiedDirectory"

    ' Mono's registry keeps each open key's own copy: every change is made on a key opened and closed for it.
    Public Shared Sub SetValue(ByVal Name As String, ByVal Value As Object)
        Dim K As RegistryKey = Registry.LocalMachine.CreateSubKey(KeyPath)
        If Value Is Nothing Then K.DeleteValue(Name, False) Else K.SetValue(Name, Value)
        K.Close()
    End Sub

    <Fact>
    Public Sub SettingsComeFromTheRegistry()
        SetValue("StatusServer", "pbx.local")
        SetValue("PBXType", 2)
        Try
            Assert.Equal("pbx.local", New UD.Reg().b.GetValue("StatusServer"))
            Assert.Equal("pbx.local", UD.StatusServer.StatusServer)
            Assert.Equal(UD.StatusServer.PBXTYPES.AVAYA_IPO, UD.StatusServer.PBXType)
            UD.StatusServer.PBXType = UD.StatusServer.PBXTYPES.INNOVAPHONE
            Assert.Equal(UD.StatusServer.PBXTYPES.INNOVAPHONE, UD.StatusServer.PBXType)
            SetValue("PBXType", Nothing)
            Assert.Equal(UD.StatusServer.PBXTYPES.CISCO, UD.StatusServer.PBXType(UD.StatusServer.PBXTYPES.CISCO))
        Finally
            SetValue("StatusServer", Nothing)
        End Try
    End Sub

    ' Mono has no COM: a GetStatus that passes these checks would abort the process.
    <Fact>
    Public Sub StatusNeedsAnExtensionAndAServer()
        SetValue("StatusServer", Nothing)
        Assert.Equal("", UD.StatusServer.StatusServer)
        Assert.Null(UD.StatusServer.GetStatus(Nothing))
        Assert.Null(UD.StatusServer.GetStatus("  "))
        Assert.Null(UD.StatusServer.GetStatus("100"))
    End Sub
End Class
