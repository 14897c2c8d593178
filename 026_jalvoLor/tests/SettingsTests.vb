Imports System.IO
Imports TinINI
Imports Xunit
Imports jalvoLor

' The browser's settings in the local INI, through 004's clsINI as the add-in joins it.
Public Class SettingsTests
    Implements IDisposable

    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "jalvoLor.Tests-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(dir)
        modDeklaration.strBrowserLokalINIPath = Path.Combine(dir, "ProjektBoxLokal.ini")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub EmptyLanguageIsStoredAsGermanAndPicksTheGermanCfg()
        modSprache.subSpracheBestimmen()
        Assert.Equal("deutsch", modDeklaration.strSprache)
        Assert.Equal("deutsch", New clsINI().Browser_Programm_Sprache(modDeklaration.strBrowserLokalINIPath))
        Assert.EndsWith("jalvoLor_De.cfg", modDeklaration.strCfgPath)
    End Sub

    <Fact>
    Public Sub StoredLanguageIsKept()
        Dim ini As New clsINI
        ini.Browser_Programm_Sprache(modDeklaration.strBrowserLokalINIPath) = "english"
        modSprache.subSpracheBestimmen()
        Assert.Equal("english", ini.Browser_Programm_Sprache(modDeklaration.strBrowserLokalINIPath))
        Assert.EndsWith("jalvoLor_en.cfg", modDeklaration.strCfgPath)
    End Sub
End Class
