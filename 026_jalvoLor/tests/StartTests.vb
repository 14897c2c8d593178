Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Events
Imports Xunit
Imports jalvoLor

' Start-up and document events that run outside WPF (the licence check itself stays in force and is not passed).
Public Class StartTests
    <Fact>
    Public Sub SharePointSignInIsRefusedAndNothingIsRegistered()
        Dim sp As New clsTinSharePoint
        Assert.False(sp.funSharePointAnmelden())
        Assert.False(sp.funLizenzAbfragen("Autodesk Revit 2020", "20200000_0000(x64)"))
        Assert.False(sp.funLizenzEintragen("Autodesk Revit 2020", "20200000_0000(x64)"))
    End Sub

    <Fact>
    Public Sub AddedElementEndsThePlacementOnce()
        modDeklaration._added_element_ids.Clear()
        modDeklaration.bolEscape = True
        Dim start As New clsStart
        start.application_DocumentChanged(Nothing, New DocumentChangedEventArgs(Nothing, {New ElementId(7)}, {}, {}))
        Assert.False(modDeklaration.bolEscape)
        Assert.Equal({New ElementId(7)}, modDeklaration._added_element_ids)
        modDeklaration._added_element_ids.Clear()
    End Sub
End Class
