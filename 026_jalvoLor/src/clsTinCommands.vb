' Collects helper routines for a Revit add-in: web file transfer, ribbon tab visibility read from
' an INI file, 2D point projection, debug output of room and space boundaries, conversion of a
' semicolon text file into XML, loading a family with per-language type names and parameter values
' from a companion XML, name translation lookups, and reading or writing element parameters. The
' language-dependent lookups branch on the shared strSprache value ("deutsch", "francaise",
' "italiano", "english") and read XML elements with no suffix or with the suffix 1, 2 or 3.
' Several translate functions store their result in the shared strRFANameTrans as well as
' returning it, so any code reading that variable sees the most recent translation. Family loading
' first calls funFamilyNameTranslate to get the expected family name. It then builds a parameter
' list from the same companion XML and hands it to clsTinCommands_.funSetParameters.
Imports System.Net
Imports System.Text
Imports System.Windows
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Architecture
Imports Autodesk.Revit.UI

Public Class clsTinCommands


    ''' <summary>
    ''' Uses an empty user name and password, no UI, a 3000 ms connection timeout and overwrite
    ''' enabled. Any exception becomes False, so the caller cannot tell a network error from a file
    ''' error.
    ''' </summary>
    Function funWebFileDownload(myLink As String, myFile As String) As Boolean
        Try
            My.Computer.Network.DownloadFile(myLink, myFile, "", "", False, 3000, True)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uploads with a progress UI (showUI True) and a 3000 ms connection timeout. Every exception
    ''' is reduced to False.
    ''' </summary>
    Function funWebFileUpload(myLink As String, myFile As String) As Boolean
        Try
            My.Computer.Network.UploadFile(myFile, myLink, "USER_PLACEHOLDER", "PASSWORD_PLACEHOLDER", True, 3000)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the six TabConfig flags from the INI file at strBrowserLokalINIPath. A flag read as
    ''' False hides its tab and any other result shows it. Hidden keeps the tab's layout space,
    ''' unlike Collapsed. On an exception the message is shown, and tabs already set before the
    ''' failure keep their new visibility.
    ''' </summary>
    Sub subTabOn()
        Dim myINI As New clsINI
        Try

            If myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "AlleOn") = False Then
                mywpfJalvoLor.RibbonTabAlle.Visibility = System.Windows.Visibility.Hidden
            Else
                mywpfJalvoLor.RibbonTabAlle.Visibility = System.Windows.Visibility.Visible
            End If

            If myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "ArOn") = False Then
                mywpfJalvoLor.RibbonTabAr.Visibility = System.Windows.Visibility.Hidden
            Else
                mywpfJalvoLor.RibbonTabAr.Visibility = System.Windows.Visibility.Visible
            End If

            If myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "HzOn") = False Then
                mywpfJalvoLor.RibbonTabHeizung.Visibility = System.Windows.Visibility.Hidden
            Else
                mywpfJalvoLor.RibbonTabHeizung.Visibility = System.Windows.Visibility.Visible
            End If
            If myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "LuOn") = False Then
                mywpfJalvoLor.RibbonTabLuft.Visibility = System.Windows.Visibility.Hidden
            Else
                mywpfJalvoLor.RibbonTabLuft.Visibility = System.Windows.Visibility.Visible
            End If
            If myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "SaOn") = False Then
                mywpfJalvoLor.RibbonTabWasser.Visibility = System.Windows.Visibility.Hidden
            Else
                mywpfJalvoLor.RibbonTabWasser.Visibility = System.Windows.Visibility.Visible
            End If
            If myINI.funIniWertLesen(strBrowserLokalINIPath, "TabConfig", "ElOn") = False Then
                mywpfJalvoLor.RibbonTabElektro.Visibility = System.Windows.Visibility.Hidden
            Else
                mywpfJalvoLor.RibbonTabElektro.Visibility = System.Windows.Visibility.Visible
            End If
            ' These three tabs are fixed and do not depend on the INI: Gas is always hidden, while
            ' RevitFamily and Tool are always shown.
            mywpfJalvoLor.RibbonTabGas.Visibility = System.Windows.Visibility.Hidden
            mywpfJalvoLor.RibbonTabRevitFamily.Visibility = System.Windows.Visibility.Visible
            mywpfJalvoLor.RibbonTabTool.Visibility = System.Windows.Visibility.Visible

        Catch ex As Exception

            MsgBox(ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Returns the point at the given distance from startPoint in the XY direction towards
    ''' endPoint, with Z taken from endPoint. For example, start (0,0), end (3,4) and distance 10
    ''' give cos 0.6 and sin 0.8, so the result is (6,8,end Z). A negative distance goes the
    ''' opposite way. When both points share X and Y, Atan2(0,0) is 0 and the result moves along +X.
    ''' </summary>
    Function funEndPunktausPunktPunktDistance(startPoint As XYZ, endPoint As XYZ, distance As Double) As XYZ

        Dim startX As Double = startPoint.X
        Dim startY As Double = startPoint.Y

        Dim endX As Double = endPoint.X
        Dim endY As Double = endPoint.Y

        ' Berechnet azimutwinkels [rad]
        Dim azimut As Double = Math.Atan2(endY - startY, endX - startX)

        Dim newEndX As Double = startX + distance * Math.Cos(azimut)
        Dim newEndY As Double = startY + distance * Math.Sin(azimut)

        Return New XYZ(newEndX, newEndY, endPoint.Z)
    End Function


    ''' <summary>
    ''' Works like funEndPunktausPunktPunktDistance, but the direction comes from a second pair of
    ''' points and Z comes from startPoint. For example, start (1,1,5), direction points (0,0) to
    ''' (0,2) and distance 3 give an azimuth of pi/2, so the result is (1,4,5).
    ''' </summary>
    Function funEndPunktausPunkundWinkelvonPunktPunktundDistance(startPoint As XYZ, startWinkelPoint As XYZ, endWinkelPoint As XYZ, distance As Double) As XYZ

        Dim startX As Double = startPoint.X
        Dim startY As Double = startPoint.Y

        Dim startWinkelX As Double = startWinkelPoint.X
        Dim startWinkelY As Double = startWinkelPoint.Y

        Dim endWinkelX As Double = endWinkelPoint.X
        Dim endWinkelY As Double = endWinkelPoint.Y

        ' Berechnet Azimutwinkel [rad]
        Dim azimut As Double = Math.Atan2(endWinkelY - startWinkelY, endWinkelX - startWinkelX)

        Dim newEndX As Double = startX + distance * Math.Cos(azimut)
        Dim newEndY As Double = startY + distance * Math.Sin(azimut)

        Return New XYZ(newEndX, newEndY, startPoint.Z)
    End Function


    ''' <summary>
    ''' Gets the boundary loops with default SpatialElementBoundaryOptions and passes the curve of
    ''' every segment, outer loop and voids alike, to DrawCurve. A Nothing result gives a dialog
    ''' naming the room and no further output.
    ''' </summary>
    Private Sub DrawRoomOutline(ByVal room As Room)

        Dim loopSegments As IList(Of IList(Of BoundarySegment)) = room.GetBoundarySegments(New SpatialElementBoundaryOptions())

        If Nothing Is loopSegments Then
            Dim ss As New StringBuilder()
            ss.AppendFormat("The {0} has no boundary to represent.", room.Name)
            TaskDialog.Show("Revit", ss.ToString())
            Exit Sub
        End If

        ' 
        ' Any 'Room' picture could have one or more loop segments bounding it.
        ' If there are no loop segments then there is no 'Room' shape to draw.
        ' If there is one or more loop segment then at least one of those will be the outermost boundary of
        ' the 'Room' and the rest, if present, would be voids.
        ' 

        Dim loops As IList(Of BoundarySegment)

        For Each loops In loopSegments

            Dim seg As BoundarySegment
            For Each seg In loops

                DrawCurve(seg.GetCurve())

            Next
        Next

    End Sub

    ''' <summary>
    ''' Does the same for a Mechanical.Space: it has the same boundary API, so the loop logic is
    ''' identical.
    ''' </summary>
    Private Sub DrawMEPRoomOutline(ByVal room As Autodesk.Revit.DB.Mechanical.Space)

        Dim loopSegments As IList(Of IList(Of BoundarySegment)) = room.GetBoundarySegments(New SpatialElementBoundaryOptions())

        If Nothing Is loopSegments Then
            Dim ss As New StringBuilder()
            ss.AppendFormat("The {0} has no boundary to represent.", room.Name)
            TaskDialog.Show("Revit", ss.ToString())
            Exit Sub
        End If

        ' 
        ' Any 'Room' picture could have one or more loop segments bounding it.
        ' If there are no loop segments then there is no 'Room' shape to draw.
        ' If there is one or more loop segment then at least one of those will be the outermost boundary of
        ' the 'Room' and the rest, if present, would be voids.
        ' 

        Dim loops As IList(Of BoundarySegment)

        For Each loops In loopSegments

            Dim seg As BoundarySegment
            For Each seg In loops

                DrawCurve(seg.GetCurve())

            Next
        Next

    End Sub

    ''' <summary>
    ''' Debugcode just for the DrawRoomOutline 
    ''' </summary>
    ''' <param name="curve"></param>
    Private Sub DrawCurve(ByVal curve As Curve)

        Dim points As List(Of XYZ) = New List(Of XYZ)()

        ' Tessellate returns the curve approximated as a polyline of points.
        points = curve.Tessellate()

        Dim count As Integer = points.Count
        Dim i As Integer = 0

        For i = 0 To count - 2
        Next

        ' doing some debugging here about the arcs
        If TypeOf curve Is Arc Then
            Dim a As Arc = curve
            ' Output appears only for Arc segments. Debug.WriteLine is compiled only into DEBUG
            ' builds. The end parameters are the arc's raw curve parameters at its two ends.
            Debug.WriteLine(String.Format("Arc center {0} radius {1} normal {2} start {3} at {4} end {5} at {6}", PointToString(a.Center), a.Radius, PointToString(a.Normal), PointToString(a.GetEndPoint(0)), a.GetEndParameter(0), PointToString(a.GetEndPoint(1)), a.GetEndParameter(1)))
        End If

    End Sub

    ''' <summary>
    ''' This is just a translation function for displaying stuff, not really any good for production. 
    ''' </summary>
    ''' <param name="p"></param>
    ''' <returns></returns>
    Public Shared Function PointToString(ByVal p As XYZ) As String
        ' Formats each coordinate with two decimals in the current culture. For example,
        ' (1.5,-2,0) becomes "(1.50,-2.00,0.00)".
        Return "(" + p.X.ToString("F2") + "," _
            + p.Y.ToString("F2") + "," _
            + p.Z.ToString("F2") + ")"
    End Function

    'txt-Datei nach XML-Datei translate

    Function funTXTtoXML(strTXTPath As String, strXMLPath As String) As Boolean
        ' Turns every line of the text file into a PA element under a tinRevit root, with one
        ' child P1, P2, and so on per semicolon-separated field. It returns False only when the
        ' text file is absent or the delete step fails. Exceptions thrown while parsing reach the
        ' caller once the Finally block has closed the reader.
        Dim XMLDoc As New Xml.XmlDocument
        Dim XMLRoot As Xml.XmlNode
        Dim xmlListePA As Xml.XmlNodeList
        Dim xmlPX As Xml.XmlNode
        Dim XMLInputFile As IO.StreamReader

        Dim PO As Integer
        Dim SE As Integer
        Dim strSub As String
        Dim strTemp As String
        Dim blnFirst As Boolean
        Dim strInputLine As String

        If Not IO.File.Exists(strTXTPath) Then
            Return False
        End If

        If Not IO.File.Exists(strXMLPath) Then
            Try
                IO.File.Delete(strXMLPath)
            Catch ex As Exception
                MsgBox(ex.Message)
                Return False
            End Try
        End If

        blnFirst = False

        XMLDoc = New Xml.XmlDocument
        ' Erstellung eines Dokumentenkopfes
        XMLDoc.PrependChild(XMLDoc.CreateXmlDeclaration("1.0", "utf-8", "yes"))
        XMLRoot = XMLDoc.CreateElement("tinRevit") ' Das ist der 'Stammknoten'
        XMLDoc.AppendChild(XMLRoot)
        ' Saves the empty root to disk first, because the line loop reloads the document from this
        ' file before handling each line.
        XMLDoc.Save(strXMLPath)

        ' Uses Encoding.Default, the platform default encoding, so the text file must be written
        ' in that encoding.
        XMLInputFile = New IO.StreamReader(strTXTPath, System.Text.Encoding.Default)

        Try
        Do
            strInputLine = XMLInputFile.ReadLine()

            If IsNothing(strInputLine) Then Exit Do

            ' Load the Document
            XMLDoc.Load(strXMLPath)

            ' Get the root element
            XMLRoot = XMLDoc.DocumentElement

            ' Create subelement
            xmlPX = XMLDoc.CreateElement("PA")
            ' The PA element is appended before the semicolon check, so a line without any ';'
            ' still produces an empty PA element.
            XMLRoot.AppendChild(xmlPX)

            xmlListePA = XMLRoot.SelectNodes("PA")

            strInputLine = strInputLine.Trim

            If strInputLine.IndexOf(";") = -1 Then GoTo NextInputLine

            ' The extra ';' terminates the last field, so every field is handled by the same
            ' IndexOf step.
            strInputLine = strInputLine & ";"

            SE = 1

            Do While True

                ' Each field is expected to be wrapped in one character on each side, such as
                ' quotes. For the line "A";"B" the first pass finds PO=3, and Substring(1,2) gives
                ' A" (the leading quote is dropped). The rest of the line becomes "B"; and is
                ' handled the same way on the next pass.
                PO = strInputLine.IndexOf(";")

                If PO = -1 Then Exit Do

                ' TEM = Wert extrahieren
                strTemp = strInputLine.Substring(1, Math.Max(PO - 1, 0)).Trim

                ' Wert aus Gesamtzeile streichen
                strInputLine = strInputLine.Substring(PO + 1, strInputLine.Length - PO - 1)
                strInputLine = strInputLine.Trim

                ' TEM = doppelte Anführungsstriche entfernen
                strSub = strTemp

                PO = strSub.IndexOf(";")

                If PO = -1 Then GoTo UeberDoppeltePuenktchen

                strSub = strSub.Remove(0, 1)

                PO = strSub.IndexOf(";")

                If PO = -1 Then GoTo UeberDoppeltePuenktchen

                strSub = strSub.Remove(PO, strSub.Length - PO)

                ' Element bauen !!!
UeberDoppeltePuenktchen:

                ' Field numbering restarts at P1 for each line because SE is reset per line.
                With xmlPX.AppendChild(XMLDoc.CreateElement("P" & SE))
                    If strSub.Length > 0 Then
                        ' Removing the last character drops the closing wrapper character, so A"
                        ' becomes A. An empty field (";;") yields Substring(1,0), which is empty,
                        ' so its P element gets empty text.
                        .InnerText = strSub.Remove(strSub.Length - 1)
                    Else
                        .InnerText = ""
                    End If
                End With

                SE = SE + 1

            Loop

NextInputLine:

            ' Saving after every line keeps the file in step with the reload at the top of the
            ' loop.
            XMLDoc.Save(strXMLPath)

        Loop

        XMLDoc.Save(strXMLPath)

        Finally
            ' Closes the reader even when parsing throws, so the text file is not left locked.
            XMLInputFile.Close()
        End Try

        Try
            ' Deletes the source text file after a successful conversion. If the delete fails,
            ' that is ignored and True is still returned.
            If IO.File.Exists(strTXTPath) Then Kill(strTXTPath)
        Catch
            ' egal
        End Try

        Return True
    End Function


    ''' <summary>
    ''' Returns the FamilySymbol whose family name equals the translated name, or Nothing. A .prb
    ''' file is first copied to Temp\PRB as an .rfa named after the translated name. The file is
    ''' loaded inside one transaction. Only when LoadFamily reports success are the symbols of that
    ''' family renamed and given parameter values from the companion XML.
    ''' </summary>
    Function funFamilyAndTypeTransInstert(uidoc As UIDocument, strFamilieNamePath As String) As FamilySymbol
        Dim doc As Autodesk.Revit.DB.Document = uidoc.Document
        Dim collector As FilteredElementCollector = New FilteredElementCollector(doc)
        Dim familySymbolReturn As FamilySymbol = Nothing

        Dim XMLDoc As New Xml.XmlDocument
        Dim XMLRoot As Xml.XmlNode
        Dim xmlListeTyp As Xml.XmlNodeList
        Dim xmlListePAR As Xml.XmlNodeList
        Dim xmlListeTYPEINZELPara As Xml.XmlNodeList = Nothing

        Dim ParaNam As String
        Dim ParaVal As String
        Dim strRFAName0 As String

        strRFAName0 = strFamilieNamePath
        ' Goes through the shared myclsTinCommands instance. The call also sets the shared
        ' strRFANameTrans, which the collector checks below rely on. Because
        ' funFamilyNameTranslate falls back to the file name, an empty result means the file name
        ' itself is empty.
        strRFANameTrans = myclsTinCommands.funFamilyNameTranslate(strFamilieNamePath)

        If strRFANameTrans = "" Then
            Return Nothing
        End If

        Try
            If IO.Path.GetExtension(strFamilieNamePath) = ".prb" Then
                ' Revit names a loaded family after its file, so naming the copy with the
                ' translated name makes the loaded family's name match strRFANameTrans. The
                ' Temp\PRB folder must already exist; otherwise File.Copy throws and the function
                ' returns Nothing after a message.
                IO.File.Copy(strFamilieNamePath, My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\" & IO.Path.GetFileNameWithoutExtension(strRFANameTrans) & ".rfa", True)
                strRFAName0 = My.Computer.FileSystem.SpecialDirectories.Temp & "\PRB\" & IO.Path.GetFileNameWithoutExtension(strRFANameTrans) & ".rfa"
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing
        End Try

        Dim t As New Transaction(uidoc.Document)

        ' A failure to start the transaction is ignored, and both commits below are wrapped in Try
        ' blocks as well.
        Try
            t.Start("FamilyInsertTemp" & strRFANameTrans)
        Catch
        End Try

        Dim myFamily As Family = Nothing

        ' German and any unrecognised language use the unsuffixed Name/Value elements.
        ParaNam = "Name"
        ParaVal = "Value"

        If strSprache = "francaise" Then
            ParaNam = "Name1"
            ParaVal = "Value1"
        End If

        If strSprache = "italiano" Then
            ParaNam = "Name2"
            ParaVal = "Value2"
        End If

        If strSprache = "english" Then
            ParaNam = "Name3"
            ParaVal = "Value3"
        End If

        ' LoadFamily returns False when the family is not loaded, for example when it already
        ' exists in the project. In that case no renaming or parameter setting happens, and only
        ' the lookup at the end runs.
        If uidoc.Document.LoadFamily(strRFAName0, myFamily) Then

            collector.OfClass(GetType(FamilySymbol))

            For Each elem As FamilySymbol In collector
                If elem.Family.Name = strRFANameTrans Then
                    Try
                        ' The companion XML sits next to the original file, not the temp copy, and
                        ' has the same base name with the .xml extension.
                        Dim strOrdner As String = IO.Path.GetDirectoryName(strFamilieNamePath) & strTrennzeichen & IO.Path.GetFileNameWithoutExtension(strFamilieNamePath) & ".xml"
                        If IO.File.Exists(strOrdner) Then
                            XMLDoc.Load(strOrdner)
                            XMLRoot = XMLDoc.DocumentElement
                            xmlListeTyp = XMLRoot.SelectNodes("Typ")
                            xmlListePAR = XMLRoot.SelectNodes("Parameter")

                            ' The list is rebuilt for each matching symbol. Family-wide Parameter
                            ' nodes are added first and the parameters of the matching Typ after
                            ' them. The shared variable is then replaced by whatever
                            ' funSetParameters returns.
                            lstParametersNotFound = New List(Of clsTinCommands_.SetParameters)

                            ' Zunächst alle Allgemeinen Parameter der Familie setzen
                            For j = 0 To xmlListePAR.Count - 1
                                ' Each Parameter node needs a Guid, a Name and the language value
                                ' child. If one is missing or the GUID is malformed, the outer
                                ' Catch fires and this symbol gets no parameters at all.
                                lstParametersNotFound.Add(New clsTinCommands_.SetParameters With {.GUID = New System.Guid(xmlListePAR(j).Item("Guid").InnerText), .Name = xmlListePAR(j).Item("Name").InnerText, .Value = xmlListePAR(j).Item(ParaVal).InnerText})
                            Next

                            ' Jetzt Familientypen und deren parameter setzen
                            For i = 0 To xmlListeTyp.Count - 1
                                If xmlListeTyp(i).Item("ID") Is Nothing Then
                                    ' A Typ without an ID gets one copied from its Name, and the
                                    ' XML is saved back. Matching by ID keeps working after the
                                    ' symbol has been renamed to a language-specific name at the
                                    ' rename step below.
                                    xmlListeTyp(i).PrependChild(XMLDoc.CreateElement("ID")).InnerText = xmlListeTyp(i).Item("Name").InnerText
                                    XMLDoc.Save(strOrdner)
                                End If

                                ' auf richtiges Typ suchen
                                If elem.Name = xmlListeTyp(i).Item("ID").InnerText Then
                                    xmlListeTYPEINZELPara = xmlListeTyp(i).SelectNodes("Parameter")

                                    ' Familietyp umbenennen
                                    Try
                                        ' A type is renamed only when the language name is
                                        ' non-empty. Any exception from renaming is ignored.
                                        If Not xmlListeTyp(i).Item(ParaNam).InnerText = "" Then
                                            elem.Name = xmlListeTyp(i).Item(ParaNam).InnerText
                                        End If
                                    Catch

                                    End Try

                                    ' Type-level parameters are wrapped one by one, so a single
                                    ' bad node is skipped without losing the rest.
                                    For j = 0 To xmlListeTYPEINZELPara.Count - 1
                                        Try
                                            lstParametersNotFound.Add(New clsTinCommands_.SetParameters With {.GUID = New System.Guid(xmlListeTYPEINZELPara(j).Item("Guid").InnerText), .Name = xmlListeTYPEINZELPara(j).Item("Name").InnerText, .Value = xmlListeTYPEINZELPara(j).Item(ParaVal).InnerText})
                                        Catch ex As Exception
                                        End Try

                                    Next

                                End If
                            Next

                            ' -------- Parameter übergeben ----------------------------------------------------------
                            lstParametersNotFound = clsTinCommands_.funSetParameters(uidoc.Document, elem, lstParametersNotFound)


                        End If
                    Catch

                    End Try

                End If
            Next

            Try
                t.Commit()
            Catch ex As Exception
            End Try

        Else
            Try
                t.Commit()
            Catch ex As Exception
            End Try

        End If

        ' This second pass runs whether or not LoadFamily succeeded. It returns the first symbol
        ' of the family with the translated name, or Nothing when there is none.
        collector.OfClass(GetType(FamilySymbol))

        For Each elem As FamilySymbol In collector
            If elem.FamilyName = strRFANameTrans Then
                familySymbolReturn = elem
                Exit For

            End If

        Next

        Return familySymbolReturn

    End Function

    ''' <summary>
    ''' Clears the shared strRFANameTrans, then reads the language-specific Family name from the
    ''' companion XML. The language name is read only when the unsuffixed Name is non-empty. Errors
    ''' are swallowed. If there is no XML, the names are empty or strSprache is unknown, the file
    ''' name without its extension is used. For example, C:\Lib\Pumpe.rfa with no XML gives "Pumpe".
    ''' </summary>
    Function funFamilyNameTranslate(strFamilieNamePath As String) As String

        Dim myClsXml As New clsXML
        Dim strOrdner As String
        strRFANameTrans = ""

        Try
            strOrdner = IO.Path.GetDirectoryName(strFamilieNamePath) & strTrennzeichen & IO.Path.GetFileNameWithoutExtension(strFamilieNamePath) & ".xml"
            If IO.File.Exists(strOrdner) Then
                If myClsXml.funXMLWertLesen(strOrdner, "Family", "Name") <> "" Then
                    Select Case strSprache
                        Case "deutsch"
                            strRFANameTrans = myClsXml.funXMLWertLesen(strOrdner, "Family", "Name")
                        Case "francaise"
                            strRFANameTrans = myClsXml.funXMLWertLesen(strOrdner, "Family", "Name1")
                        Case "italiano"
                            strRFANameTrans = myClsXml.funXMLWertLesen(strOrdner, "Family", "Name2")
                        Case "english"
                            strRFANameTrans = myClsXml.funXMLWertLesen(strOrdner, "Family", "Name3")
                    End Select
                End If
            End If
        Catch
            ' nichts zu tun
        End Try

        If strRFANameTrans = "" Then strRFANameTrans = IO.Path.GetFileNameWithoutExtension(strFamilieNamePath)
        Return strRFANameTrans

    End Function


    ''' <summary>
    ''' Returns the family-wide parameters plus, when Typ is given, the parameters of the first Typ
    ''' whose language-specific name equals Typ. Here types are matched by name, not by ID. Any
    ''' exception, such as a missing XML file, ends the work silently and returns the items
    ''' collected up to that point.
    ''' </summary>
    Function funFamilyParameters(strFamilieNamePath As String, Optional Typ As String = "") As List(Of clsTinCommands_.SetParameters)

        Dim myClsXml As New clsXML

        ' Assigning to the function name creates the result list that the Add calls below fill.
        funFamilyParameters = New List(Of clsTinCommands_.SetParameters)

        Try
            Dim strOrdner As String = IO.Path.GetDirectoryName(strFamilieNamePath) & strTrennzeichen & IO.Path.GetFileNameWithoutExtension(strFamilieNamePath) & ".xml"

            ' ------------- Parameterliste erstellen -------------------------------------------------------------------------------------------------------------
            Dim ParaNam As String = "Name"
            Dim ParaVal As String = "Value"


            If strSprache = "francaise" Then
                ParaNam = "Name1"
                ParaVal = "Value1"
            End If

            If strSprache = "italiano" Then
                ParaNam = "Name2"
                ParaVal = "Value2"
            End If

            If strSprache = "english" Then
                ParaNam = "Name3"
                ParaVal = "Value3"
            End If

            Dim XMLDoc As New Xml.XmlDocument
            Dim XMLRoot As Xml.XmlNode
            Dim xmlListeTyp As Xml.XmlNodeList
            Dim xmlListePAR As Xml.XmlNodeList = Nothing

            XMLDoc.Load(strOrdner)
            XMLRoot = XMLDoc.DocumentElement
            xmlListePAR = XMLRoot.SelectNodes("Parameter")

            For j = 0 To xmlListePAR.Count - 1
                funFamilyParameters.Add(New clsTinCommands_.SetParameters With {.GUID = New System.Guid(xmlListePAR(j).Item("Guid").InnerText), .Name = xmlListePAR(j).Item("Name").InnerText, .Value = xmlListePAR(j).Item(ParaVal).InnerText})
            Next

            If Typ <> "" Then
                xmlListeTyp = XMLRoot.SelectNodes("Typ")

                For i = 0 To xmlListeTyp.Count - 1
                    ' auf richtiges Typ suchen
                    If Typ = xmlListeTyp(i).Item(ParaNam).InnerText Then
                        ' Parameter einlesen  
                        xmlListePAR = xmlListeTyp(i).SelectNodes("Parameter")
                        For j = 0 To xmlListePAR.Count - 1
                            funFamilyParameters.Add(New clsTinCommands_.SetParameters With {.GUID = New System.Guid(xmlListePAR(j).Item("Guid").InnerText), .Name = xmlListePAR(j).Item("Name").InnerText, .Value = xmlListePAR(j).Item(ParaVal).InnerText})
                        Next
                        Exit For
                    End If
                Next
            End If
        Catch
            'nichts
        End Try
        Return funFamilyParameters
    End Function

    ''' <summary>
    ''' Uses the same scheme as funFamilyNameTranslate, but reads the Folder element of gruppe.xml
    ''' inside the given folder. The fallback is the last path segment, so D:\Lib\Heizung gives
    ''' "Heizung", while a path ending in a separator gives "".
    ''' </summary>
    Function funGruppenNameTranslate(strGruppenNamePath As String) As String

        Dim myClsXml As New clsXML
        Dim strOrdner As String
        strRFANameTrans = ""

        Try
            strOrdner = strGruppenNamePath & strTrennzeichen & "gruppe.xml"
            If IO.File.Exists(strOrdner) Then
                If myClsXml.funXMLWertLesen(strOrdner, "Folder", "Name") <> "" Then
                    Select Case strSprache
                        Case "deutsch"
                            strRFANameTrans = myClsXml.funXMLWertLesen(strOrdner, "Folder", "Name")
                        Case "francaise"
                            strRFANameTrans = myClsXml.funXMLWertLesen(strOrdner, "Folder", "Name1")
                        Case "italiano"
                            strRFANameTrans = myClsXml.funXMLWertLesen(strOrdner, "Folder", "Name2")
                        Case "english"
                            strRFANameTrans = myClsXml.funXMLWertLesen(strOrdner, "Folder", "Name3")
                    End Select
                End If
            End If
        Catch
            ' nichts zu tun
        End Try

        If strRFANameTrans = "" Then strRFANameTrans = IO.Path.GetFileName(strGruppenNamePath)
        Return strRFANameTrans

    End Function

    ''' <summary>
    ''' Works like funGruppenNameTranslate, and also stores the unsuffixed German Folder name in the
    ''' shared strVerzeichnisNameOriginalTrans. That value stays empty when there is no gruppe.xml
    ''' or its Name is empty.
    ''' </summary>
    Function funVerzeichnisNameTranslate(strGruppenNamePath As String) As String
        Dim myClsXml As New clsXML
        Dim strOrdner As String
        strRFANameTrans = ""
        strVerzeichnisNameOriginalTrans = ""

        Try
            strOrdner = strGruppenNamePath & strTrennzeichen & "gruppe.xml"
            If IO.File.Exists(strOrdner) Then
                If myClsXml.funXMLWertLesen(strOrdner, "Folder", "Name") <> "" Then
                    strVerzeichnisNameOriginalTrans = myClsXml.funXMLWertLesen(strOrdner, "Folder", "Name")
                    Select Case strSprache
                        Case "deutsch"
                            strRFANameTrans = myClsXml.funXMLWertLesen(strOrdner, "Folder", "Name")
                        Case "francaise"
                            strRFANameTrans = myClsXml.funXMLWertLesen(strOrdner, "Folder", "Name1")
                        Case "italiano"
                            strRFANameTrans = myClsXml.funXMLWertLesen(strOrdner, "Folder", "Name2")
                        Case "english"
                            strRFANameTrans = myClsXml.funXMLWertLesen(strOrdner, "Folder", "Name3")
                    End Select
                End If
            End If
        Catch
            ' nichts zu tun
        End Try

        If strRFANameTrans = "" Then strRFANameTrans = IO.Path.GetFileName(strGruppenNamePath)
        Return strRFANameTrans
    End Function

    ''' <summary>
    ''' Does a reverse lookup. It scans every .xml file below strSGSystemAktuellPath recursively and
    ''' returns the base file name of the first one whose language-specific Family name equals
    ''' strFamName. The result is "" when nothing matches or strSprache is unknown. A missing
    ''' directory throws to the caller.
    ''' </summary>
    Function funGetSGPRGNameTranslate(strFamName As String) As String

        Dim myClsXml As New clsXML
        Dim strFamNamTrans As String
        Dim dirInfo = New IO.DirectoryInfo(strSGSystemAktuellPath)

        For Each file As IO.FileInfo In dirInfo.GetFiles("*.xml", IO.SearchOption.AllDirectories)
            Select Case strSprache
                Case "deutsch"
                    strFamNamTrans = myClsXml.funXMLWertLesen(file.FullName, "Family", "Name")
                    If strFamName = strFamNamTrans Then
                        Return IO.Path.GetFileNameWithoutExtension(file.Name)
                    End If
                Case "francaise"
                    strFamNamTrans = myClsXml.funXMLWertLesen(file.FullName, "Family", "Name1")
                    If strFamName = strFamNamTrans Then
                        Return IO.Path.GetFileNameWithoutExtension(file.Name)
                    End If
                Case "italiano"
                    strFamNamTrans = myClsXml.funXMLWertLesen(file.FullName, "Family", "Name2")
                    If strFamName = strFamNamTrans Then
                        Return IO.Path.GetFileNameWithoutExtension(file.Name)
                    End If
                Case "english"
                    strFamNamTrans = myClsXml.funXMLWertLesen(file.FullName, "Family", "Name3")
                    If strFamName = strFamNamTrans Then
                        Return IO.Path.GetFileNameWithoutExtension(file.Name)
                    End If
            End Select

        Next

        Return ""

    End Function

    ''' <summary>
    ''' Maps a path whose last segment is a translated folder name back to the real folder name. For
    ''' example, with English selected, D:\Lib\Heating matches a sibling folder Heizung whose
    ''' gruppe.xml has Name3 "Heating", so "Heizung" is returned. The local strRFANameTrans hides
    ''' the shared variable, which stays unchanged. The comparison is case-sensitive and assumes
    ''' strTrennzeichen is the separator used in the given path.
    ''' </summary>
    Function funVerzeichnisNameOriginalTranslate(strGruppenNamePath As String) As String
        Dim myClsXml As New clsXML
        Dim dirInfo = New IO.DirectoryInfo(IO.Path.GetDirectoryName(strGruppenNamePath))
        Dim subdirInfo As IO.DirectoryInfo

        Dim strOrdner As String
        Dim strRFANameTrans As String

        For Each subdirInfo In dirInfo.GetDirectories
            strOrdner = subdirInfo.FullName & strTrennzeichen & "gruppe.xml"
            strRFANameTrans = ""

            If IO.File.Exists(strOrdner) Then
                Select Case strSprache
                    Case "deutsch"
                        strRFANameTrans = myClsXml.funXMLWertLesen(strOrdner, "Folder", "Name")
                    Case "francaise"
                        strRFANameTrans = myClsXml.funXMLWertLesen(strOrdner, "Folder", "Name1")
                    Case "italiano"
                        strRFANameTrans = myClsXml.funXMLWertLesen(strOrdner, "Folder", "Name2")
                    Case "english"
                        strRFANameTrans = myClsXml.funXMLWertLesen(strOrdner, "Folder", "Name3")
                End Select

                If strGruppenNamePath = IO.Path.GetDirectoryName(strGruppenNamePath) & strTrennzeichen & strRFANameTrans Then
                    Return subdirInfo.Name
                End If
            End If
        Next
        Return ""
    End Function


    ''' <summary>
    ''' Looks up the built-in parameter late-bound on an Object and returns "" when the lookup
    ''' throws or finds nothing. Doubles come back either as the unit-formatted display string
    ''' (useValue True) or as the raw internal value. An ElementId comes back as the referenced
    ''' element's name, for example a level's, or "" when the id does not resolve.
    ''' </summary>
    Function funGetBuiltInParameter(ByVal activeDoc As Document, ByVal myElement As Object, ByVal paraEnum As BuiltInParameter, ByVal useValue As Boolean) As String
        Dim strTemp As String = Nothing
        Dim myPara As Parameter = Nothing

        Try
            myPara = myElement.Parameter(paraEnum)
        Catch ex As Exception
            Return ""
        End Try

        If myPara Is Nothing Then Return ""

        Select Case myPara.StorageType
            Case StorageType.Integer
                strTemp = myPara.AsInteger.ToString
            Case StorageType.String
                strTemp = myPara.AsString
            Case StorageType.Double
                If useValue = True Then
                    strTemp = myPara.AsValueString
                Else
                    strTemp = myPara.AsDouble.ToString
                End If
            Case StorageType.ElementId
                Dim m_Levelparameterid As ElementId = myPara.AsElementId
                Dim m_Level As Element = activeDoc.GetElement(m_Levelparameterid)
                If m_Level Is Nothing Then
                    strTemp = ""
                Else
                    strTemp = m_Level.Name
                End If
            Case Else
                strTemp = myPara.AsString
        End Select
        Return strTemp
    End Function

    ''' <summary>
    ''' Takes the first shared parameter whose name matches case-insensitively and returns its
    ''' display text. Integers use AsValueString, so they appear as formatted text. Every failure,
    ''' and a Nothing result, becomes "".
    ''' </summary>
    Function funShareParameterReadName(ByVal activeDoc As Document, ByVal myElement As Element, ByVal strParameterName As String) As String
        Dim myPara As Parameter = Nothing
        Dim strTemp As String = ""

        Try

            For Each m_Parameter As Parameter In myElement.Parameters
                If m_Parameter.IsShared = True Then
                    If m_Parameter.Definition.Name.ToLower = strParameterName.ToLower Then
                        myPara = m_Parameter
                        Exit For
                    End If
                End If
            Next

            If Not myPara Is Nothing Then
                Try
                    Select Case myPara.StorageType
                        Case StorageType.Double
                            strTemp = myPara.AsValueString
                        Case StorageType.String
                            strTemp = myPara.AsString
                        Case StorageType.Integer
                            strTemp = myPara.AsValueString
                        Case Else
                            strTemp = myPara.AsString
                    End Select
                Catch
                End Try
            End If
        Catch
        End Try

        If strTemp Is Nothing Then
            strTemp = ""
        End If

        Return strTemp
    End Function

    ''' <summary>
    ''' Opens its own transaction, so Start fails when another transaction is already open on the
    ''' document; that exception is caught and False is returned. A malformed strGuid, however,
    ''' throws before the Try and reaches the caller.
    ''' </summary>
    Function funShareParameterWriteGuId(ByVal activeDoc As Document, ByVal myElement As Element, ByVal strGuid As String, ByVal Value As String) As Boolean
        Dim myPara As Parameter = Nothing
        Dim ok As Boolean = False
        Dim m_ids As Guid = New Guid(strGuid)

        Try

            For Each m_Parameter As Parameter In myElement.Parameters
                If m_Parameter.IsShared = True Then
                    If m_Parameter.GUID = m_ids Then
                        myPara = m_Parameter
                        Exit For
                    End If
                End If
            Next

            If Not myPara Is Nothing Then
                Using trans As Transaction = New Transaction(activeDoc, "Write Parameter")
                    trans.Start()
                    Try
                        If myPara.IsReadOnly = False Then
                            Select Case myPara.StorageType
                                Case StorageType.Double
                                    ' An empty value becomes "0". SetValueString parses the text
                                    ' in the parameter's display units.
                                    If Value = "" Then Value = "0"
                                    myPara.SetValueString(Value)
                                Case StorageType.String
                                    myPara.Set(Value)
                                Case Else
                                    myPara.Set(Value)
                            End Select
                            ' ok becomes True once the set call returns without throwing. A
                            ' read-only parameter leaves ok False, and the transaction is still
                            ' committed without changes.
                            ok = True
                        End If
                    Catch
                    End Try
                    trans.Commit()
                End Using
            End If

        Catch
        End Try
        Return ok
    End Function

End Class
