' Loads the localized names and parameters for a family file from an XML file next to it that has
' the same base name. The constructor fills the family name, the family-level parameters and a
' list of types, each with its own parameters, into ClsExportItem records. FindeType and the two
' FindeParameter functions then search those lists one by one. If the XML file is absent, only the
' name taken from the file path is set.
Imports System.IO
Imports System.Xml
Imports jalvoLor.modDeklaration

Public Class ClsFamilyItem
    Public Property FilePath As String    'Pfad zur Family
    Public Property Name As New ClsExportItem() 'Name der Family
    Public Property Typen As New List(Of ClsExportType) 'liste der Typen
    Public Property Parameter As New List(Of ClsExportItem)

    ''' <summary>
    ''' Leaves Typen and Parameter empty and sets only the Name label.
    ''' </summary>
    Public Sub New()
        Name.Name = "Family Name"
    End Sub

    Public Sub New(Dateipfad As String)
        Name.Name = "Family Name"
        ' Sprache defaults to the file name without its extension, so it is kept when there is no
        ' XML or no Name node. For example, "C:\x\Door.rfa" gives "Door".
        Name.Sprache = Path.GetFileNameWithoutExtension(Dateipfad)

        ''XML-Datei laden, wenn vorhanden
        Dim tinXML As New XmlDocument
        Dim Kopf As XmlNode
        Dim xmlListe As XmlNodeList, xmlListe1 As XmlNodeList

        ' The XML path is the directory, strTrennzeichen, the base name and ".xml". So
        ' "C:\x\Door.rfa" gives "C:\x" & strTrennzeichen & "Door.xml".
        Dim XMLpath As String = Path.GetDirectoryName(Dateipfad) & strTrennzeichen & Path.GetFileNameWithoutExtension(Dateipfad) & ".xml"
        If File.Exists(XMLpath) Then
            tinXML.Load(XMLpath)
            Kopf = tinXML.DocumentElement

            ' SelectNodes is relative to the document element, so it matches only direct children
            ' named Family, and only the first of them is read.
            xmlListe = Kopf.SelectNodes("Family")
            Name.Sprache = Path.GetFileNameWithoutExtension(Dateipfad)
            If xmlListe.Count > 0 Then
                If xmlListe(0)("Name") IsNot Nothing Then Name.Sprache = xmlListe(0)("Name").InnerText

                If xmlListe(0)("Name1") IsNot Nothing Then
                    Name.Sprache1 = xmlListe(0)("Name1").InnerText
                End If
                If xmlListe(0)("Name2") IsNot Nothing Then
                    Name.Sprache2 = xmlListe(0)("Name2").InnerText
                End If
                If xmlListe(0)("Name3") IsNot Nothing Then
                    Name.Sprache3 = xmlListe(0)("Name3").InnerText
                End If
            End If

            'Family-Parameter
            xmlListe = Kopf.SelectNodes("Parameter")
            For Each xmlChild As XmlNode In xmlListe
                ' Each Parameter node must have Name, Guid and Value through Value3 children,
                ' because they are read without Nothing checks. The name gets the prefix
                ' "Parameter ", so "Height" becomes "Parameter Height".
                Dim tmpItem As New ClsExportItem With {.Name = "Parameter " & xmlChild("Name").InnerText, .Guid = xmlChild("Guid").InnerText, .Sprache = xmlChild("Value").InnerText, .Sprache1 = xmlChild("Value1").InnerText, .Sprache2 = xmlChild("Value2").InnerText, .Sprache3 = xmlChild("Value3").InnerText}
                Parameter.Add(tmpItem)
            Next


            ' TYPEN
            xmlListe = Kopf.SelectNodes("Typ")

            For Each xmlKopf As XmlNode In xmlListe
                Dim tmp1 As New ClsExportType()
                If xmlKopf("Name") IsNot Nothing Then tmp1.Name.Sprache = xmlKopf("Name").InnerText
                If xmlKopf("Name1") IsNot Nothing Then tmp1.Name.Sprache1 = xmlKopf("Name1").InnerText
                If xmlKopf("Name2") IsNot Nothing Then tmp1.Name.Sprache2 = xmlKopf("Name2").InnerText
                If xmlKopf("Name3") IsNot Nothing Then tmp1.Name.Sprache3 = xmlKopf("Name3").InnerText
                If xmlKopf("ID") IsNot Nothing Then tmp1.Name.Guid = xmlKopf("ID").InnerText
                ' VB treats Nothing as equal to "", so this fallback covers both a missing and an
                ' empty ID. The type's Sprache name then serves as its Guid.
                If tmp1.Name.Guid = "" Then tmp1.Name.Guid = tmp1.Name.Sprache
                'TypenParameter einlesen
                xmlListe1 = xmlKopf.SelectNodes("Parameter")

                For Each xmlChild As XmlNode In xmlListe1
                    ' TypeName reads the Typ's Name child directly, so a Typ that has parameters
                    ' needs a Name node even though it is optional above.
                    Dim tmpItem As New ClsExportItem With {.Name = "Parameter " & xmlChild("Name").InnerText, .Guid = xmlChild("Guid").InnerText, .Sprache = xmlChild("Value").InnerText, .Sprache1 = xmlChild("Value1").InnerText, .Sprache2 = xmlChild("Value2").InnerText, .Sprache3 = xmlChild("Value3").InnerText, .TypeName = xmlKopf("Name").InnerText}
                    tmp1.Parameter.Add(tmpItem)
                Next

                Typen.Add(tmp1)
            Next

        End If
    End Sub
    ''' <summary>
    ''' Matches on Name.Sprache rather than Guid and returns the first hit, or Nothing.
    ''' </summary>
    Public Function FindeType(Name As String) As ClsExportType
        For Each tmp As ClsExportType In Typen
            If tmp.Name.Sprache = Name Then Return tmp
        Next
        Return Nothing

    End Function
    ''' <summary>
    ''' Searches only the family-level parameters by Guid and returns the first match, or Nothing.
    ''' Type parameters are found through ClsExportType.FindeParameter.
    ''' </summary>
    Public Function FindeParameter(Guid As String) As ClsExportItem
        For Each tmp As ClsExportItem In Parameter
            If tmp.Guid = Guid Then Return tmp
        Next
        Return Nothing
    End Function


End Class

''' <summary>
''' One type of the family: its names in Name, and its parameters, each tagged with the type's name
''' in TypeName.
''' </summary>
Public Class ClsExportType
    Public Property Name As New ClsExportItem()
    Public Property Parameter As New List(Of ClsExportItem)
    Public Sub New()
        Name.Name = "Type Name"
    End Sub

    Public Function FindeParameter(Guid As String) As ClsExportItem
        For Each tmp As ClsExportItem In Parameter
            If tmp.Guid = Guid Then Return tmp
        Next
        Return Nothing
    End Function

End Class


''' <summary>
''' In the loader, Sprache through Sprache3 hold a family or type name for name records and the
''' values for parameter records. Kind is not set there.
''' </summary>
Public Class ClsExportItem
    Public Property Kind As String
    Public Property Name As String
    Public Property Sprache As String
    Public Property Sprache1 As String
    Public Property Sprache2 As String
    Public Property Sprache3 As String
    Public Property Guid As String
    Public Property TypeName As String

End Class
