Imports System.IO
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Xunit
Imports jalvoLor

' The browser's drop handlers, called as UIApplication.DoDragDrop calls them (behind the licence check of the start).
Public Class DropHandlerTests
    Private Shared ReadOnly here As String = Path.GetDirectoryName(GetType(DropHandlerTests).Assembly.Location)

    <Fact>
    Public Sub FamilyDropLoadsTheTranslatedFamilyRenamesItsTypeAndSetsItsParameters()
        Dim dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "jalvoLorDrop" & Guid.NewGuid().ToString("N"))).FullName
        File.Copy(Path.Combine(here, "Pumpe.family.xml"), Path.Combine(dir, "Pumpe.prb"))
        File.Copy(Path.Combine(here, "Pumpe.xml"), Path.Combine(dir, "Pumpe.xml"))
        Directory.CreateDirectory(Path.Combine(My.Computer.FileSystem.SpecialDirectories.Temp, "PRB"))
        Dim doc = Document.FromXml("<RevitModel title=""drop""/>")
        strSprache = "english"
        strDragCommands = "Family"
        strRFAName = Path.Combine(dir, "Pumpe.prb")

        Call New LoadedFamilyDropHandler().Execute(New UIDocument(doc), strRFAName)

        Dim symbol = New FilteredElementCollector(doc).OfClass(GetType(FamilySymbol)).Cast(Of FamilySymbol).Single()
        Assert.Equal("Pump", symbol.Family.Name)
        Assert.Equal("Type 1 EN", symbol.Name)
        Assert.Equal("5 kW (en)", symbol.LookupParameter("Leistung").AsString())
        Assert.Equal("Type 1 EN", strFamiliyTyp)
        Directory.Delete(dir, True)
    End Sub
End Class
