Imports System.IO
Imports Autodesk.Revit.DB
Imports Xunit
Imports jalvoLor

' Shared parameters set and read by GUID on a family type (clsTinCommands_, as the drop handlers call it).
Public Class ParameterTests
    Private ReadOnly doc As Document = Document.FromXml(File.ReadAllText(Path.Combine(Path.GetDirectoryName(GetType(ParameterTests).Assembly.Location), "family.xml")))
    Private ReadOnly symbol As FamilySymbol = CType(doc.GetElement(New ElementId(41)), FamilySymbol)

    Private Shared Function P(guid As String, value As String) As clsTinCommands_.SetParameters
        Return New clsTinCommands_.SetParameters With {.GUID = New Guid(guid), .Name = guid, .Value = value}
    End Function

    <Fact>
    Public Sub ValuesAreSetOnTypeAndFamilyAndUnknownGuidsAreReturned()
        Dim list As New List(Of clsTinCommands_.SetParameters) From {
            P("aaaaaaaa-0000-0000-0000-000000000001", "3048"),
            P("aaaaaaaa-0000-0000-0000-000000000002", "Dose links"),
            P("aaaaaaaa-0000-0000-0000-000000000003", "Muster AG"),
            P("aaaaaaaa-0000-0000-0000-000000000009", "x")}
        Dim rest As List(Of clsTinCommands_.SetParameters)
        Using t As New Transaction(doc, "Parameter")
            t.Start()
            rest = clsTinCommands_.funSetParameters(doc, symbol, list)
            t.Commit()
        End Using
        Assert.Equal({"aaaaaaaa-0000-0000-0000-000000000009"}, rest.Select(Function(r) r.Name))
        ' millimetres in, feet stored
        Assert.Equal(10.0, symbol.LookupParameter("Einbauhoehe").AsDouble(), 9)
        Assert.Equal("Dose links", clsTinCommands_.funParameterRead(symbol, New Guid("aaaaaaaa-0000-0000-0000-000000000002")))
        Assert.Equal("Muster AG", symbol.Family.LookupParameter("Hersteller").AsString())
    End Sub

    <Theory>
    <InlineData("JA", 1)>
    <InlineData("true", 1)>
    <InlineData("nein", 0)>
    <InlineData("", 0)>
    Public Sub YesNoWords(word As String, expected As Integer)
        Using t As New Transaction(doc, "Parameter")
            t.Start()
            Assert.True(clsTinCommands_.funSetParameter(doc, symbol.LookupParameter("Sichtbar"), word))
            t.Commit()
        End Using
        Assert.Equal(expected, symbol.LookupParameter("Sichtbar").AsInteger())
    End Sub
End Class
