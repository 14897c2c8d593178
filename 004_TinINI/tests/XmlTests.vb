Imports System.IO
Imports System.Xml
Imports TinINI
Imports Xunit

Public Class XmlTests
    Implements IDisposable

    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "TinINI.Tests-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly xmlPath As String
    Private ReadOnly xml As New clsXML

    Public Sub New()
        Directory.CreateDirectory(dir)
        xmlPath = Path.Combine(dir, "browser.xml")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    Private Function RootName() As String
        Dim doc As New XmlDocument
        doc.Load(xmlPath)
        Return doc.DocumentElement.Name
    End Function

    <Fact>
    Public Sub AttributeValueWritesAndReadsBack()
        xml.subXMLAttWertSchreiben(xmlPath, "Attribut", "Farbe", " 7 ")
        Assert.Equal("7", xml.funXMLAttWertLesen(xmlPath, "Attribut", "Farbe"))
        xml.subXMLAttWertSchreiben(xmlPath, "Attribut", "Farbe", "3")
        Assert.Equal("3", xml.funXMLAttWertLesen(xmlPath, "Attribut", "Farbe"))
        Assert.Equal("", xml.funXMLAttWertLesen(xmlPath, "Attribut", "Layer"))
    End Sub

    <Fact>
    Public Sub ElementValueWritesAndReadsBack()
        xml.funXMLWertSchreiben(xmlPath, "Plan", "Name", "EG")
        Assert.Equal("EG", xml.funXMLWertLesen(xmlPath, "Plan", "Name"))
        xml.funXMLWertSchreiben(xmlPath, "Plan", "Nummer", "1")
        xml.funXMLWertSchreiben(xmlPath, "Plan", "Name", "OG")
        Assert.Equal("OG", xml.funXMLWertLesen(xmlPath, "Plan", "Name"))
        Assert.Equal("1", xml.funXMLWertLesen(xmlPath, "Plan", "Nummer"))
        Assert.Equal("", xml.funXMLWertLesen(xmlPath, "Plan", "Index"))
    End Sub

    <Fact>
    Public Sub NewFileRootIsTinRevitOrTinPlan1AndExistingRootStays()
        xml.funXMLWertSchreiben(xmlPath, "Plan", "Name", "EG")
        Assert.Equal("tinRevit", RootName())
        File.Delete(xmlPath)
        xml.funXMLPlanWertSchreiben(xmlPath, "Plan", "Name", "EG")
        Assert.Equal("tinPlan1", RootName())
        xml.funXMLWertSchreiben(xmlPath, "Plan", "Name", "OG")
        Assert.Equal("tinPlan1", RootName())
        Assert.Equal("OG", xml.funXMLWertLesen(xmlPath, "Plan", "Name"))
    End Sub

    <Fact>
    Public Sub MissingFileReadsEmpty()
        Assert.Equal("", xml.funXMLWertLesen(xmlPath, "Plan", "Name"))
        Assert.Equal("", xml.funXMLAttWertLesen(xmlPath, "Attribut", "Farbe"))
    End Sub
End Class
