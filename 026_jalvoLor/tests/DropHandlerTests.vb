Imports System.IO
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI
Imports TinINI
Imports Xunit
Imports jalvoLor

' Every test class here sets 026's shared module fields (language, texts, placement flags): one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The browser's drop handlers, called as UIApplication.DoDragDrop calls them (behind the licence check of the start).
Public Class DropHandlerTests
    Private Shared ReadOnly here As String = Path.GetDirectoryName(GetType(DropHandlerTests).Assembly.Location)

    ' Drops the family Pumpe.prb (metadata Pumpe.xml beside it) on a new model in English.
    Private Shared Function DropFamily() As UIDocument
        Dim dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "jalvoLorDrop" & Guid.NewGuid().ToString("N"))).FullName
        File.Copy(Path.Combine(here, "Pumpe.family.xml"), Path.Combine(dir, "Pumpe.prb"))
        File.Copy(Path.Combine(here, "Pumpe.xml"), Path.Combine(dir, "Pumpe.xml"))
        Directory.CreateDirectory(Path.Combine(My.Computer.FileSystem.SpecialDirectories.Temp, "PRB"))
        Dim uidoc As New UIDocument(Document.FromXml("<RevitModel title=""drop""/>"))
        strSprache = "english"
        strDragCommands = "Family"
        strRFAName = Path.Combine(dir, "Pumpe.prb")
        Call New LoadedFamilyDropHandler().Execute(uidoc, strRFAName)
        Return uidoc
    End Function

    ' The user's language in a new local INI; the texts then come from the language files shipped beside jalvoLor.dll.
    Private Shared Sub UseLanguage(language As String)
        strBrowserLokalINIPath = Path.Combine(Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "jalvoLorIni" & Guid.NewGuid().ToString("N"))).FullName, "ProjektBoxLokal.ini")
        Dim ini As New clsINI
        ini.Browser_Programm_Sprache(strBrowserLokalINIPath) = language
        modSprache.subSpracheToolTipDialoge()
    End Sub

    ' Places an instance of the dropped type as Revit's placement does, queues the picks and lets the Idling handler run.
    Private Shared Function PlaceAndIdle(uidoc As UIDocument, ParamArray picks As XYZ()) As FamilyInstance
        Dim placed As FamilyInstance
        Using t As New Transaction(uidoc.Document, "Place")
            t.Start()
            placed = uidoc.Document.Create.NewFamilyInstance(New XYZ(1, 1, 0), New FilteredElementCollector(uidoc.Document).OfClass(GetType(FamilySymbol)).Cast(Of FamilySymbol).Single(), StructuralType.NonStructural)
            t.Commit()
        End Using
        _added_element_ids.Add(placed.Id)
        For Each p In picks
            uidoc.Selection.Picks.Enqueue(New Reference(placed.Id, p))
        Next
        uidoc.Application.RaiseIdling()
        Return placed
    End Function

    ' Pumpe.prb holds the family "Pumpe"; in English it is copied to ...\PRB\Pump.rfa, and Revit names a loaded family
    ' after its file, so the drop finds "Pump".
    <Fact>
    Public Sub FamilyDropLoadsTheTranslatedFamilyRenamesItsTypeAndSetsItsParameters()
        Dim copy = Path.Combine(My.Computer.FileSystem.SpecialDirectories.Temp, "PRB", "Pump.rfa")
        File.Delete(copy)
        Dim doc = DropFamily().Document
        Assert.True(File.Exists(copy))
        Dim symbol = New FilteredElementCollector(doc).OfClass(GetType(FamilySymbol)).Cast(Of FamilySymbol).Single()
        Assert.Equal("Pump", symbol.Family.Name)
        Assert.Equal("Type 1 EN", symbol.Name)
        Assert.Equal("5 kW (en)", symbol.LookupParameter("Leistung").AsString())
        Assert.Equal("Type 1 EN", strFamiliyTyp)
    End Sub

    <Fact>
    Public Sub CentredPlacementMovesThePlacedInstanceToTheMiddleOfTwoPicks()
        UseLanguage("deutsch")
        strFamilyArt = strToolTip6
        Dim placed = PlaceAndIdle(DropFamily(), New XYZ(2, 5, 0), New XYZ(6, 1, 0))

        Assert.True(CType(placed.Location, LocationPoint).Point.IsAlmostEqualTo(New XYZ(4, 3, 0)))
        Assert.Empty(_added_element_ids)
    End Sub

    ' Esc at the first pick: the instance stays where it was placed and the drop's handling ends (its transaction committed).
    <Fact>
    Public Sub CancelledCentredPlacementKeepsThePlacedInstanceAndEndsTheDrop()
        UseLanguage("deutsch")
        strFamilyArt = strToolTip6
        Dim placed = PlaceAndIdle(DropFamily())

        Assert.True(CType(placed.Location, LocationPoint).Point.IsAlmostEqualTo(New XYZ(1, 1, 0)))
        Assert.Empty(_added_element_ids)
        Assert.False(bolFamilyInserting)
    End Sub

    ' A plain button drop clears strFamilyArt (subcmdPrB_Click); the context menu's modes are its headers, the texts
    ' ToolTip 5, 6 and 12. Each language file must hold them, distinct, or "" takes the first mode, Relativ.
    <Theory>
    <InlineData("deutsch", "Relativ", "Nicht gefunden!")>
    <InlineData("francaise", "Relatif", "Introuvable !")>
    <InlineData("italiano", "Relativo", "Non trovato!")>
    <InlineData("english", "Relative", "Not found!")>
    Public Sub PlainButtonDropTakesItsOwnModeInEachLanguage(language As String, relative As String, notFound As String)
        UseLanguage(language)
        Assert.Equal({relative, notFound}, {strToolTip5, strDialog3})
        ' the three modes differ from each other and from a plain drop's ""
        Assert.Equal(4, {strToolTip5, strToolTip6, strToolTip12, ""}.Distinct().Count())

        strFamilyArt = ""
        bolEscape = False
        Dim uidoc = DropFamily()
        Assert.False(bolEscape)
        Dim placed = PlaceAndIdle(uidoc, New XYZ(9, 9, 0))

        Assert.Single(uidoc.Selection.Picks)
        Assert.True(CType(placed.Location, LocationPoint).Point.IsAlmostEqualTo(New XYZ(1, 1, 0)))
        Assert.Empty(_added_element_ids)
    End Sub
    ' Points the switch-group settings at the system folder sys and opens the switch-group model.
    Private Shared Function OpenSwitchGroup(sys As String) As UIDocument
        Directory.CreateDirectory(Path.Combine(My.Computer.FileSystem.SpecialDirectories.Temp, "PRB"))
        strSprache = "deutsch"
        strSGSystemAktuellPath = sys
        dirSGSystemFrame = New DirectoryInfo(Path.Combine(sys, "_Frame"))
        filSGSystemLastInsertXML = New FileInfo(Path.Combine(sys, "Last.xml"))
        Return New UIDocument(Document.FromXml(File.ReadAllText(Path.Combine(here, "SwitchGroup.model.xml"))))
    End Function
    <Fact>
    Public Sub SwitchGroupInsertPlacesTheLayoutsCellsAroundThePlacedSymbol()
        Dim sys = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "jalvoLorSG" & Guid.NewGuid().ToString("N"), "Test")).FullName
        File.Copy(Path.Combine(here, "SwitchGroup.Schalter.family.xml"), Path.Combine(sys, "Schalter.prb"))
        File.WriteAllText(Path.Combine(sys, "Dose.prb"), "")
        File.Copy(Path.Combine(here, "SwitchGroup.layout.xml"), Path.Combine(sys, "Last.xml"))
        Dim uidoc = OpenSwitchGroup(sys)
        Dim anchor = CType(uidoc.Document.GetElement(New ElementId(12)), FamilyInstance)

        Using t As New Transaction(uidoc.Document, "Switch Group")
            t.Start()
            Assert.True(New clsTinDragDropSG().funSGSystemInsert(uidoc, anchor))
            t.Commit()
        End Using

        Dim schalter = New FilteredElementCollector(uidoc.Document).OfClass(GetType(FamilyInstance)).Cast(Of FamilyInstance).Single(Function(i) i.Symbol.Family.Name = "Schalter")
        Assert.True(CType(schalter.Location, LocationPoint).Point.IsAlmostEqualTo(New XYZ(3, 4, 0)))
        Assert.StartsWith("ID_", anchor.LookupParameter("tin_SwitchGroup_ID").AsString())
        Assert.Equal(anchor.LookupParameter("tin_SwitchGroup_ID").AsString(), schalter.LookupParameter("tin_SwitchGroup_ID").AsString())
        Assert.Equal({1, 0}, {anchor.LookupParameter("2DY_Versatzfaktor").AsInteger(), anchor.LookupParameter("3DZ_Niveau_Versatzfaktor").AsInteger()})
        Assert.Equal({2, -1}, {schalter.LookupParameter("2DY_Versatzfaktor").AsInteger(), schalter.LookupParameter("3DZ_Niveau_Versatzfaktor").AsInteger()})
    End Sub
    ' With a frame, each cell row is placed once: rows 1 and 2 get the row offset factors 0 and 1.
    <Fact>
    Public Sub FramedSwitchGroupInsertPlacesEachRowOnce()
        Dim sys = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "jalvoLorSG" & Guid.NewGuid().ToString("N"), "Test")).FullName
        File.Copy(Path.Combine(here, "SwitchGroup.Schalter.family.xml"), Path.Combine(sys, "Schalter.prb"))
        Directory.CreateDirectory(Path.Combine(sys, "_Frame"))
        File.WriteAllText(Path.Combine(sys, "_Frame", "Rahmen.prb"), "")
        File.WriteAllText(Path.Combine(sys, "Last.xml"), File.ReadAllText(Path.Combine(here, "SwitchGroup.layout.xml")).Replace("<Frame>X</Frame>", "<Frame>Rahmen.prb</Frame>").Replace("Dose.prb", "Schalter.prb"))
        Dim uidoc = OpenSwitchGroup(sys)
        Dim anchor = CType(uidoc.Document.GetElement(New ElementId(12)), FamilyInstance)

        ' a row loop that never ends fails at the wait
        Assert.True(Task.Run(Sub()
                                 Using t As New Transaction(uidoc.Document, "Switch Group")
                                     t.Start()
                                     Call New clsTinDragDropSG().funSGSystemInsert(uidoc, anchor)
                                     t.Commit()
                                 End Using
                             End Sub).Wait(20000))

        Dim rows = New FilteredElementCollector(uidoc.Document).OfClass(GetType(FamilyInstance)).Cast(Of FamilyInstance).Where(Function(i) i.Symbol.Family.Name = "Schalter").Select(Function(i) i.LookupParameter("2DY_Offsetfaktor").AsInteger())
        Assert.Equal({0, 1}, rows.OrderBy(Function(r) r))
    End Sub
    <Fact>
    Public Sub ScheduleDropCopiesTheMissingScheduleFromTheDefinitionAndOpensTheCopy()
        Dim uidoc As New UIDocument(Document.FromXml("<RevitModel title=""project""/>"))
        DocDefinition = Document.FromXml("<RevitModel title=""definition""><Element id=""5"" class=""ViewSchedule"" name=""01 Bauteile"" /></RevitModel>")
        rap_Document = uidoc.Document
        arrayTypBauListAlle = {"01 Bauteile"}
        strDragCommands = "B-ALLE"
        Dim console As New StringWriter()
        System.Console.SetOut(console)

        Call New LoadedFamilyDropHandler().Execute(uidoc, Nothing)

        System.Console.SetOut(New StreamWriter(System.Console.OpenStandardOutput()) With {.AutoFlush = True})
        Assert.Single(New FilteredElementCollector(uidoc.Document).OfClass(GetType(ViewSchedule)).Where(Function(v) v.Name = "01 Bauteile"))
        Assert.Contains("[View] change to 01 Bauteile requested", console.ToString())
    End Sub
End Class
