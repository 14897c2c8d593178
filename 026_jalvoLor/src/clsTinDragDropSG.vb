''' <summary>
''' Handles drops from a Revit drop handler by branching on the shared command string
''' strDragCommands. "SGInsert" makes sure the families named in the last-insert XML are in the
''' document and asks Revit to place a chosen type, arming an Idling handler that later grows the
''' placed instance into a full group. "SGSystemCopy" and "SGOffsetCopy" read the instances stacked
''' at a picked element's position into a local "SGChoose…xml". "SGSystemReplace" deletes that stack
''' and rebuilds it through funSGSystemInsert, which places frame, junction-box and cell instances
''' with the funSG…Insert functions and fills their parameters through the four parameter writers.
''' These steps share module-level state such as strSGInsertDirection, intSGTotColumn/intSGTotRow,
''' intSGRow/intSGColumn, strRFANameTrans and _added_element_ids, so the direction must be set
''' before any writer runs.
''' </summary>
Public Class clsTinDragDropSG
	Implements Autodesk.Revit.UI.IDropHandler

	''' <summary>
	''' Revit calls this once a drop completes. The single "Switch Group" transaction opened here
	''' covers every branch, because loading families, deleting instances and writing parameters all
	''' need an open transaction. It is committed once at the end, or earlier in the "SGInsert"
	''' branch.
	''' </summary>
	Public Sub Execute(uidoc As Autodesk.Revit.UI.UIDocument, data As Object) _
		Implements Autodesk.Revit.UI.IDropHandler.Execute

		' Records, for each .prb entry, whether its family is present in the document after the
		' lookup or the load.
		Dim bolOrigin As Boolean = False
		' Captured from the shared strRFAName when the drop arrives. In "SGInsert" it names the
		' family whose type gets placed, not any family listed in the XML.
		Dim strFamName As String = strRFAName
		' Becomes True once a FamilySymbol to place has been found or supplied. The placement
		' request depends on it, and a False value leads to the strDialog3 message.
		Dim bolFamilyAddend As Boolean = False

		' One collector serves every lookup in this method. Each loop re-applies the FamilySymbol
		' class filter before it iterates.
		Dim collector As New Autodesk.Revit.DB.FilteredElementCollector(uidoc.Document)
		Dim newFamilySymbol As Autodesk.Revit.DB.FamilySymbol = Nothing
		Dim clsIni As New TinINI.clsXML
		Dim trans As New Autodesk.Revit.DB.Transaction(uidoc.Document, "Switch Group")
		' Started before the branch so that every case below works inside the same transaction.
		trans.Start()

		' strDragCommands is set elsewhere before the drag begins. Only the four listed strings do
		' anything; any other value just reaches the final commit.
		Select Case strDragCommands
			Case "SGInsert"

				' Without the last-insert XML there is nothing to place, so the drop ends here.
				If filSGSystemLastInsertXML.Exists = False Then Exit Sub

				Dim reader As Xml.XmlReader = Nothing
				Dim strLastPath As String = ""
				Dim bolLastPath As Boolean = False

				Try
					' Walks every node of the last-insert XML. Any text value containing ".prb" is
					' taken as the path of a system file, and its family must be in the document
					' before placement.
					reader = Xml.XmlReader.Create(filSGSystemLastInsertXML.FullName)
					With reader
						Do While .Read()
							Select Case .NodeType
								Case Xml.XmlNodeType.Text
									Try
										If .Value.IndexOf(".prb") <> -1 Then
											Dim strSystemFileName As String = ""
											If .Value.IndexOf("\") <> -1 Then
												strSystemFileName = strSGSystemAktuellPath & strTrennzeichen & .Value
											Else
												strSystemFileName = dirSGSystemFrame.FullName & strTrennzeichen & .Value
											End If
											' The path actually checked is strSGSystemAktuellPath
											' joined to the node text. For example, "Sub\A.prb"
											' resolves to "<that folder>\Sub\A.prb".
											strSystemFileName = strSGSystemAktuellPath & strTrennzeichen & .Value
											' Entries whose file does not exist are skipped
											' without a message. Only existing files are
											' translated and, when needed, loaded.
											If System.IO.File.Exists(strSystemFileName) Then
												Try
													myclsTinCommands = New clsTinCommands
													' Maps the .prb file to the family name used in the
													' document. The result is kept in the shared
													' strRFANameTrans, which later code also reads.
													strRFANameTrans = myclsTinCommands.funFamilyNameTranslate(strSystemFileName)
													bolOrigin = False

													' Any type of the family counts as present, because
													' only Family.Name is compared and the first hit
													' ends the search.
													collector.OfClass(GetType(Autodesk.Revit.DB.FamilySymbol))
													For Each FamilySymbol As Autodesk.Revit.DB.FamilySymbol In collector
														If FamilySymbol.Family.Name = strRFANameTrans Then
															bolOrigin = True
															Exit For
														End If
													Next

													' When the family is absent,
													' funFamilyAndTypeTransInstert is asked to supply it
													' from the .prb file. A returned symbol counts as
													' success.
													If bolOrigin = False Then
														myclsTinCommands = New clsTinCommands
														newFamilySymbol = myclsTinCommands.funFamilyAndTypeTransInstert(uidoc, strSystemFileName)
														If newFamilySymbol IsNot Nothing Then bolOrigin = True
													End If

												Catch ex As Exception
													' A failure while loading one entry is shown, and
													' the scan moves on to the next text node.
													MsgBox(ex.Message)
												End Try
											End If
										End If
									Catch
									End Try
								Case Else
							End Select
						Loop
					End With

				Catch
				Finally
					' The reader is closed in Finally, even after a read error, so the XML file
					' handle is released before the same file is read again just below.
					If reader IsNot Nothing Then
						reader.Close()
					End If
				End Try

				Try
					myclsTinCommands = New clsTinCommands
					' The family to place is derived from strFamName. The XML entries above only
					' make sure their own families exist.
					strRFANameTrans = myclsTinCommands.funFamilyNameTranslate(strFamName)
					' A Setting/Frame value of "X" means no frame. In that case the first symbol
					' of the family is taken and bolLastPath is set, which later selects the
					' work-plane flag. Any other value requires a type sized to the layout.
					If clsIni.funXMLWertLesen(filSGSystemLastInsertXML.FullName, "Setting", "Frame").Trim = "X" Then
						collector.OfClass(GetType(Autodesk.Revit.DB.FamilySymbol))
						For Each FamilySymbol As Autodesk.Revit.DB.FamilySymbol In collector
							If FamilySymbol.FamilyName = strRFANameTrans Then
								newFamilySymbol = FamilySymbol
								bolFamilyAddend = True
								bolLastPath = True
								Exit For
							End If
						Next
					Else
						collector.OfClass(GetType(Autodesk.Revit.DB.FamilySymbol))
						For Each FamilySymbol As Autodesk.Revit.DB.FamilySymbol In collector
							If FamilySymbol.Family.Name = strRFANameTrans Then
								' The type name must contain "<columns>x<rows>" built from the
								' shared intSGTotColumn and intSGTotRow. For example, 2 columns
								' and 3 rows need "2x3". The test is a substring match, so a name
								' such as "12x3" also matches.
								If FamilySymbol.Name.IndexOf(intSGTotColumn.ToString & "x" & intSGTotRow.ToString) <> -1 Then
									newFamilySymbol = FamilySymbol
									strFamiliyTyp = FamilySymbol.Name
									bolFamilyAddend = True
									Exit For
								End If
							End If
						Next
					End If

					' If no suitable symbol was found, the whole family is supplied from
					' strFamName. Otherwise the search runs again and prefers a size-matching
					' type, which in the frameless case can replace the first symbol picked above.
					If bolFamilyAddend = False Then
						myclsTinCommands = New clsTinCommands
						newFamilySymbol = myclsTinCommands.funFamilyAndTypeTransInstert(uidoc, strFamName)
						If newFamilySymbol IsNot Nothing Then bolFamilyAddend = True
					Else
						collector.OfClass(GetType(Autodesk.Revit.DB.FamilySymbol))
						For Each FamilySymbol As Autodesk.Revit.DB.FamilySymbol In collector
							If FamilySymbol.Family.Name = strRFANameTrans Then
								If FamilySymbol.Name.IndexOf(intSGTotColumn.ToString & "x" & intSGTotRow.ToString) <> -1 Then
									newFamilySymbol = FamilySymbol
									strFamiliyTyp = FamilySymbol.Name
									bolFamilyAddend = True
									Exit For
								End If
							End If
						Next
					End If
				Catch ex As Exception
					' Any failure in the lookup is shown. The method still continues to the commit
					' and to the placement decision.
					MsgBox(ex.Message)
				End Try

				' Committed before placement, because Revit carries out
				' PostRequestForElementTypePlacement only after Execute returns. The families
				' loaded above must already be in the document by then.
				trans.Commit()

				If bolFamilyAddend Then
					' The family may have been found while no symbol was kept. In that case the
					' user sees strDialog3 instead of a placement.
					If newFamilySymbol Is Nothing Then
						MsgBox(strDialog3)
					Else

						Try
							Dim Application As Autodesk.Revit.UI.UIApplication = uidoc.Application
							' The Idling handler picks up the instance the user places and expands
							' it into the full group with funSGSystemInsert.
							AddHandler Application.Idling, AddressOf OnSGSystemInserting

							' Cleared so that the idling pass only looks at ids gathered after
							' this placement request.
							_added_element_ids.Clear()  ' empty list
							' Arms the idling handler. That handler clears the flag again after
							' one armed pass.
							bolSGSystemInserting = True
							bolEscape = True

							' Only the frameless case sets bolPaceOnWorkPlane before posting.
							' Errors from that request are ignored, while the sized-type branch
							' reports them through the outer Catch.
							If bolLastPath = True Then
								Try
									bolPaceOnWorkPlane = True
									uidoc.PostRequestForElementTypePlacement(newFamilySymbol)
								Catch
								End Try
							Else
								uidoc.PostRequestForElementTypePlacement(newFamilySymbol)
							End If

						Catch ex As Exception
							MsgBox(ex.Message)
						End Try

					End If
				Else
					MsgBox(strDialog3)
				End If

			' Picks one element and records every FamilyInstance sharing its exact X and Y, at any
			' height, into the choose file. Each height becomes its own "Offset<n>" section, with
			' header values and one key per cell.
			Case "SGSystemCopy"
				Dim objFamilyInst As Autodesk.Revit.DB.FamilyInstance = Nothing
				Dim objIni As New TinINI.clsINI
				myclsTinCommands = New clsTinCommands

				Dim objref As Autodesk.Revit.DB.Reference = Nothing
				Try
					' Esc during PickObject raises OperationCanceledException, which leaves the
					' branch without writing anything.
					objref = uidoc.Selection.PickObject(Autodesk.Revit.UI.Selection.ObjectType.Element)
					If objref IsNot Nothing Then
						objFamilyInst = uidoc.Document.GetElement(objref.ElementId)
					End If
					If objFamilyInst Is Nothing Then Exit Sub
				Catch exp As Autodesk.Revit.Exceptions.OperationCanceledException
					' Esc at the pick ends the drop; the shared transaction is committed below,
					' with nothing in it.
					Exit Select
				Catch exp As Exception
					MsgBox(exp.Message)
					Exit Sub
				End Try

				' The choose file is strBrowserLocalPath + "SGChoose" + the last folder name of
				' strSGSystemAktuellPath + ".xml". For example, a folder named "SysA" gives
				' "SGChooseSysA.xml". It is deleted first so sections from an earlier copy cannot
				' survive.
				Dim fiChoose As New IO.FileInfo(strBrowserLocalPath & strTrennzeichen & "SGChoose" & IO.Path.GetFileName(strSGSystemAktuellPath) & ".xml")
				mywpfTinELSwitchGroup.txtSystemSave.Text = ""
				If fiChoose.Exists Then
					Try
						fiChoose.Delete()
					Catch ex As Exception
						MsgBox(ex.Message)
						Exit Sub
					End Try
				End If

				' If the picked element has no point location, PointElement is Nothing. Reading
				' its point inside the Try below then fails, the error is shown, and the drop
				' ends.
				Dim PointElement As Autodesk.Revit.DB.LocationPoint = TryCast(objFamilyInst.Location, Autodesk.Revit.DB.LocationPoint)
				Try

					' Scans all FamilyInstances in the document. A match needs bit-for-bit equal X
					' and Y doubles, so only instances at the very same point are collected.
					Dim ElementsFilter As Autodesk.Revit.DB.ElementClassFilter = New Autodesk.Revit.DB.ElementClassFilter(GetType(Autodesk.Revit.DB.FamilyInstance))
					Dim ElementsCollector As Autodesk.Revit.DB.FilteredElementCollector = New Autodesk.Revit.DB.FilteredElementCollector(uidoc.Document).WherePasses(ElementsFilter)

					' Loop state. dblLastZ is the height of the current section, and
					' intSwitchGroupZ stays 0 until the Setting block is written.
					' intSwitchGroupZNr numbers the sections. bolSwitchGroupReset marks that the
					' next instance is a section header. intSwitchGroupAnzRow accumulates the Y
					' raster, and the column and counter variables address the next cell.
					Dim dblLastZ As Double = PointElement.Point.Z
					Dim intSwitchGroupZ As Integer = 0
					Dim intSwitchGroupZNr As Integer = 1
					Dim bolSwitchGroupReset As Boolean = True
					Dim intSwitchGroupAnzRow As Integer = 0
					Dim intSwitchGroupAnzColumn As Integer = 1
					Dim intSwitchGroupXZaehler As Integer = 1

					For Each element As Autodesk.Revit.DB.Element In ElementsCollector
						Dim locElement As Autodesk.Revit.DB.LocationPoint = Nothing
						Try
							locElement = TryCast(element.Location, Autodesk.Revit.DB.LocationPoint)
						Catch
							Continue For
						End Try

						If locElement Is Nothing Then
							Continue For
						End If
						If (locElement.Point.X = PointElement.Point.X) Then
							If (locElement.Point.Y = PointElement.Point.Y) Then
								If TypeOf element Is Autodesk.Revit.DB.FamilyInstance Then
									Dim objFamilyInstSearch As Autodesk.Revit.DB.FamilyInstance = Nothing

									Try
										objFamilyInstSearch = element

									Catch
										Continue For
									End Try
									If objFamilyInstSearch Is Nothing Then Continue For
									' Translates the instance's family name back to a .prb base
									' name. An empty result means the instance does not belong to
									' a switch group and is ignored.
									Dim strFrameName As String = myclsTinCommands.funGetSGPRGNameTranslate(objFamilyInstSearch.Symbol.FamilyName)
									If strFrameName = "" Then Continue For

									' The first matching instance writes the Setting block.
									' OffsetGround is fixed at 0, and OffsetDoor comes from
									' tin_Door_Offset with every "-" removed, so its sign is
									' dropped. Frame gets ".prb" appended, Adjustment is "Center",
									' and Roof is taken from tin_Decke ("yes" gives 1).
									If intSwitchGroupZ = 0 Then
										clsIni.funXMLWertSchreiben(fiChoose.FullName, "Setting", "OffsetGround", "0")
										clsIni.funXMLWertSchreiben(fiChoose.FullName, "Setting", "OffsetDoor", myclsTinCommands.funShareParameterReadName(uidoc.Document, objFamilyInstSearch, "tin_Door_Offset").Replace("-", ""))
										clsIni.funXMLWertSchreiben(fiChoose.FullName, "Setting", "Frame", strFrameName & ".prb")
										clsIni.funXMLWertSchreiben(fiChoose.FullName, "Setting", "Adjustment", "Center")
										If myclsTinCommands.funShareParameterReadName(uidoc.Document, objFamilyInstSearch, "tin_Decke").ToLower = "yes" Then
											clsIni.funXMLWertSchreiben(fiChoose.FullName, "Setting", "Roof", "1")
										Else
											clsIni.funXMLWertSchreiben(fiChoose.FullName, "Setting", "Roof", "0")
										End If

										' Sets dblLastZ to the first instance's height, so that
										' instance does not open a second section.
										dblLastZ = locElement.Point.Z
									End If

									' A change of height opens the next section and restarts the
									' cell counters. Grouping therefore follows collector order:
									' if a height reappears after another one, it opens a further
									' section.
									If (locElement.Point.Z = dblLastZ) Then
									Else
										dblLastZ = locElement.Point.Z
										intSwitchGroupZNr += 1
										bolSwitchGroupReset = True
										intSwitchGroupAnzColumn = 1
										intSwitchGroupXZaehler = 1
									End If

									' The first instance of each section is its header. The last
									' three characters of its type name give the size, for example
									' "Frame 2x3" gives "2x3": Remove(1) yields 2 columns and
									' Substring(2) yields 3 rows. Names of 5 characters or fewer
									' are not taken as headers and fall through as cells.
									If bolSwitchGroupReset Then
										Try
											If objFamilyInstSearch.Name.Length > 5 Then
												Dim strReadName As String = objFamilyInstSearch.Name.Substring(objFamilyInstSearch.Name.Length - 3)
												' intSGRow and intSGColumn are shared module fields,
												' so this overwrites whatever other code last stored
												' there. A non-numeric size character raises here;
												' the error is shown and the instance is skipped.
												intSGRow = CInt(strReadName.Substring(2))
												intSGColumn = CInt(strReadName.Remove(1))
												clsIni.funXMLWertSchreiben(fiChoose.FullName, "Offset" & intSwitchGroupZNr.ToString, "TotRow", intSGRow)
												clsIni.funXMLWertSchreiben(fiChoose.FullName, "Offset" & intSwitchGroupZNr.ToString, "TotColumn", intSGColumn)
												' The section's "Offset" value is the header's
												' base-level offset, read through
												' funGetBuiltInParameter.
												clsIni.funXMLWertSchreiben(fiChoose.FullName, "Offset" & intSwitchGroupZNr.ToString, "Offset", myclsTinCommands.funGetBuiltInParameter(uidoc.Document, objFamilyInstSearch, Autodesk.Revit.DB.BuiltInParameter.FAMILY_BASE_LEVEL_OFFSET_PARAM, True))
												If intSwitchGroupZ = 0 Then
													clsIni.funXMLWertSchreiben(fiChoose.FullName, "Offset" & intSwitchGroupZNr.ToString, "YRasterCor", "0")
													intSwitchGroupZ += 1
												Else
													clsIni.funXMLWertSchreiben(fiChoose.FullName, "Offset" & intSwitchGroupZNr.ToString, "YRasterCor", "0")
												End If
												' YRaster is the running row total before this
												' section, and each section then adds its rows plus
												' 1. For example, a first section with 3 rows gets
												' YRaster 0, and the next section gets 4.
												clsIni.funXMLWertSchreiben(fiChoose.FullName, "Offset" & intSwitchGroupZNr.ToString, "YRaster", intSwitchGroupAnzRow.ToString)
												intSwitchGroupAnzRow += intSGRow + 1

												bolSwitchGroupReset = False
												' The header only describes the section, so it is
												' not also recorded as a cell.
												Continue For
											End If
										Catch ex As Exception
											MsgBox(ex.Message)
											Continue For
										End Try
									End If

									Try
										' For an ordinary cell, all .prb files below
										' strSGSystemAktuellPath are searched recursively. The
										' first one with the same base name is stored under
										' "CO<column>-<counter>", as a path relative to that
										' folder; the Substring drops the folder and its
										' separator.
										If strFrameName.IndexOf("JunctionBox") = -1 Then

											Dim dirSearch As New System.IO.DirectoryInfo(strSGSystemAktuellPath)
											Dim datiImages() As System.IO.FileInfo = dirSearch.GetFiles("*.prb", System.IO.SearchOption.AllDirectories)
											For Each fiFound As System.IO.FileInfo In datiImages
												If System.IO.Path.GetFileNameWithoutExtension(fiFound.FullName) = strFrameName Then
													clsIni.funXMLWertSchreiben(fiChoose.FullName, "Offset" & intSwitchGroupZNr.ToString, "CO" & intSwitchGroupAnzColumn & "-" & intSwitchGroupXZaehler, fiFound.FullName.Substring(strSGSystemAktuellPath.Length + 1))

													' The counter runs from 1 to intSGRow and then wraps
													' into the next column. With 3 rows, the cells
													' become CO1-1, CO1-2, CO1-3, CO2-1 and so on, which
													' are the keys funSGSystemInsert reads back.
													If intSwitchGroupXZaehler = intSGRow Then
														intSwitchGroupXZaehler = 1
														intSwitchGroupAnzColumn += 1
													Else
														intSwitchGroupXZaehler += 1
													End If
													Exit For
												End If
											Next
										Else
											' Junction boxes are looked up only at the top level
											' of dirSGSystemJunctionBox and stored under the
											' "JunctionBox" key. The relative cut assumes that
											' folder lies below strSGSystemAktuellPath.
											For Each fiFound As IO.FileInfo In dirSGSystemJunctionBox.GetFiles("*.prb")
												If System.IO.Path.GetFileNameWithoutExtension(fiFound.FullName) = strFrameName Then
													clsIni.funXMLWertSchreiben(fiChoose.FullName, "Offset" & intSwitchGroupZNr.ToString, "JunctionBox", fiFound.FullName.Substring(strSGSystemAktuellPath.Length + 1))
													Exit For
												End If
											Next
										End If

									Catch ex As Exception
										MsgBox(ex.Message)
									End Try
								End If
							End If
						End If
					Next
				Catch ex As Exception
					MsgBox(ex.Message)
					Exit Sub
				End Try

				Try
					' Moving the selection to index 1 and then 2 guarantees a selection change
					' even if 2 was already selected, so SelectionChanged handlers run again.
					' Errors are ignored.
					mywpfTinELSwitchGroup.cboSystemSearch.SelectedIndex = 1
					mywpfTinELSwitchGroup.cboSystemSearch.SelectedIndex = 2
				Catch
				End Try

			' Like "SGSystemCopy", but only instances at the picked element's exact X, Y and Z are
			' read. They are written into the section chosen by the selected tab. The choose file
			' is not deleted, so other sections stay as they are and this one is rewritten key by
			' key.
			Case "SGOffsetCopy"
				Dim objFamilyInst As Autodesk.Revit.DB.FamilyInstance = Nothing
				Dim objIni As New TinINI.clsINI
				myclsTinCommands = New clsTinCommands

				Dim objref As Autodesk.Revit.DB.Reference = Nothing
				Try
					objref = uidoc.Selection.PickObject(Autodesk.Revit.UI.Selection.ObjectType.Element)
					If objref IsNot Nothing Then
						objFamilyInst = uidoc.Document.GetElement(objref.ElementId)
					End If
					If objFamilyInst Is Nothing Then Exit Sub
				Catch exp As Autodesk.Revit.Exceptions.OperationCanceledException
					' Esc at the pick ends the drop; the transaction is committed later with
					' nothing in it.
					Exit Select
				Catch exp As Exception
					MsgBox(exp.Message)
					Exit Sub
				End Try

				Dim fiChoose As New IO.FileInfo(strBrowserLocalPath & strTrennzeichen & "SGChoose" & IO.Path.GetFileName(strSGSystemAktuellPath) & ".xml")
				mywpfTinELSwitchGroup.txtSystemSave.Text = ""

				Dim PointElement As Autodesk.Revit.DB.LocationPoint = TryCast(objFamilyInst.Location, Autodesk.Revit.DB.LocationPoint)
				Try

					Dim ElementsFilter As Autodesk.Revit.DB.ElementClassFilter = New Autodesk.Revit.DB.ElementClassFilter(GetType(Autodesk.Revit.DB.FamilyInstance))
					Dim ElementsCollector As Autodesk.Revit.DB.FilteredElementCollector = New Autodesk.Revit.DB.FilteredElementCollector(uidoc.Document).WherePasses(ElementsFilter)

					' Tab index 0 maps to "Offset1", index 1 to "Offset2", and so on.
					Dim intSwitchGroupZNr As Integer = mywpfTinELSwitchGroup.tabSystemOffset.SelectedIndex + 1
					Dim bolSwitchGroupReset As Boolean = True
					Dim intSwitchGroupAnzRow As Integer = 0
					Dim intSwitchGroupAnzColumn As Integer = 1
					Dim intSwitchGroupXZaehler As Integer = 1

					For Each element As Autodesk.Revit.DB.Element In ElementsCollector
						Dim locElement As Autodesk.Revit.DB.LocationPoint = TryCast(element.Location, Autodesk.Revit.DB.LocationPoint)
						If locElement Is Nothing Then
							Continue For
						End If
						If (locElement.Point.X = PointElement.Point.X) Then
							If (locElement.Point.Y = PointElement.Point.Y) Then
								If (locElement.Point.Z = PointElement.Point.Z) Then
								Else
									Continue For
								End If
								If TypeOf element Is Autodesk.Revit.DB.FamilyInstance Then
								Else
									Continue For
								End If
								' The TypeOf test above guarantees this cast does not return
								' Nothing.
								Dim objFamilyInstSearch As Autodesk.Revit.DB.FamilyInstance = TryCast(element, Autodesk.Revit.DB.FamilyInstance)
								Dim strFrameName As String = myclsTinCommands.funGetSGPRGNameTranslate(objFamilyInstSearch.Symbol.FamilyName)
								If strFrameName = "" Then Continue For

								' Only one header is read here, because bolSwitchGroupReset is
								' never set back to True in this branch.
								If bolSwitchGroupReset Then
									Try
										If objFamilyInstSearch.Name.Length > 5 Then
											Dim strReadName As String = objFamilyInstSearch.Name.Substring(objFamilyInstSearch.Name.Length - 3)
											intSGRow = CInt(strReadName.Substring(2))
											intSGColumn = CInt(strReadName.Remove(1))
											clsIni.funXMLWertSchreiben(fiChoose.FullName, "Offset" & intSwitchGroupZNr.ToString, "TotRow", intSGRow)
											clsIni.funXMLWertSchreiben(fiChoose.FullName, "Offset" & intSwitchGroupZNr.ToString, "TotColumn", intSGColumn)
											clsIni.funXMLWertSchreiben(fiChoose.FullName, "Offset" & intSwitchGroupZNr.ToString, "Offset", myclsTinCommands.funGetBuiltInParameter(uidoc.Document, objFamilyInstSearch, Autodesk.Revit.DB.BuiltInParameter.FAMILY_BASE_LEVEL_OFFSET_PARAM, True))
											If intSwitchGroupZNr = 1 Then
												clsIni.funXMLWertSchreiben(fiChoose.FullName, "Offset" & intSwitchGroupZNr.ToString, "YRasterCor", "0")
											Else
												clsIni.funXMLWertSchreiben(fiChoose.FullName, "Offset" & intSwitchGroupZNr.ToString, "YRasterCor", "0")
											End If
											' The running row total starts at 0 and only one
											' header is written, so this branch always stores
											' YRaster "0".
											clsIni.funXMLWertSchreiben(fiChoose.FullName, "Offset" & intSwitchGroupZNr.ToString, "YRaster", intSwitchGroupAnzRow.ToString)
											intSwitchGroupAnzRow += intSGRow + 1

											bolSwitchGroupReset = False
											Continue For
										End If
									Catch ex As Exception
										MsgBox(ex.Message)
										Continue For
									End Try
								End If

								Try
									If strFrameName.IndexOf("JunctionBox") = -1 Then

										Dim dirSearch As New System.IO.DirectoryInfo(strSGSystemAktuellPath)
										Dim datiImages() As System.IO.FileInfo = dirSearch.GetFiles("*.prb", System.IO.SearchOption.AllDirectories)
										For Each fiFound As System.IO.FileInfo In datiImages
											If System.IO.Path.GetFileNameWithoutExtension(fiFound.FullName) = strFrameName Then
												' Same cell addressing as in the system copy: the
												' counter wraps after intSGRow cells into the next
												' column.
												clsIni.funXMLWertSchreiben(fiChoose.FullName, "Offset" & intSwitchGroupZNr.ToString, "CO" & intSwitchGroupAnzColumn & "-" & intSwitchGroupXZaehler, fiFound.FullName.Substring(strSGSystemAktuellPath.Length + 1))

												If intSwitchGroupXZaehler = intSGRow Then
													intSwitchGroupXZaehler = 1
													intSwitchGroupAnzColumn += 1
												Else
													intSwitchGroupXZaehler += 1
												End If
												Exit For
											End If
										Next
									Else
										For Each fiFound As IO.FileInfo In dirSGSystemJunctionBox.GetFiles("*.prb")
											If System.IO.Path.GetFileNameWithoutExtension(fiFound.FullName) = strFrameName Then
												clsIni.funXMLWertSchreiben(fiChoose.FullName, "Offset" & intSwitchGroupZNr.ToString, "JunctionBox", fiFound.FullName.Substring(strSGSystemAktuellPath.Length + 1))
												Exit For
											End If
										Next
									End If

								Catch ex As Exception
									MsgBox(ex.Message)
								End Try
							End If
						End If
					Next
				Catch ex As Exception
					MsgBox(ex.Message)
					Exit Sub
				End Try

				Try
					mywpfTinELSwitchGroup.cboSystemSearch.SelectedIndex = 1
					mywpfTinELSwitchGroup.cboSystemSearch.SelectedIndex = 2
				Catch
				End Try

			' Picks an element. The first FamilyInstance found at its exact X and Y, in collector
			' order, is kept as the template, and every other instance there is queued for
			' deletion. The stack is then rebuilt from the last-insert XML at the template's
			' position.
			Case "SGSystemReplace"
				Dim objFamilyInst As Autodesk.Revit.DB.FamilyInstance = Nothing

				Dim objref As Autodesk.Revit.DB.Reference = Nothing
				Try
					objref = uidoc.Selection.PickObject(Autodesk.Revit.UI.Selection.ObjectType.Element)
					If objref IsNot Nothing Then
						objFamilyInst = uidoc.Document.GetElement(objref.ElementId)
					End If
					If objFamilyInst Is Nothing Then Exit Sub
				Catch exp As Autodesk.Revit.Exceptions.OperationCanceledException
					Exit Select
				Catch exp As Exception
					MsgBox(exp.Message)
					Exit Sub
				End Try

				' The choose file is removed here as well, so the next copy starts from an empty
				' file.
				Dim fiChoose As New IO.FileInfo(strBrowserLocalPath & strTrennzeichen & "SGChoose" & IO.Path.GetFileName(strSGSystemAktuellPath) & ".xml")
				mywpfTinELSwitchGroup.txtSystemSave.Text = ""
				If fiChoose.Exists Then
					Try
						fiChoose.Delete()
					Catch ex As Exception
						MsgBox(ex.Message)
						Exit Sub
					End Try
				End If

				Dim PointElement As Autodesk.Revit.DB.LocationPoint = TryCast(objFamilyInst.Location, Autodesk.Revit.DB.LocationPoint)
				Dim objFamilyInstDelete As Autodesk.Revit.DB.FamilyInstance = Nothing
				Dim ListIDDelete As ICollection(Of Autodesk.Revit.DB.ElementId) = New List(Of Autodesk.Revit.DB.ElementId)

				Try
					Dim ElementsFilter As Autodesk.Revit.DB.ElementClassFilter = New Autodesk.Revit.DB.ElementClassFilter(GetType(Autodesk.Revit.DB.FamilyInstance))
					Dim ElementsCollector As Autodesk.Revit.DB.FilteredElementCollector = New Autodesk.Revit.DB.FilteredElementCollector(uidoc.Document).WherePasses(ElementsFilter)

					Dim dblLastZ As Double = PointElement.Point.Z
					Dim intSwitchGroupZ As Integer = 0
					Dim intSwitchGroupZNr As Integer = 1
					Dim bolSwitchGroupReset As Boolean = True
					Dim intSwitchGroupAnzRow As Integer = 0
					Dim intSwitchGroupAnzColumn As Integer = 1
					Dim intSwitchGroupXZaehler As Integer = 1

					For Each element As Autodesk.Revit.DB.Element In ElementsCollector
						Dim locElement As Autodesk.Revit.DB.LocationPoint = TryCast(element.Location, Autodesk.Revit.DB.LocationPoint)

						If locElement Is Nothing Then
							Continue For
						End If
						If (locElement.Point.X = PointElement.Point.X) Then
							If (locElement.Point.Y = PointElement.Point.Y) Then
								If TypeOf element Is Autodesk.Revit.DB.FamilyInstance Then
									' The direction comes from the template's tin_Door_Offset: a
									' "-" anywhere gives "L", otherwise "R". The parameter writers
									' read this shared strSGInsertDirection later.
									If objFamilyInstDelete Is Nothing Then
										Dim objFamilyInstSearch As Autodesk.Revit.DB.FamilyInstance = element
										objFamilyInstDelete = objFamilyInstSearch
										If myclsTinCommands.funShareParameterReadName(uidoc.Document, objFamilyInstSearch, "tin_Door_Offset").IndexOf("-") = -1 Then
											strSGInsertDirection = "R"
										Else
											strSGInsertDirection = "L"
										End If
									Else
										ListIDDelete.Add(element.Id)
									End If
								End If
							End If
						End If

					Next
				Catch ex As Exception
					MsgBox(ex.Message)
					Exit Sub
				End Try

				' Deletions run one by one, and the first failure stops the rest. The template is
				' never deleted, because funSGSystemInsert reuses it as the frame or the first
				' cell.
				If objFamilyInstDelete IsNot Nothing Then
					Try
						If ListIDDelete.Count > 0 Then
							For Each ElementIdDelete As Autodesk.Revit.DB.ElementId In ListIDDelete
								uidoc.Document.Delete(ElementIdDelete)
							Next
						End If
					Catch ex As Exception
						MsgBox(ex.Message)
					End Try

					' The Boolean result is not used; the rebuild's own messages are the only
					' feedback.
					If funSGSystemInsert(uidoc, objFamilyInstDelete) Then
					End If
				End If

			Case "SGOffsetReplace"

		End Select

		' The "SGInsert" branch has already committed, and committing a transaction that is no
		' longer open raises. The Try absorbs that case.
		Try
			trans.Commit()
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Idling handler armed by "SGInsert". On an armed pass it takes the first FamilyInstance among
	''' _added_element_ids and expands it with funSGSystemInsert in a transaction of its own. It
	''' then clears both the list and the flag whether or not an instance was found, so it acts at
	''' most once per arming.
	''' </summary>
	Private Sub OnSGSystemInserting(ByVal sender As Object, ByVal e As Autodesk.Revit.UI.Events.IdlingEventArgs)
		If bolSGSystemInserting Then
			' For Idling events the sender is the UIApplication, which is how the active document
			' is reached here.
			Dim uiapp As Autodesk.Revit.UI.UIApplication = DirectCast(sender, Autodesk.Revit.UI.UIApplication)
			Dim uidoc As Autodesk.Revit.UI.UIDocument = uiapp.ActiveUIDocument

			Dim doc As Autodesk.Revit.DB.Document = uidoc.Document

			' get first element in list
			If _added_element_ids.Count > 0 Then
				' get next family for update
				Try
					Dim trans As New Autodesk.Revit.DB.Transaction(uidoc.Document, "Switch Group")
					trans.Start()
					' Ids that are not FamilyInstances are passed over. Exit For makes sure only
					' the first FamilyInstance is expanded.
					For Each item As Autodesk.Revit.DB.ElementId In _added_element_ids
						If TypeOf doc.GetElement(item) Is Autodesk.Revit.DB.FamilyInstance Then
							If funSGSystemInsert(uidoc, doc.GetElement(item)) Then
							End If
							Exit For
						End If
					Next
					trans.Commit()
				Catch ex As Exception
					MsgBox(ex.Message)
				End Try
			End If
			' Reset on every armed pass, so the next drop starts from an empty list and a disarmed
			' handler.
			_added_element_ids.Clear()  ' empty list
			bolSGSystemInserting = False
		End If
	End Sub

	''' <summary>
	''' Rebuilds a switch group at objFamilyInst's position from the last-insert XML. It first makes
	''' sure every listed .prb family is present, then reads the Setting block and walks the
	''' sections "Offset1" to "Offset4". Each section places a frame and junction box or cell
	''' instances and fills their parameters. The template instance itself is reused for the first
	''' section that is placed.
	''' </summary>
	Public Function funSGSystemInsert(ByVal uidoc As Autodesk.Revit.UI.UIDocument, ByVal objFamilyInst As Autodesk.Revit.DB.FamilyInstance) As Boolean
		Dim bolFamilyAddend As Boolean = False

		Dim reader As Xml.XmlReader = Nothing
		Dim strLastPath As String = ""
		Dim collector As New Autodesk.Revit.DB.FilteredElementCollector(uidoc.Document)
		Dim newFamilySymbol As Autodesk.Revit.DB.FamilySymbol = Nothing

		Try
			' Same scan as in "SGInsert": each ".prb" text value names a file below
			' strSGSystemAktuellPath whose family is loaded when missing, so the placements below
			' can find its symbols.
			reader = Xml.XmlReader.Create(filSGSystemLastInsertXML.FullName)
			With reader
				Do While .Read()
					Select Case .NodeType
						Case Xml.XmlNodeType.Text
							Try
								If .Value.IndexOf(".prb") <> -1 Then
									Dim strSystemFileName As String = ""
									If .Value.IndexOf("\") <> -1 Then
										strSystemFileName = strSGSystemAktuellPath & strTrennzeichen & .Value
									Else
										strSystemFileName = dirSGSystemFrame.FullName & strTrennzeichen & .Value
									End If
									strSystemFileName = strSGSystemAktuellPath & strTrennzeichen & .Value
									If System.IO.File.Exists(strSystemFileName) Then
										Try
											myclsTinCommands = New clsTinCommands
											strRFANameTrans = myclsTinCommands.funFamilyNameTranslate(strSystemFileName)
											Dim bolFamilyFound As Boolean = False

											collector.OfClass(GetType(Autodesk.Revit.DB.FamilySymbol))
											For Each FamilySymbol As Autodesk.Revit.DB.FamilySymbol In collector
												If FamilySymbol.Family.Name = strRFANameTrans Then
													bolFamilyFound = True
													Exit For
												End If
											Next

											If bolFamilyFound = False Then
												myclsTinCommands = New clsTinCommands
												newFamilySymbol = myclsTinCommands.funFamilyAndTypeTransInstert(uidoc, strSystemFileName)
												If newFamilySymbol IsNot Nothing Then bolFamilyFound = True
											End If

										Catch ex As Exception
											MsgBox(ex.Message)
										End Try
									End If
								End If
							Catch
							End Try
						Case Else
					End Select
				Loop
			End With

		Catch
		Finally
			' The reader is closed in Finally, so the settings reads that follow are not blocked
			' by an open handle.
			If reader IsNot Nothing Then
				reader.Close()
			End If
		End Try

		' A Nothing argument fails this test, and the function returns True without placing
		' anything.
		If TypeOf objFamilyInst Is Autodesk.Revit.DB.FamilyInstance Then
			' Every new instance shares this point and rotation, so the whole group stacks at the
			' template's location.
			Dim PointElement As Autodesk.Revit.DB.LocationPoint = TryCast(objFamilyInst.Location, Autodesk.Revit.DB.LocationPoint)
			Dim xyzPlace As Autodesk.Revit.DB.XYZ = PointElement.Point
			Dim dblRotation As Double = PointElement.Rotation
			Dim bolMove As Boolean = False
			Dim clsIni As New TinINI.clsXML
			Dim strFrameOrientation As String = "Left"
			Dim strRoof As String = "0"
			Dim dblOffsetGround As Double = 0.0
			Dim dblOffsetDoor As Double = 0.0
			Dim bolFrame As Boolean = False
			Dim strFrameName As String = "X"

			'Insert Frame
			If filSGSystemLastInsertXML.Exists = False Then Return bolFamilyAddend

			' Any Adjustment other than "Center" leaves the orientation at "Left".
			If clsIni.funXMLWertLesen(filSGSystemLastInsertXML.FullName, "Setting", "Adjustment").Trim = "Center" Then
				strFrameOrientation = "Center"
			End If
			' Blank values keep 0.0. A non-numeric value makes CDbl raise, and no Try in this
			' function catches it.
			If clsIni.funXMLWertLesen(filSGSystemLastInsertXML.FullName, "Setting", "OffsetGround").Trim <> "" Then dblOffsetGround = CDbl(clsIni.funXMLWertLesen(filSGSystemLastInsertXML.FullName, "Setting", "OffsetGround"))
			If clsIni.funXMLWertLesen(filSGSystemLastInsertXML.FullName, "Setting", "OffsetDoor").Trim <> "" Then dblOffsetDoor = CDbl(clsIni.funXMLWertLesen(filSGSystemLastInsertXML.FullName, "Setting", "OffsetDoor"))
			' A Frame value other than "X" points to strSGSystemAktuellPath\_Frame\<value>. The
			' frame is used only if that file exists, and strFrameName then holds the full path
			' given to funSGFrameInsert.
			If clsIni.funXMLWertLesen(filSGSystemLastInsertXML.FullName, "Setting", "Frame").Trim <> "X" Then
				strFrameName = strSGSystemAktuellPath & strTrennzeichen & "_Frame" & strTrennzeichen & clsIni.funXMLWertLesen(filSGSystemLastInsertXML.FullName, "Setting", "Frame").Trim
				If System.IO.File.Exists(strFrameName) Then bolFrame = True
			End If
			If clsIni.funXMLWertLesen(filSGSystemLastInsertXML.FullName, "Setting", "Roof").Trim = "1" Then
				strRoof = "1"
			Else
				strRoof = "0"
			End If

			Dim strSystemFileName As String = ""
			Dim intAktuelleOffset As Integer = 1
			Dim fiSearch As System.IO.FileInfo = Nothing
			' Offsets are tried in order 1 to 4. Without any CO1-1 entry the function stops with a
			' message.
			If bolFrame = False Then
				'soll kein Rahmen eingefügt werden, dann soll die erste Familie des ersten Offsets als Type/Familie zum Start dienen
				If clsIni.funXMLWertLesen(filSGSystemLastInsertXML.FullName, "Offset1", "CO1-1") = "" Then
					If clsIni.funXMLWertLesen(filSGSystemLastInsertXML.FullName, "Offset2", "CO1-1") = "" Then
						If clsIni.funXMLWertLesen(filSGSystemLastInsertXML.FullName, "Offset3", "CO1-1") = "" Then
							If clsIni.funXMLWertLesen(filSGSystemLastInsertXML.FullName, "Offset4", "CO1-1") = "" Then
								MsgBox("No Family in Frame")
								Return bolFamilyAddend
							Else
								intAktuelleOffset = 4
								fiSearch = New IO.FileInfo(strSGSystemAktuellPath & strTrennzeichen & clsIni.funXMLWertLesen(filSGSystemLastInsertXML.FullName, "Offset4", "CO1-1"))
							End If
						Else
							intAktuelleOffset = 3
							fiSearch = New IO.FileInfo(strSGSystemAktuellPath & strTrennzeichen & clsIni.funXMLWertLesen(filSGSystemLastInsertXML.FullName, "Offset3", "CO1-1"))
						End If
					Else
						intAktuelleOffset = 2
						fiSearch = New IO.FileInfo(strSGSystemAktuellPath & strTrennzeichen & clsIni.funXMLWertLesen(filSGSystemLastInsertXML.FullName, "Offset2", "CO1-1"))
					End If
				Else
					intAktuelleOffset = 1
					fiSearch = New IO.FileInfo(strSGSystemAktuellPath & strTrennzeichen & clsIni.funXMLWertLesen(filSGSystemLastInsertXML.FullName, "Offset1", "CO1-1"))
				End If
			End If

			' Starts from the active view's level and switches to the Level whose name equals the
			' display value of the template's base-level parameter, when one matches.
			Dim NewLevel As Autodesk.Revit.DB.Level = uidoc.Document.ActiveView.GenLevel
			Dim intLevel As Integer = 0

			' Auswahl des Levels....
			Dim levelCollector As Autodesk.Revit.DB.FilteredElementCollector = New Autodesk.Revit.DB.FilteredElementCollector(uidoc.Document)
			Dim levels As ICollection(Of Autodesk.Revit.DB.Element) = levelCollector.OfClass(GetType(Autodesk.Revit.DB.Level)).ToElements()
			' search for the level of the placed instance
			Dim param As Autodesk.Revit.DB.BuiltInParameter = Autodesk.Revit.DB.BuiltInParameter.DOOR_BASE_LEVEL_PARAM
			Dim param2 As Autodesk.Revit.DB.Parameter = objFamilyInst.get_Parameter(param)
			Dim strParam As String = ""
			strParam = param2.AsValueString
			If strParam <> "" Then
				For Each Lvl As Autodesk.Revit.DB.Element In levels
					Dim other_level As Autodesk.Revit.DB.Level = TryCast(Lvl, Autodesk.Revit.DB.Level)
					If Not other_level Is Nothing Then
						If other_level.Name = strParam Then
							NewLevel = other_level
							Exit For
						End If
					End If
				Next
			End If

			' bolInsert stays True until the first section is actually processed, so the first
			' populated section reuses the template instead of placing a new instance. Skipped
			' sections leave it True.
			Dim bolInsert As Boolean = True
			Dim strSGID As String = ""
			Dim strLastSGID As String = ""

			' Walks sections 1 to 4; the counter reaching 5 ends the loop.
			While intAktuelleOffset <> 5
				' Group id built from "ID_" followed by year, month, day, hour, minute,
				' millisecond and the section number, joined without padding. Every instance of
				' the section gets it in tin_SwitchGroup_ID.
				Dim strSwitchGroupIDCopy As String = "ID_" & Date.Now.Year & Date.Now.Month & Date.Now.Day & Date.Now.Hour & Date.Now.Minute & Date.Now.Millisecond & intAktuelleOffset

				Try
					' A missing or non-numeric TotColumn or TotRow defaults to 1. The values go
					' into the shared intSGTotColumn and intSGTotRow, which the insert and write
					' calls below also receive.
					intSGTotColumn = CInt(clsIni.funXMLWertLesen(filSGSystemLastInsertXML.FullName, "Offset" & intAktuelleOffset, "TotColumn").Trim)
				Catch
					intSGTotColumn = 1
				End Try
				Try
					intSGTotRow = CInt(clsIni.funXMLWertLesen(filSGSystemLastInsertXML.FullName, "Offset" & intAktuelleOffset, "TotRow").Trim)
				Catch
					intSGTotRow = 1
				End Try
				' A section is skipped when its Offset value is blank, its YRaster is blank, or
				' its CO1-1 file does not exist.
				strSGID = clsIni.funXMLWertLesen(filSGSystemLastInsertXML.FullName, "Offset" & intAktuelleOffset, "Offset").Trim
				If strSGID = "" Then
					intAktuelleOffset += 1
					Continue While
				End If

				Dim strSGYRaster As String = clsIni.funXMLWertLesen(filSGSystemLastInsertXML.FullName, "Offset" & intAktuelleOffset, "YRaster").Trim
				If strSGYRaster = "" Then
					intAktuelleOffset += 1
					Continue While
				End If
				fiSearch = New IO.FileInfo(strSGSystemAktuellPath & strTrennzeichen & clsIni.funXMLWertLesen(filSGSystemLastInsertXML.FullName, "Offset" & intAktuelleOffset, "CO1-1"))
				If fiSearch.Exists = False Then
					intAktuelleOffset += 1
					Continue While
				End If

				' With a frame, the first section writes frame parameters onto the template itself
				' and adds a junction box if the section's JunctionBox file exists. Without a
				' frame, the template becomes cell 1-1 with the first-symbol parameters, and
				' bolMove makes the cell loop skip that cell.
				If bolInsert Then
					If bolFrame Then
						funSGFrameParameterWrite(uidoc, objFamilyInst, dblOffsetGround, dblOffsetDoor, intSGTotColumn, intSGTotRow, strSGID, strFrameOrientation, strRoof, strSwitchGroupIDCopy)

						Dim objFamilyInstFrame As Autodesk.Revit.DB.FamilyInstance = Nothing
						' The JunctionBox entry is relative to strSGSystemAktuellPath. Only an
						' existing file is translated to a family name, and a blank result means
						' no junction box is placed.
						strSystemFileName = strSGSystemAktuellPath & strTrennzeichen & clsIni.funXMLWertLesen(filSGSystemLastInsertXML.FullName, "Offset" & intAktuelleOffset, "JunctionBox").Trim
						If System.IO.File.Exists(strSystemFileName) Then
							myclsTinCommands = New clsTinCommands
							strSystemFileName = myclsTinCommands.funFamilyNameTranslate(strSystemFileName)
						Else
							strSystemFileName = ""
						End If
						If strSystemFileName <> "" Then
							objFamilyInstFrame = funSGJunctionBoxInsert(uidoc, strSystemFileName, xyzPlace, dblRotation, intSGTotColumn, intSGTotRow, NewLevel)
							If objFamilyInstFrame IsNot Nothing Then funSGJunctionBoxParameterWrite(uidoc, objFamilyInstFrame, dblOffsetGround, dblOffsetDoor, intSGTotColumn, intSGTotRow, strSGID, strFrameOrientation, strRoof, strSwitchGroupIDCopy)
						End If
					Else
						'soll kein Rahmen verwendet werden, dann soll die erste Familie ersetzt werden
						If fiSearch.Exists = False Then
							intAktuelleOffset += 1
							Continue While
						End If
						funSGXParameterWrite(uidoc, objFamilyInst, dblOffsetGround, dblOffsetDoor, 1, 1, intSGTotColumn, intSGTotRow, strSGID, strSGYRaster, True, strRoof, strSwitchGroupIDCopy)
						strLastSGID = strSGID
						bolMove = True
					End If
				Else
					' Later sections with a frame get a new frame instance of the sized type, plus
					' a junction box when one is listed.
					If bolFrame Then
						Dim objFamilyInstFrame As Autodesk.Revit.DB.FamilyInstance = Nothing
						objFamilyInstFrame = funSGFrameInsert(uidoc, strFrameName, xyzPlace, dblRotation, intSGTotColumn, intSGTotRow, NewLevel)
						If objFamilyInstFrame IsNot Nothing Then funSGFrameParameterWrite(uidoc, objFamilyInstFrame, dblOffsetGround, dblOffsetDoor, intSGTotColumn, intSGTotRow, strSGID, strFrameOrientation, strRoof, strSwitchGroupIDCopy)

						Dim objFamilyInstFrame1 As Autodesk.Revit.DB.FamilyInstance = Nothing
						strSystemFileName = strSGSystemAktuellPath & strTrennzeichen & clsIni.funXMLWertLesen(filSGSystemLastInsertXML.FullName, "Offset" & intAktuelleOffset, "JunctionBox").Trim
						If System.IO.File.Exists(strSystemFileName) Then
							myclsTinCommands = New clsTinCommands
							strSystemFileName = myclsTinCommands.funFamilyNameTranslate(strSystemFileName)
						Else
							strSystemFileName = ""
						End If
						If strSystemFileName <> "" Then
							objFamilyInstFrame1 = funSGJunctionBoxInsert(uidoc, strSystemFileName, xyzPlace, dblRotation, intSGTotColumn, intSGTotRow, NewLevel)
							If objFamilyInstFrame1 IsNot Nothing Then funSGJunctionBoxParameterWrite(uidoc, objFamilyInstFrame1, dblOffsetGround, dblOffsetDoor, intSGTotColumn, intSGTotRow, strSGID, strFrameOrientation, strRoof, strSwitchGroupIDCopy)
						End If
					End If
				End If

				' The loop variables are the shared intSGColumn and intSGRow fields. Cells are
				' read as "CO<column>-<row>"; for example, a 2x3 layout visits CO1-1, CO1-2,
				' CO1-3, CO2-1, CO2-2 and CO2-3.
				For intSGColumn = 1 To intSGTotColumn
					For intSGRow = 1 To intSGTotRow
						' Skips exactly one cell, the first, because the template already stands
						' in for it.
						If bolMove Then
							bolMove = False
							Continue For
						End If
						fiSearch = New IO.FileInfo(strSGSystemAktuellPath & strTrennzeichen & clsIni.funXMLWertLesen(filSGSystemLastInsertXML.FullName, "Offset" & intAktuelleOffset, "CO" & intSGColumn & "-" & intSGRow))
						' A missing cell file ends the whole section at that point. Continue While
						' jumps straight to the next section and leaves the remaining cells
						' unplaced.
						If fiSearch.Exists = False Then
							intAktuelleOffset += 1
							bolInsert = False
							Continue While
						Else
							myclsTinCommands = New clsTinCommands
							strRFANameTrans = myclsTinCommands.funFamilyNameTranslate(fiSearch.FullName)

							Dim cFamilyInstance As Autodesk.Revit.DB.FamilyInstance = Nothing
							If bolFrame Then
								' With a frame, cells are placed level-based; without one, they
								' are hosted on the level's plane reference.
								cFamilyInstance = funSGInsert(uidoc, strRFANameTrans, xyzPlace, dblRotation, NewLevel, False)
							Else
								cFamilyInstance = funSGInsert(uidoc, strRFANameTrans, xyzPlace, dblRotation, NewLevel, True)
							End If
							If cFamilyInstance IsNot Nothing Then
								' transfer shareparameter
								Try
									' Copies the parameter values defined in the .prb file for
									' this type onto the new instance. Failures are ignored so
									' placement goes on.
									Dim list As List(Of clsTinCommands_.SetParameters) = myclsTinCommands.funFamilyParameters(fiSearch.FullName, cFamilyInstance.Name)
									clsTinCommands_.funSetParameters(uidoc.Document, cFamilyInstance, list)
								Catch ex As Exception
								End Try

								If bolFrame Then
									funSGParameterWrite(uidoc, cFamilyInstance, bolFrame, dblOffsetGround, dblOffsetDoor, intSGColumn, intSGRow, intSGTotColumn, intSGTotRow, strSGID, strSGYRaster, strFrameOrientation, strRoof, strSwitchGroupIDCopy)
								Else
									' Without a frame, the first placed cell of a section whose
									' Offset differs from the previous one is written as a first
									' symbol at position 1,1. Two consecutive sections with equal
									' Offset values therefore share the previous first symbol.
									If strSGID <> strLastSGID Then
										strLastSGID = strSGID
										funSGXParameterWrite(uidoc, cFamilyInstance, dblOffsetGround, dblOffsetDoor, 1, 1, intSGTotColumn, intSGTotRow, strSGID, strSGYRaster, True, strRoof, strSwitchGroupIDCopy)
									Else
										funSGXParameterWrite(uidoc, cFamilyInstance, dblOffsetGround, dblOffsetDoor, intSGColumn, intSGRow, intSGTotColumn, intSGTotRow, strSGID, strSGYRaster, False, strRoof, strSwitchGroupIDCopy)
									End If
								End If
							End If
						End If
					Next
				Next
				intAktuelleOffset += 1
				' Every section after the first places new instances instead of reusing the
				' template.
				bolInsert = False
			End While
		End If

		' Reached after all sections, whatever was or was not placed.
		Return True
	End Function

	''' <summary>
	''' Copies the original instance in place, with a zero offset, and switches the copy to the
	''' first symbol found in the family named exactly strFamilyName. Returns Nothing when no such
	''' family exists, when the categories differ, or when the type change fails.
	''' </summary>
	Public Function funSGInsert(ByVal uidoc As Autodesk.Revit.UI.UIDocument, ByVal strFamilyName As String, ByVal objFamilyInstOrig As Autodesk.Revit.DB.FamilyInstance) As Autodesk.Revit.DB.FamilyInstance
		Dim collector As New Autodesk.Revit.DB.FilteredElementCollector(uidoc.Document)
		Dim oFamilySymbol As Autodesk.Revit.DB.FamilySymbol = Nothing
		Dim objFamilyInst As Autodesk.Revit.DB.FamilyInstance = Nothing
		Dim bolAddFamily As Boolean = False

		collector.OfClass(GetType(Autodesk.Revit.DB.FamilySymbol))
		For Each FamilySymbol As Autodesk.Revit.DB.FamilySymbol In collector
			If FamilySymbol.Family.Name = strFamilyName Then
				' The first symbol of the family is used whatever its size. Its name is also kept
				' in the shared strFamiliyTyp.
				strFamiliyTyp = FamilySymbol.Name
				oFamilySymbol = FamilySymbol
				bolAddFamily = True
				Exit For
			End If
		Next

		If bolAddFamily Then
			bolAddFamily = False
			Try
				If objFamilyInstOrig.Category.Name = oFamilySymbol.Category.Name Then
				Else
					Return Nothing
				End If
			Catch
				Return Nothing
			End Try

			Try
				oFamilySymbol.Activate()

				' CopyElement can return more than one id. Each copy whose type name differs is
				' switched, and the last one handled is returned.
				Dim ElementID As ICollection(Of Autodesk.Revit.DB.ElementId) = Autodesk.Revit.DB.ElementTransformUtils.CopyElement(uidoc.Document, objFamilyInstOrig.Id, New Autodesk.Revit.DB.XYZ(0, 0, 0))
				For Each elementid1 As Autodesk.Revit.DB.ElementId In ElementID
					Try
						objFamilyInst = uidoc.Document.GetElement(elementid1)
						If objFamilyInst.Name <> oFamilySymbol.Name Then
							uidoc.Document.GetElement(elementid1).ChangeTypeId(oFamilySymbol.Id)
							objFamilyInst = uidoc.Document.GetElement(elementid1)
						End If
					Catch
						objFamilyInst = Nothing
						Exit For
					End Try
				Next
			Catch ex As Exception
				MsgBox(ex.Message)
			End Try
		End If
		Return objFamilyInst
	End Function
	''' <summary>
	''' Places a new instance of the first symbol whose family name equals strFamilyName without its
	''' extension, so "A.rfa" and "A" both match. bolWorkplane True hosts it on the level's plane
	''' with reference direction BasisX; False creates a level-based non-structural instance.
	''' Returns Nothing when no family matches.
	''' </summary>
	Public Function funSGInsert(ByVal uidoc As Autodesk.Revit.UI.UIDocument, ByVal strFamilyName As String, ByVal xyzPlace As Autodesk.Revit.DB.XYZ, ByVal dblRotation As Double, ByVal lvl As Autodesk.Revit.DB.Level, ByVal bolWorkplane As Boolean) As Autodesk.Revit.DB.FamilyInstance
		'Mit Skizze oder mit Workplane
		Dim collector As New Autodesk.Revit.DB.FilteredElementCollector(uidoc.Document)
		Dim oFamilySymbol As Autodesk.Revit.DB.FamilySymbol = Nothing
		Dim objFamilyInst As Autodesk.Revit.DB.FamilyInstance = Nothing
		Dim bolAddFamily As Boolean = False


		collector.OfClass(GetType(Autodesk.Revit.DB.FamilySymbol))
		For Each FamilySymbol As Autodesk.Revit.DB.FamilySymbol In collector
			If FamilySymbol.Family.Name = System.IO.Path.GetFileNameWithoutExtension(strFamilyName) Then
				strFamiliyTyp = FamilySymbol.Name
				oFamilySymbol = FamilySymbol
				bolAddFamily = True
				Exit For
			End If
		Next

		If bolAddFamily Then
			bolAddFamily = False

			Try
				oFamilySymbol.Activate()

				If bolWorkplane Then
					objFamilyInst = uidoc.Document.Create.NewFamilyInstance(lvl.GetPlaneReference(), xyzPlace, Autodesk.Revit.DB.XYZ.BasisX, oFamilySymbol)
				Else
					objFamilyInst = uidoc.Document.Create.NewFamilyInstance(xyzPlace, oFamilySymbol, lvl, lvl, Autodesk.Revit.DB.Structure.StructuralType.NonStructural)
				End If
				If objFamilyInst IsNot Nothing Then
					Try
						' Rotation axis is a vertical line through the placement point. The 10
						' only gives the line a length, and the angle is dblRotation in radians. A
						' failed rotation is ignored, and the unrotated instance is still
						' returned.
						Dim FirstLine As Autodesk.Revit.DB.Line = Autodesk.Revit.DB.Line.CreateBound(xyzPlace, New Autodesk.Revit.DB.XYZ(xyzPlace.X, xyzPlace.Y, xyzPlace.Z + 10))
						Autodesk.Revit.DB.ElementTransformUtils.RotateElement(uidoc.Document, objFamilyInst.Id, FirstLine, dblRotation)
					Catch

					End Try
				End If
			Catch ex As Exception
				MsgBox(ex.Message)
			End Try
		End If

		Return objFamilyInst
	End Function

	''' <summary>
	''' Same as the work-plane overload, except the instance is hosted on hostFace at xyzPlace with
	''' BasisX as its reference direction.
	''' </summary>
	Public Function funSGInsert(ByVal uidoc As Autodesk.Revit.UI.UIDocument, ByVal strFamilyName As String, ByVal xyzPlace As Autodesk.Revit.DB.XYZ, ByVal dblRotation As Double, ByVal hostFace As Autodesk.Revit.DB.Reference, ByVal lvl As Autodesk.Revit.DB.Level) As Autodesk.Revit.DB.FamilyInstance
		Dim collector As New Autodesk.Revit.DB.FilteredElementCollector(uidoc.Document)
		Dim oFamilySymbol As Autodesk.Revit.DB.FamilySymbol = Nothing
		Dim objFamilyInst As Autodesk.Revit.DB.FamilyInstance = Nothing
		Dim bolAddFamily As Boolean = False

		collector.OfClass(GetType(Autodesk.Revit.DB.FamilySymbol))
		For Each FamilySymbol As Autodesk.Revit.DB.FamilySymbol In collector
			If FamilySymbol.Family.Name = System.IO.Path.GetFileNameWithoutExtension(strFamilyName) Then
				strFamiliyTyp = FamilySymbol.Name
				oFamilySymbol = FamilySymbol
				bolAddFamily = True
				Exit For
			End If
		Next

		If bolAddFamily Then
			bolAddFamily = False

			Try
				oFamilySymbol.Activate()
				objFamilyInst = uidoc.Document.Create.NewFamilyInstance(hostFace, xyzPlace, Autodesk.Revit.DB.XYZ.BasisX, oFamilySymbol)
				If objFamilyInst IsNot Nothing Then
					Try
						Dim FirstLine As Autodesk.Revit.DB.Line = Autodesk.Revit.DB.Line.CreateBound(xyzPlace, New Autodesk.Revit.DB.XYZ(xyzPlace.X, xyzPlace.Y, xyzPlace.Z + 10))
						Autodesk.Revit.DB.ElementTransformUtils.RotateElement(uidoc.Document, objFamilyInst.Id, FirstLine, dblRotation)
					Catch

					End Try
				End If
			Catch ex As Exception
				MsgBox(ex.Message)
			End Try
		End If

		Return objFamilyInst
	End Function

	''' <summary>
	''' Places a frame for a layout of the given size. The family name comes from
	''' funFamilyNameTranslate, falling back to the file name without extension when that is empty.
	''' The type must contain "&lt;columns&gt;x&lt;rows&gt;", for example "3x2" for 3 columns and 2
	''' rows. Returns Nothing when no such type exists.
	''' </summary>
	Public Function funSGFrameInsert(ByVal uidoc As Autodesk.Revit.UI.UIDocument, ByVal strFamilyName As String, ByVal xyzPlace As Autodesk.Revit.DB.XYZ, ByVal dblRotation As Double, ByVal intTotColumn As Integer, ByVal intTotRow As Integer, ByVal lvl As Autodesk.Revit.DB.Level) As Autodesk.Revit.DB.FamilyInstance
		Dim collector As New Autodesk.Revit.DB.FilteredElementCollector(uidoc.Document)
		Dim oFamilySymbol As Autodesk.Revit.DB.FamilySymbol = Nothing
		Dim objFamilyInst As Autodesk.Revit.DB.FamilyInstance = Nothing
		Dim bolAddFamily As Boolean = False

		myclsTinCommands = New clsTinCommands
		strRFANameTrans = ""
		strRFANameTrans = myclsTinCommands.funFamilyNameTranslate(strFamilyName)
		If strRFANameTrans = "" Then strRFANameTrans = System.IO.Path.GetFileNameWithoutExtension(strFamilyName)

		collector.OfClass(GetType(Autodesk.Revit.DB.FamilySymbol))
		For Each FamilySymbol As Autodesk.Revit.DB.FamilySymbol In collector
			If FamilySymbol.Family.Name = strRFANameTrans Then
				If FamilySymbol.Name.IndexOf(intTotColumn.ToString & "x" & intTotRow.ToString) = -1 Then

				Else
					oFamilySymbol = FamilySymbol
					strFamiliyTyp = FamilySymbol.Name
					bolAddFamily = True
					Exit For
				End If
			End If
		Next

		If bolAddFamily Then
			bolAddFamily = False

			Try
				oFamilySymbol.Activate()

				objFamilyInst = uidoc.Document.Create.NewFamilyInstance(xyzPlace, oFamilySymbol, lvl, lvl, Autodesk.Revit.DB.Structure.StructuralType.NonStructural)

				If objFamilyInst IsNot Nothing Then
					Try
						Dim FirstLine As Autodesk.Revit.DB.Line = Autodesk.Revit.DB.Line.CreateBound(xyzPlace, New Autodesk.Revit.DB.XYZ(xyzPlace.X, xyzPlace.Y, xyzPlace.Z + 10))
						Autodesk.Revit.DB.ElementTransformUtils.RotateElement(uidoc.Document, objFamilyInst.Id, FirstLine, dblRotation)
					Catch

					End Try
				End If
			Catch ex As Exception
				MsgBox(ex.Message)
			End Try
		End If
		Return objFamilyInst
	End Function

	''' <summary>
	''' Places a junction box of the given size. strFamilyName must already be the translated family
	''' name, because it is compared to Family.Name as is. Types are chosen by the same
	''' "&lt;columns&gt;x&lt;rows&gt;" substring rule as frames.
	''' </summary>
	Public Function funSGJunctionBoxInsert(ByVal uidoc As Autodesk.Revit.UI.UIDocument, ByVal strFamilyName As String, ByVal xyzPlace As Autodesk.Revit.DB.XYZ, ByVal dblRotation As Double, ByVal intTotColumn As Integer, ByVal intTotRow As Integer, ByVal lvl As Autodesk.Revit.DB.Level) As Autodesk.Revit.DB.FamilyInstance
		Dim collector As New Autodesk.Revit.DB.FilteredElementCollector(uidoc.Document)
		Dim oFamilySymbol As Autodesk.Revit.DB.FamilySymbol = Nothing
		Dim objFamilyInst As Autodesk.Revit.DB.FamilyInstance = Nothing
		Dim bolAddFamily As Boolean = False

		collector.OfClass(GetType(Autodesk.Revit.DB.FamilySymbol))
		For Each FamilySymbol As Autodesk.Revit.DB.FamilySymbol In collector
			If FamilySymbol.Family.Name = strFamilyName Then
				If FamilySymbol.Name.IndexOf(intTotColumn.ToString & "x" & intTotRow.ToString) = -1 Then

				Else
					oFamilySymbol = FamilySymbol
					strFamiliyTyp = FamilySymbol.Name
					bolAddFamily = True
					Exit For
				End If
			End If
		Next

		If bolAddFamily Then
			bolAddFamily = False

			Try
				oFamilySymbol.Activate()

				objFamilyInst = uidoc.Document.Create.NewFamilyInstance(xyzPlace, oFamilySymbol, lvl, lvl, Autodesk.Revit.DB.Structure.StructuralType.NonStructural)
				If objFamilyInst IsNot Nothing Then
					Try
						Dim FirstLine As Autodesk.Revit.DB.Line = Autodesk.Revit.DB.Line.CreateBound(xyzPlace, New Autodesk.Revit.DB.XYZ(xyzPlace.X, xyzPlace.Y, xyzPlace.Z + 10))
						Autodesk.Revit.DB.ElementTransformUtils.RotateElement(uidoc.Document, objFamilyInst.Id, FirstLine, dblRotation)
					Catch

					End Try
				End If
			Catch ex As Exception
				MsgBox(ex.Message)
			End Try
		End If
		Return objFamilyInst
	End Function

	''' <summary>
	''' Writes the layout parameters of one cell in a frame-based group. It sets the base-level
	''' offset, then walks every parameter of the instance and sets those whose names it knows,
	''' using strSGInsertDirection ("L", "M" or "R") to choose signs. Returns True, and Nothing for
	''' a Nothing instance.
	''' </summary>
	Public Function funSGParameterWrite(ByVal uidoc As Autodesk.Revit.UI.UIDocument, ByVal objFamilyInst As Autodesk.Revit.DB.FamilyInstance, ByVal bolFrame As Boolean, ByVal dblOffsetGround As Double, ByVal dblOffsetDoor As Double, ByVal intColumn As Integer, ByVal intRow As Integer, ByVal intTotColumn As Integer, ByVal intTotRow As Integer, ByVal strOffset As String, ByVal strYRaster As String, ByVal strAdjustment As String, ByVal strRoof As String, ByVal strSwitchGroupId As String) As Boolean
		If objFamilyInst Is Nothing Then
			Return Nothing
		End If

		Dim bipOffset As Autodesk.Revit.DB.BuiltInParameter = Autodesk.Revit.DB.BuiltInParameter.FAMILY_BASE_LEVEL_OFFSET_PARAM
		Try
			Try
				Dim param2 As Autodesk.Revit.DB.Parameter = objFamilyInst.get_Parameter(bipOffset)
				If param2 IsNot Nothing AndAlso Not param2.IsReadOnly Then
					If bolFrame Then
						' SetValueString reads the text in the document's display units. With a
						' frame the value is ground plus section offset, for example 0 and "1200"
						' give "1200". A blank or non-numeric offset makes CInt raise, and the
						' error is shown.
						param2.SetValueString(CStr(dblOffsetGround + CInt(strOffset)))
					Else
						param2.SetValueString(CStr(dblOffsetGround))
					End If
				End If
			Catch H As Exception
				MsgBox(H.Message)
			End Try
			' The row becomes 0-based here. The column stays 1-based, and each case subtracts 1
			' itself.
			intRow -= 1
			Try
				For Each param As Autodesk.Revit.DB.Parameter In objFamilyInst.Parameters
					Dim bolParamSet As Boolean = False
					Dim strParamSet As String = "0"

					Dim IntColumnTemp As Integer = intColumn - 1
					Select Case param.Definition.Name
						' The X position is the 0-based column. For "L" it is mirrored to
						' negative: with 3 columns, column 1 gives -(3-1-0) = -2 and column 3
						' gives 0. "M" and "R" keep 0, 1, 2.
						Case "tin_2D_X_Offset"
							bolParamSet = True
							IntColumnTemp = intColumn - 1
							Select Case strSGInsertDirection
								Case "L"
									IntColumnTemp = -(intTotColumn - 1 - IntColumnTemp)
								Case "M"

								Case "R"

							End Select
							strParamSet = IntColumnTemp
						Case "tin_3D_X_Offset"
							bolParamSet = True
							IntColumnTemp = intColumn - 1
							Select Case strSGInsertDirection
								Case "L"
									IntColumnTemp = -(intTotColumn - 1 - IntColumnTemp)
								Case "M"

								Case "R"

							End Select
							strParamSet = IntColumnTemp
						Case "tin_2D_Y_Offset"
							bolParamSet = True
							If bolFrame Then
								' Integer plus String is numeric addition here. For example, row 2
								' (0-based 1) with YRaster "4" gives 5.
								strParamSet = intRow + strYRaster
							Else
								strParamSet = intRow + strYRaster
							End If
						Case "tin_3D_Y_Offset"
							bolParamSet = True
							strParamSet = intRow
						' "Center" shifts by half of (columns - 1): positive for "L" and negative
						' otherwise. For example, 4 columns give 1.5 or -1.5. More than 6 columns
						' matches no case and keeps "0".
						Case "tin_Position_adjustment"
							'Center/None 
							bolParamSet = True
							If strAdjustment = "Center" Then
								Select Case intTotColumn
									Case 1
										strParamSet = 0
									Case 2
										If strSGInsertDirection = "L" Then
											strParamSet = 0.5
										Else
											strParamSet = -0.5
										End If
									Case 3
										If strSGInsertDirection = "L" Then
											strParamSet = 1
										Else
											strParamSet = -1
										End If
									Case 4
										If strSGInsertDirection = "L" Then
											strParamSet = 1.5
										Else
											strParamSet = -1.5
										End If
									Case 5
										If strSGInsertDirection = "L" Then
											strParamSet = 2
										Else
											strParamSet = -2
										End If
									Case 6
										If strSGInsertDirection = "L" Then
											strParamSet = 2.5
										Else
											strParamSet = -2.5
										End If
								End Select
							Else
								strParamSet = 0
							End If
						Case "tin_Door_Offset"
							'L->-strOffsetDoor 
							'M->0
							'R->strOffsetDoor
							bolParamSet = True
							' Door offset sign by direction: "L" negative, "R" positive, "M" 0.
							' Any other direction leaves the default "0".
							Select Case strSGInsertDirection
								Case "L"
									strParamSet = -CDbl(dblOffsetDoor.ToString)
								Case "M"
									strParamSet = 0
								Case "R"
									strParamSet = dblOffsetDoor.ToString
							End Select
						Case "tin_SwitchGroup_ID"
							bolParamSet = True
							strParamSet = strSwitchGroupId
						Case "tin_SwitchGroup_Pos"
							bolParamSet = True
							' Concatenates the 0-based row and the 1-based column: row 2, column 3
							' gives "13".
							strParamSet = intRow.ToString & intColumn.ToString
						Case "tin_Decke"
							bolParamSet = True
							strParamSet = strRoof
						Case "2DX_Offsetfaktor"
							bolParamSet = True
							IntColumnTemp = intColumn
							' The 2D X factor is the negative 1-based column, while the Z factors
							' below use the negative 0-based row.
							strParamSet = -IntColumnTemp
						Case "2DY_Offsetfaktor"
							bolParamSet = True
							strParamSet = intRow
						Case "CAx_Z_Niveau_Offsetfaktor"
							bolParamSet = True
							strParamSet = -intRow
						Case "3DZ_Niveau_Offsetfaktor"
							bolParamSet = True
							strParamSet = -intRow
						Case "EckOffset"
							'L-> strOffsetDoor plus 
							'M-> 0
							'R-> strOffsetDoor
							bolParamSet = True
							Select Case strSGInsertDirection
								Case "L"
									' For "L" the corner offset grows by 250 for each column
									' beyond the first. For example, a door offset of 100 with 3
									' columns gives 600. "R" uses the negative door offset.
									strParamSet = dblOffsetDoor + ((intTotColumn - 1) * 250)
								Case "M"
									strParamSet = 0
								Case "R"
									strParamSet = -dblOffsetDoor
							End Select
						Case "Niveau"
							bolParamSet = True
							strParamSet = strOffset
					End Select

					' Read-only parameters are skipped. Doubles go through SetValueString, in
					' display units, and integers through CInt; blank numeric text becomes "0". A
					' failure on one parameter is shown and the loop continues with the next.
					If bolParamSet Then
						bolParamSet = False
						Try
							If param.IsReadOnly = False Then
								Select Case param.StorageType
									Case Autodesk.Revit.DB.StorageType.Double
										If strParamSet = "" Then strParamSet = "0"
										param.SetValueString(strParamSet)
									Case Autodesk.Revit.DB.StorageType.String
										param.Set(strParamSet)
									Case Autodesk.Revit.DB.StorageType.Integer
										If strParamSet = "" Then strParamSet = "0"
										param.Set(CInt(strParamSet))
									Case Else
										param.Set(strParamSet)
								End Select
							End If
						Catch exp As Exception
							MsgBox(exp.Message)
						End Try
					End If
				Next
			Catch ex As Exception
				MsgBox(ex.Message)
			End Try
		Catch ex As Exception
			MsgBox(ex.Message)
		End Try
		Return True
	End Function

	''' <summary>
	''' Writes the parameters of one cell in a frameless group. The first symbol of a section
	''' carries the "Rahmen" counts and "Kombirahmen setzen" = 1, while the other cells get counts
	''' of 1 and offsets from their 0-based position. The base-level offset gets only
	''' dblOffsetGround, with no section offset added.
	''' </summary>
	Public Function funSGXParameterWrite(ByVal uidoc As Autodesk.Revit.UI.UIDocument, ByVal objFamilyInst As Autodesk.Revit.DB.FamilyInstance, ByVal dblOffsetGround As Double, ByVal dblOffsetDoor As Double, ByVal intColumn As Integer, ByVal intRow As Integer, ByVal intTotColumn As Integer, ByVal intTotRow As Integer, ByVal strOffset As String, ByVal strYRaster As String, ByVal bolFirstSymbol As Boolean, ByVal strRoof As String, ByVal strSwitchGroupId As String) As Boolean
		If objFamilyInst Is Nothing Then
			Return Nothing
		End If

		Dim bipOffset As Autodesk.Revit.DB.BuiltInParameter = Autodesk.Revit.DB.BuiltInParameter.FAMILY_BASE_LEVEL_OFFSET_PARAM
		Try
			Try
				Dim param2 As Autodesk.Revit.DB.Parameter = objFamilyInst.get_Parameter(bipOffset)
				If param2 IsNot Nothing AndAlso Not param2.IsReadOnly Then
					param2.SetValueString(CStr(dblOffsetGround))
				End If
			Catch H As Exception
				MsgBox(H.Message)
			End Try
			Dim strTempRow As String = intRow
			intRow -= 1
			' Both row and column are 0-based from here on. A first symbol, called with 1,1,
			' therefore sits at 0,0.
			intColumn -= 1

			Try
				For Each param As Autodesk.Revit.DB.Parameter In objFamilyInst.Parameters
					Dim bolParamSet As Boolean = False
					Dim strParamSet As String = "0"

					Dim IntColumnTemp As Integer = intColumn
					Select Case param.Definition.Name
						Case "tin_SwitchGroup_ID"
							bolParamSet = True
							strParamSet = strSwitchGroupId
						Case "tin_Decke"
							bolParamSet = True
							strParamSet = strRoof
						Case "Niveau"
							bolParamSet = True
							strParamSet = strOffset
						' The first symbol carries the column count: positive for "L", negative
						' for "M" and "R". For example, 3 columns give 3 or -3.
						Case "Rahmen X Anzahl"
							bolParamSet = True
							If bolFirstSymbol Then
								Select Case strSGInsertDirection
									Case "L"
										strParamSet = intTotColumn
									Case "M"
										strParamSet = -intTotColumn
									Case "R"
										strParamSet = -intTotColumn
								End Select
							Else
								strParamSet = 1
							End If
						Case "Rahmen Z Anzahl"
							bolParamSet = True
							If bolFirstSymbol Then
								Select Case strSGInsertDirection
									Case "L"
										strParamSet = -intTotRow
									Case "M"
										strParamSet = -intTotRow
									Case "R"
										strParamSet = -intTotRow
								End Select
							Else
								strParamSet = 1
							End If
						Case "Kombirahmen setzen"
							bolParamSet = True
							If bolFirstSymbol Then
								strParamSet = 1
							Else
								strParamSet = 0
							End If
						' "L" gets the door offset and "R" its negative; "M" gets 0.
						Case "Eckversatz"
							bolParamSet = True
							Select Case strSGInsertDirection
								Case "L"
									strParamSet = dblOffsetDoor
								Case "M"
									strParamSet = 0
								Case "R"
									strParamSet = -dblOffsetDoor
							End Select
						' Other cells use the 0-based column, positive for "L" and negative
						' otherwise. For example, column 3 for "R" gives -2.
						Case "2DX_Versatzfaktor"
							bolParamSet = True
							If bolFirstSymbol Then
								strParamSet = 0
							Else
								Select Case strSGInsertDirection
									Case "L"
										strParamSet = intColumn
									Case "M"
										strParamSet = -intColumn
									Case "R"
										strParamSet = -intColumn
								End Select
							End If
						Case "CAx_2DX_Versatzfaktor"
							bolParamSet = True
							If bolFirstSymbol Then
								strParamSet = 0
							Else
								strParamSet = -intColumn
							End If
						Case "2DY_Versatzfaktor"
							bolParamSet = True
							' Row plus section raster, for example 0-based row 2 with YRaster "4"
							' gives 6.
							strParamSet = intRow + strYRaster
						Case "CAx_2DY_Versatzfaktor"
							bolParamSet = True
							strParamSet = intRow + strYRaster
						Case "CAx_Z_Niveau_Versatzfaktor"
							bolParamSet = True
							If bolFirstSymbol Then
								strParamSet = 0
							Else
								strParamSet = -intRow
							End If
						Case "3DZ_Niveau_Versatzfaktor"
							bolParamSet = True
							If bolFirstSymbol Then
								strParamSet = 0
							Else
								strParamSet = -intRow
							End If
					End Select

					' Same typed write as in funSGParameterWrite: read-only parameters are skipped
					' and each failure is shown on its own.
					If bolParamSet Then
						bolParamSet = False
						Try
							If param.IsReadOnly = False Then
								Select Case param.StorageType
									Case Autodesk.Revit.DB.StorageType.Double
										If strParamSet = "" Then strParamSet = "0"
										param.SetValueString(strParamSet)
									Case Autodesk.Revit.DB.StorageType.String
										param.Set(strParamSet)
									Case Autodesk.Revit.DB.StorageType.Integer
										If strParamSet = "" Then strParamSet = "0"
										param.Set(CInt(strParamSet))
									Case Else
										param.Set(strParamSet)
								End Select
							End If
						Catch exp As Exception
							MsgBox(exp.Message)
						End Try
					End If
				Next
			Catch ex As Exception
				MsgBox(ex.Message)
			End Try
		Catch ex As Exception
			MsgBox(ex.Message)
		End Try
		Return True
	End Function

	''' <summary>
	''' Writes the parameters of a frame instance. Sizes are reduced by 1, and the column is negated
	''' for "L": 3 columns and 2 rows give tin_3D_X_Offset -2 for "L" (2 otherwise) and
	''' tin_3D_Y_Offset 1. The "Rahmen" counts are always the negative full sizes, and the offset
	''' factors are 0.
	''' </summary>
	Public Function funSGFrameParameterWrite(ByVal uidoc As Autodesk.Revit.UI.UIDocument, ByVal objFamilyInst As Autodesk.Revit.DB.FamilyInstance, ByVal dblOffsetGround As Double, ByVal dblOffsetDoor As Double, ByVal intTotColumn As Integer, ByVal intTotRow As Integer, ByVal strOffset As String, ByVal strAdjustment As String, ByVal strRoof As String, ByVal strSwitchGroupId As String) As Boolean
		If objFamilyInst Is Nothing Then
			Return Nothing
		End If

		Dim intOrigTotColumn As Integer = intTotColumn
		Dim intOrigTotRow As Integer = intTotRow
		intTotColumn = intTotColumn - 1
		intTotRow = intTotRow - 1
		Dim bipOffset As Autodesk.Revit.DB.BuiltInParameter = Autodesk.Revit.DB.BuiltInParameter.FAMILY_BASE_LEVEL_OFFSET_PARAM
		Try
			Select Case strSGInsertDirection
				Case "L"
					intTotColumn = -intTotColumn
				Case "M"

				Case "R"

			End Select

			Try
				Dim param2 As Autodesk.Revit.DB.Parameter = objFamilyInst.get_Parameter(bipOffset)
				If param2 IsNot Nothing AndAlso Not param2.IsReadOnly Then
					' Ground plus section offset in display units. A blank strOffset makes CInt
					' raise, and the error is shown.
					param2.SetValueString(CStr(dblOffsetGround + CInt(strOffset)))
				End If
			Catch H As Exception
				MsgBox(H.Message)
			End Try
			Try
				For Each param As Autodesk.Revit.DB.Parameter In objFamilyInst.Parameters
					Dim bolParamSet As Boolean = False
					Dim strParamSet As String = "0"

					Select Case param.Definition.Name
						Case "tin_3D_X_Offset"
							bolParamSet = True
							strParamSet = intTotColumn
						Case "tin_3D_Y_Offset"
							bolParamSet = True
							strParamSet = intTotRow
						Case "tin_Position_adjustment"
							'Center/None 
							bolParamSet = True
							If strAdjustment = "Center" Then
								Select Case intOrigTotColumn
									Case 1
										strParamSet = 0
									Case 2
										If strSGInsertDirection = "L" Then
											strParamSet = 0.5
										Else
											strParamSet = -0.5
										End If
									Case 3
										If strSGInsertDirection = "L" Then
											strParamSet = 1
										Else
											strParamSet = -1
										End If
									Case 4
										If strSGInsertDirection = "L" Then
											strParamSet = 1.5
										Else
											strParamSet = -1.5
										End If
									Case 5
										If strSGInsertDirection = "L" Then
											strParamSet = 2
										Else
											strParamSet = -2
										End If
									Case 6
										If strSGInsertDirection = "L" Then
											strParamSet = 2.5
										Else
											strParamSet = -2.5
										End If
								End Select
							Else
								strParamSet = 0
							End If
						Case "tin_Door_Offset"
							'L->-strOffsetDoor 
							'M->0
							'R->strOffsetDoor
							bolParamSet = True
							Select Case strSGInsertDirection
								Case "L"
									strParamSet = -CDbl(dblOffsetDoor.ToString)
								Case "M"
									strParamSet = 0
								Case "R"
									strParamSet = dblOffsetDoor.ToString
							End Select
						Case "tin_Symbol_Visibility"
							bolParamSet = True
							strParamSet = 0
						Case "tin_SwitchGroup_ID"
							bolParamSet = True
							strParamSet = strSwitchGroupId
						' Listed without a body, so tin_SwitchGroup_Pos on a frame keeps whatever
						' value it had.
						Case "tin_SwitchGroup_Pos"
						Case "tin_Decke"
							bolParamSet = True
							strParamSet = strRoof

						Case "Rahmen X Anzahl"
							bolParamSet = True
							Select Case strSGInsertDirection
								Case "L"
									strParamSet = -intOrigTotColumn
								Case "M"
									strParamSet = -intOrigTotColumn
								Case "R"
									strParamSet = -intOrigTotColumn
							End Select
						Case "Rahmen Z Anzahl"
							bolParamSet = True
							Select Case strSGInsertDirection
								Case "L"
									strParamSet = -intOrigTotRow
								Case "M"
									strParamSet = -intOrigTotRow
								Case "R"
									strParamSet = -intOrigTotRow
							End Select
						Case "Kombirahmen setzen"
							bolParamSet = True
							strParamSet = "1"
						Case "EckOffset"
							bolParamSet = True
							Select Case strSGInsertDirection
								Case "L"
									' Same corner rule as for cells: for "L", 250 per extra column
									' is added to the door offset.
									strParamSet = dblOffsetDoor + ((intOrigTotColumn - 1) * 250)
								Case "M"
									strParamSet = 0
								Case "R"
									strParamSet = -CDbl(dblOffsetDoor.ToString)
							End Select
						Case "Niveau"
							bolParamSet = True
							strParamSet = strOffset
						Case "2DX_Offsetfaktor"
							bolParamSet = True
							strParamSet = 0
						Case "2DY_Offsetfaktor"
							bolParamSet = True
							strParamSet = 0
						Case "CAx_Z_Niveau_Offsetfaktor"
							bolParamSet = True
							strParamSet = 0
						Case "3DZ_Niveau_Offsetfaktor"
							bolParamSet = True
							strParamSet = 0
					End Select

					If bolParamSet Then
						bolParamSet = False
						Try
							If param.IsReadOnly = False Then
								Select Case param.StorageType
									Case Autodesk.Revit.DB.StorageType.Double
										If strParamSet = "" Then strParamSet = "0"
										param.SetValueString(strParamSet)
									Case Autodesk.Revit.DB.StorageType.String
										param.Set(strParamSet)
									Case Autodesk.Revit.DB.StorageType.Integer
										If strParamSet = "" Then strParamSet = "0"
										param.Set(CInt(strParamSet))
									Case Else
										param.Set(strParamSet)
								End Select
							End If
						Catch exp As Exception
							MsgBox(exp.Message)
						End Try
					End If
				Next
			Catch ex As Exception
				MsgBox(ex.Message)
			End Try
		Catch ex As Exception
			MsgBox(ex.Message)
		End Try
		Return True
	End Function
	''' <summary>
	''' Same as funSGFrameParameterWrite, minus the "Rahmen", "Kombirahmen setzen", "EckOffset",
	''' "Niveau" and offset-factor cases. A blank strOffset is treated as 0 before CInt, so it does
	''' not raise.
	''' </summary>
	Public Function funSGJunctionBoxParameterWrite(ByVal uidoc As Autodesk.Revit.UI.UIDocument, ByVal objFamilyInst As Autodesk.Revit.DB.FamilyInstance, ByVal dblOffsetGround As Double, ByVal dblOffsetDoor As Double, ByVal intTotColumn As Integer, ByVal intTotRow As Integer, ByVal strOffset As String, ByVal strAdjustment As String, ByVal strRoof As String, ByVal strSwitchGroupId As String) As Boolean
		If objFamilyInst Is Nothing Then
			Return Nothing
		End If

		Dim intOrigTotColumn As Integer = intTotColumn
		Dim intOrigTotRow As Integer = intTotRow
		intTotColumn = intTotColumn - 1
		intTotRow = intTotRow - 1
		Dim bipOffset As Autodesk.Revit.DB.BuiltInParameter = Autodesk.Revit.DB.BuiltInParameter.FAMILY_BASE_LEVEL_OFFSET_PARAM
		Try
			Select Case strSGInsertDirection
				Case "L"
					intTotColumn = -intTotColumn
				Case "M"

				Case "R"

			End Select

			If strOffset = "" Then strOffset = "0"
			Try
				Dim param2 As Autodesk.Revit.DB.Parameter = objFamilyInst.get_Parameter(bipOffset)
				If param2 IsNot Nothing AndAlso Not param2.IsReadOnly Then
					param2.SetValueString(CStr(dblOffsetGround + CInt(strOffset)))
				End If
			Catch H As Exception
				MsgBox(H.Message)
			End Try
			Try
				For Each param As Autodesk.Revit.DB.Parameter In objFamilyInst.Parameters
					Dim bolParamSet As Boolean = False
					Dim strParamSet As String = "0"

					Select Case param.Definition.Name
						Case "tin_3D_X_Offset"
							bolParamSet = True
							' The negated 0-based column for "L", for example -2 for 3 columns.
							strParamSet = intTotColumn
						Case "tin_3D_Y_Offset"
							bolParamSet = True
							strParamSet = intTotRow
						Case "tin_Position_adjustment"
							'Center/None 
							bolParamSet = True
							If strAdjustment = "Center" Then
								Select Case intOrigTotColumn
									Case 1
										strParamSet = 0
									Case 2
										If strSGInsertDirection = "L" Then
											strParamSet = 0.5
										Else
											strParamSet = -0.5
										End If
									Case 3
										If strSGInsertDirection = "L" Then
											strParamSet = 1
										Else
											strParamSet = -1
										End If
									Case 4
										If strSGInsertDirection = "L" Then
											strParamSet = 1.5
										Else
											strParamSet = -1.5
										End If
									Case 5
										If strSGInsertDirection = "L" Then
											strParamSet = 2
										Else
											strParamSet = -2
										End If
									Case 6
										If strSGInsertDirection = "L" Then
											strParamSet = 2.5
										Else
											strParamSet = -2.5
										End If
								End Select
							Else
								strParamSet = 0
							End If
						Case "tin_Door_Offset"
							'L->-strOffsetDoor 
							'M->0
							'R->strOffsetDoor
							bolParamSet = True
							Select Case strSGInsertDirection
								Case "L"
									strParamSet = -CDbl(dblOffsetDoor.ToString)
								Case "M"
									strParamSet = 0
								Case "R"
									strParamSet = dblOffsetDoor.ToString
							End Select
						Case "tin_Symbol_Visibility"
							bolParamSet = True
							strParamSet = 0
						Case "tin_SwitchGroup_ID"
							bolParamSet = True
							strParamSet = strSwitchGroupId
						Case "tin_SwitchGroup_Pos"
						Case "tin_Decke"
							bolParamSet = True
							strParamSet = strRoof
					End Select

					If bolParamSet Then
						bolParamSet = False
						Try
							If param.IsReadOnly = False Then
								Select Case param.StorageType
									Case Autodesk.Revit.DB.StorageType.Double
										If strParamSet = "" Then strParamSet = "0"
										param.SetValueString(strParamSet)
									Case Autodesk.Revit.DB.StorageType.String
										param.Set(strParamSet)
									Case Autodesk.Revit.DB.StorageType.Integer
										If strParamSet = "" Then strParamSet = "0"
										param.Set(CInt(strParamSet))
									Case Else
										param.Set(strParamSet)
								End Select
							End If
						Catch exp As Exception
							MsgBox(exp.Message)
						End Try
					End If
				Next
			Catch ex As Exception
				MsgBox(ex.Message)
			End Try
		Catch ex As Exception
			MsgBox(ex.Message)
		End Try
		Return True
	End Function

End Class
