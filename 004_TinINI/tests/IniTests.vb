Imports System.IO
Imports System.Reflection
Imports TinINI
Imports Xunit

Public Class IniTests
    Implements IDisposable

    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "TinINI.Tests-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly iniPath As String
    Private ReadOnly ini As New clsINI

    Public Sub New()
        Directory.CreateDirectory(dir)
        iniPath = Path.Combine(dir, "browser.ini")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub WrittenValueReadsBack()
        ini.subIniWertSchreiben(iniPath, "Projekt", "Name", "Haus A")
        Assert.Equal("Haus A", ini.funIniWertLesen(iniPath, "Projekt", "Name"))
        Assert.Contains("Name=Haus A", File.ReadAllText(iniPath))
    End Sub

    <Fact>
    Public Sub MissingFileSectionOrKeyReadsEmpty()
        Assert.Equal("", ini.funIniWertLesen(iniPath, "Projekt", "Name"))
        ini.subIniWertSchreiben(iniPath, "Projekt", "Name", "x")
        Assert.Equal("", ini.funIniWertLesen(iniPath, "Projekt", "Nummer"))
        Assert.Equal("", ini.funIniWertLesen(iniPath, "Programm", "Name"))
    End Sub

    <Fact>
    Public Sub InputsAreTrimmedAndOverwriteKeepsOneKey()
        ini.subIniWertSchreiben(iniPath, " Projekt ", " Name ", "  alt  ")
        ini.subIniWertSchreiben(iniPath, "Projekt", "Name", "neu")
        Assert.Equal("neu", ini.funIniWertLesen(" " & iniPath & " ", " Projekt ", "Name "))
        Assert.Equal(1, File.ReadAllLines(iniPath).Count(Function(l) l.StartsWith("Name=")))
    End Sub

    <Fact>
    Public Sub LongValueIsCutTo199Characters()
        ini.subIniWertSchreiben(iniPath, "ProgrammPath", "Projekte", New String("p"c, 250))
        Assert.Equal(New String("p"c, 199), ini.funIniWertLesen(iniPath, "ProgrammPath", "Projekte"))
    End Sub

    <Fact>
    Public Sub NonAsciiKeyAndValueRoundTrip()
        ini.Browser_Projekt_Textgrösse(iniPath) = "Größe"
        Assert.Equal("Größe", ini.funIniWertLesen(iniPath, "Projekt", "Textgrösse"))
    End Sub

    ' Every keyed property reads back what it wrote, so Get and Set address the same section/key.
    <Fact>
    Public Sub EveryKeyedPropertyReadsBackItsOwnWrite()
        Dim props = GetType(clsINI).GetProperties().Where(Function(p) p.GetIndexParameters().Length = 1).ToList()
        Assert.Equal(132, props.Count)
        For Each p As PropertyInfo In props
            p.SetValue(ini, "v-" & p.Name, New Object() {iniPath})
            Assert.Equal("v-" & p.Name, CStr(p.GetValue(ini, New Object() {iniPath})))
        Next
    End Sub
End Class
