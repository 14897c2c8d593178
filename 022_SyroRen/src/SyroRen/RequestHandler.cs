/*
 * Imports opening elements from a SQLite database into the active Revit document, and can also
 * select elements that were imported earlier. Execute runs each queued request.
 * ImportElementsFromDatabase prepares a batch: it resets the counters, offers to reset rows whose
 * imported element is gone, attaches FailuresProcessor, loads families that are needed but not
 * present, and writes a read-only "_org" copy of the database. It then queues the batch again as
 * ImportElement. Each ImportElement call handles one item through CreateElement and raises the
 * event once more, so the batch runs as a chain of calls; once the list is empty, it resolves the
 * overlaps that FailuresProcessor recorded in the shared static dictionary and shows a summary.
 * The static counters and overlappingElements carry state from one call to the next, and EndImport
 * undoes the batch setup once.
 */
using LanvaRen;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using SyroRen.Resources;
using VelvaTro_Utils;
using log4net;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using XYZ = Autodesk.Revit.DB.XYZ;
using Form = System.Windows.Forms.Form;
using View = Autodesk.Revit.DB.View;


namespace SyroRen
{
	/// <summary>
	/// Revit calls Execute on its API thread whenever the external event is raised, so every change
	/// to the document and every dialog here runs inside that call.
	/// </summary>
	public class RequestHandler : IExternalEventHandler
	{
		/// <summary>
		/// Millimetres per foot, the factor between Revit's internal foot length unit and
		/// millimetres.
		/// </summary>
		private const double FT2MM = 304.8;

		/// <summary>
		/// Tolerance for comparing floating-point values.
		/// </summary>
		private const double EPS = 0.0000001;

		/// <summary>
		/// Static, because each item of a batch is handled in a separate Execute call. Preparing a
		/// batch sets it to zero, CreateElement raises it for each deleted element, and the final
		/// summary reports it.
		/// </summary>
		private static int I_del;

		/// <summary>
		/// Raised by InsertDatabaseRow for each new instance it places, counted even when the
		/// database update afterwards fails.
		/// </summary>
		private static int I_new;

		/// <summary>
		/// Raised by UpdateDatabaseRow for each existing instance it changes.
		/// </summary>
		private static int I_mod;

		/// <summary>
		/// Becomes true only when a batch attaches FailuresProcessor and removes the
		/// selection-changed event. It lets EndImport undo both exactly once, however many of the
		/// finish, cancel and error paths reach it.
		/// </summary>
		private static bool importHandlerActive;

		private static readonly ILog log = LogManager.GetLogger(typeof(RequestHandler));

		/// <summary>
		/// Maps the first id of a DuplicateInstances failure to the second one. FailuresProcessor
		/// fills it during element transactions, and it is cleared before each batch, so it only
		/// ever holds the pairs from the current run.
		/// </summary>
		private static Dictionary<ElementId, ElementId> overlappingElements = new Dictionary<ElementId, ElementId>();

		private Data m_data = new Data();

		/// <summary>
		/// The queued request. Execute reads it, and the import puts its own follow-up request back
		/// here with MakeXRequest before it raises the event.
		/// </summary>
		public Request Request { get; } = new Request();

		/// <summary>
		/// Name Revit reports for this external event handler.
		/// </summary>
		public string GetName()
		{
			return VelvaTro.RequestHandlerName;
		}

		/// <summary>
		/// Runs its teardown only while a batch is active and then clears the flag, so a second
		/// call does nothing. It detaches FailuresProcessor and adds back the selection-changed
		/// event that was removed when the batch started.
		/// </summary>
		private static void EndImport(Autodesk.Revit.ApplicationServices.Application application)
		{
			if (!importHandlerActive)
			{
				return;
			}
			importHandlerActive = false;
			application.FailuresProcessing -= FailuresProcessor;
			App.ThisApp.addSelectionChangedEvent();
		}

		/// <summary>
		/// Any exception is written to Trace and not passed on to Revit. The finally block wakes
		/// the read form after every call, whichever branch ran and whether or not it failed.
		/// </summary>
		public void Execute(UIApplication uiapp)
		{
			try
			{
				UIDocument activeUIDocument = uiapp.ActiveUIDocument;
				Autodesk.Revit.ApplicationServices.Application application = uiapp.Application;
				Document document = activeUIDocument.Document;
				ExchangeRequest exchangeRequest = Request.Take();
				_ = App.ThisApp.FileName;
				RequestId reqId = exchangeRequest.ReqId;
				// A request of None does nothing here, but the form is still woken in the finally
				// block.
				if (reqId != RequestId.None)
				{
					switch (reqId)
					{
					// Elements are looked up by ImportedUniqueId, and items whose element is no
					// longer in the document are skipped. The elements found replace the current
					// selection and are zoomed into.
					case RequestId.HighlightImportedElements:
						{
							ICollection<ElementId> collection = new List<ElementId>();
							foreach (DataItem sel in exchangeRequest.SelListe)
							{
								Element element = document.GetElement(sel.ImportedUniqueId);
								if (element != null)
								{
									collection.Add(element.Id);
								}
							}
							activeUIDocument.Selection.SetElementIds(collection);
							activeUIDocument.ShowElements(collection);
							activeUIDocument.RefreshActiveView();
							break;
						}
					case RequestId.ImportElement:
						// The cancel flag is checked before each item, so a cancel takes effect
						// between two items and never in the middle of one.
						if (!App.CancelImport)
						{
							try
							{
								// A non-empty list means there is still work: the first item is
								// handled and the remaining items are queued.
								if (exchangeRequest.SelListe.Any())
								{
									// The item is removed and the request queued again right after
									// it is handled. Raise only marks the event as pending, so the
									// next item is processed in a later Execute call, after this
									// one has returned.
									CreateElement(activeUIDocument, exchangeRequest.SelListe.ElementAt(0));
									exchangeRequest.SelListe.RemoveAt(0);
									App.ThisApp.MyHandler.Request.MakeXRequest(exchangeRequest);
									App.ThisApp.MyExEvent.Raise();
									// IntValue holds the original count, set when the batch
									// started, so idx is how many items are done. For example,
									// with IntValue 50 and 12 left, idx is 38.
									int idx = exchangeRequest.IntValue - exchangeRequest.SelListe.Count;
									// While items remain, the bar shows idx modulo Maximum minus
									// 0.5, so it never looks full. For example, 38 of 50 with
									// Maximum 50 gives 37.5. When all are done it shows IntValue.
									App.ThisApp.MyOTReadForm.ReadProgressBar.Value = ((idx < exchangeRequest.IntValue) ? ((double)(idx % App.ThisApp.MyOTReadForm.ReadProgressBar.Maximum) - 0.5) : exchangeRequest.IntValue);
									// The info text reports done and total counts, such as 38 of
									// 50.
									App.ThisApp.MyOTReadForm.SetInfoText(string.Format("{0} von {1} Elemente erzeugt", idx, exchangeRequest.IntValue));
								}
								else
								{
									string message;
									// An empty list ends the batch. First a UserLog row is written
									// in its own transaction, with Is_TgaUser false and the
									// batch's TimeStamp. If that write throws, the catch below
									// ends the batch, and the overlap dialog and the summary are
									// skipped.
									using (SQLiteConnection sQLiteConnection = new SQLiteConnection($"Data Source={App.ThisApp.FileName};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;"))
									{
										using (SQLiteCommand sQLiteCommand = new SQLiteCommand(sQLiteConnection))
										{
											sQLiteConnection.Open();
											SQLiteTransaction transaction4 = sQLiteConnection.BeginTransaction();
											sQLiteCommand.Transaction = transaction4;
											var dict = new Dictionary<string, object>
											{
												{
													"Is_TgaUser",
													false
												},
												{
													"UserTime",
													App.TimeStamp
												}
											};
											new SQLiteHelper(sQLiteCommand).Insert("UserLog", dict, false);
											transaction4.Commit();
										}
									}
									// Pairs are present only when FailuresProcessor saw
									// DuplicateInstances failures while the items were being
									// created. The user's choice is applied in a single Revit
									// transaction.
									if (overlappingElements.Any())
									{
										using (Form form2 = new Form())
										{
											form2.TopMost = true;
											DialogResult dialogResult = MessageBox.Show(form2, $"{overlappingElements.Count} Elemente überlagern schon vorhandene Elemente.\nSollen sie die vorhandenen Elemente ersetzen?\n[Ja] löscht die vorhandenen Elemente.\n[Nein] löscht die gerade eingefügten Elemente\nund trägt die vorhandenen Elemente in die Datenbank ein.", "Überlagernde Elemente", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation);
											using (Transaction transaction3 = new Transaction(document))
											{
												transaction3.Start("overlapping elements");
												if (dialogResult == DialogResult.Yes)
												{
													// Yes deletes the key side of each pair, the existing
													// elements. The database rows still point at the value elements.
													document.Delete(overlappingElements.Keys);
												}
												else
												{
													// On No, each database row that points at the value
													// element is pointed at the key element instead, and
													// once that update has committed the value elements are deleted.
													bool dbUpdated = false;
													// A separate connection so that the remapping of the
													// database rows commits or rolls back as one unit,
													// apart from the UserLog write above.
													using (SQLiteConnection sQLiteConnection2 = new SQLiteConnection($"Data Source={App.ThisApp.FileName};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;"))
													{
														using (SQLiteCommand sQLiteCommand2 = new SQLiteCommand(sQLiteConnection2))
														{
															sQLiteConnection2.Open();
															SQLiteTransaction transaction2 = sQLiteConnection2.BeginTransaction();
															try
															{
																sQLiteCommand2.Transaction = transaction2;
																// Each run of the statement points the rows of the
																// value element at the key element.
																sQLiteCommand2.CommandText = "UPDATE [CAx_Openings] SET ImportedUniqueId=@impUid WHERE ImportedUniqueId=@newUid";
																// AddWithValue with a name already in Parameters
																// replaces that parameter, so each execution binds
																// the pair of its own turn.
																sQLiteCommand2.Prepare();
																foreach (KeyValuePair<ElementId, ElementId> overlappingElement in overlappingElements)
																{
																	Element element2 = document.GetElement(overlappingElement.Key);
																	Element element3 = document.GetElement(overlappingElement.Value);
																	// GetElement returns null if an element is already
																	// gone, and UniqueId would then throw. That
																	// exception rolls back the whole database update, and
																	// the deletion below is then skipped.
																	sQLiteCommand2.Parameters.AddWithValue("@newUid", element3.UniqueId.ToString());
																	sQLiteCommand2.Parameters.AddWithValue("@impUid", element2.UniqueId.ToString());
																	sQLiteCommand2.ExecuteNonQuery();
																}
																// The commit is reached only after every pair has
																// been remapped without an exception.
																transaction2.Commit();
																dbUpdated = true;
															}
															catch (Exception ex2)
															{
																// After a rollback dbUpdated stays false, so no
																// element is deleted, and the Revit transaction
																// below commits without changes.
																transaction2.Rollback();
																Trace.WriteLine($"[{DateTime.Now}]:{ex2.Message}");
																Trace.Indent();
																Trace.WriteLine(ex2.StackTrace);
																Trace.Unindent();
																Trace.Flush();
															}
															finally
															{
																sQLiteConnection2.Close();
															}
														}
													}
													if (dbUpdated)
													{
														document.Delete(overlappingElements.Values);
													}
												}
												// Only the overlap path resets CancelImport and
												// disables the cancel button here. The other end
												// paths leave the button as it is.
												transaction3.Commit();
												App.CancelImport = false;
												App.ThisApp.MyOTReadForm.Button_cancelImport.IsEnabled = false;
											}
										}
									}
									// Refreshes the form from the database, which the UserLog
									// write and the overlap handling may have changed.
									App.ThisApp.MyOTReadForm.SyncWithDB();
									using (Form form3 = new Form())
									{
										form3.TopMost = true;
										// The summary uses the static counters gathered over all
										// calls of the batch. The overlap figure counts every
										// recorded pair, also when the remapping above was rolled
										// back.
										MessageBox.Show(form3, $"{I_del} Elemente gelöscht.\n{I_new} Elemente erzeugt.\n{I_mod} Elemente geändert.\n{overlappingElements.Count} Elemente überlagern bereits vorhandene.", "Elemente importiert");
									}
									// If OT_Message.txt exists in the add-in directory, its text
									// is shown as an extra notice after the summary.
									string path = Path.Combine(App.AddinDirectory, "OT_Message.txt");
									if (File.Exists(path))
									{
										message = File.ReadAllText(path);
										Util.InfoMsg("Geänderte Elemente Prüfen", message, MessageBoxButtons.OK);
									}
									application.FailuresProcessing -= FailuresProcessor;
									// Clears the progress bar so that the next batch starts from
									// zero.
									App.ThisApp.MyOTReadForm.ReadProgressBar.Value = 0.0;
									// This is paired with removeSelectionChangedEvent at the start
									// of the import. A batch stopped through CancelImport or an
									// exception restores it in the else branch or the catch below.
									EndImport(application);
								}
							}
							catch (Exception ex3)
							{
								// An exception while handling an item or finishing the batch is
								// logged, and the import setup is undone.
								Trace.WriteLine($"[{DateTime.Now}]:{ex3.Message}");
								Trace.Indent();
								Trace.WriteLine(ex3.StackTrace);
								Trace.Unindent();
								Trace.Flush();
								EndImport(application);
							}
						}
						else
						{
							// Cancel path: nothing is queued again, so the chain stops and the
							// remaining items are left unhandled. The flag is reset so that the
							// next batch is not cancelled at once.
							App.CancelImport = false;
							App.ThisApp.MyOTReadForm.ReadProgressBar.Value = 0.0;
							EndImport(application);
						}
						break;
					// Prepares a batch. The items to import come in SelListe, and each carries its
					// row type and its column values in DataDict.
					case RequestId.ImportElementsFromDatabase:
						try
						{
							using (SQLiteConnection sQLiteConnection3 = new SQLiteConnection($"Data Source={App.ThisApp.FileName};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;"))
							{
								using (SQLiteCommand sQLiteCommand3 = new SQLiteCommand(sQLiteConnection3))
								{
									sQLiteConnection3.Open();
									// The timestamp is set again just before the chain starts.
									// Every item of the batch then writes this same value into
									// LastRead and into its comment.
									App.TimeStamp = DateTime.Now;
									List<DataItem> list3 = new List<DataItem>();
									I_del = 0;
									I_new = 0;
									I_mod = 0;
									// An item whose ImportedUniqueId differs from the Guid.Empty
									// string counts as imported. It is stale when no element with
									// that UniqueId exists in the document.
									foreach (DataItem sel2 in exchangeRequest.SelListe)
									{
										Element element4 = document.GetElement(sel2.ImportedUniqueId);
										if (sel2.ImportedUniqueId != Guid.Empty.ToString() && element4 == null)
										{
											list3.Add(sel2);
										}
									}
									// When stale rows exist and the user answers Yes, only those
									// rows are reset and the import does not start in this call,
									// so it has to be started again. With No, or with no stale
									// rows, the import starts.
									if (list3.Count > 0 && MessageBox.Show($"{list3.Count} in der Datenbank als importiert markierte Elemente\nsind im Projekt nicht vorhanden.\nAls importiert markierte Elemente werden nicht erneut importiert.\nSollen sie in der Datenbank zurückgesetzt werden?\nSie können dann wieder in das aktuelle Projekt importiert werden.", "Elemente nicht gefunden", MessageBoxButtons.YesNo, MessageBoxIcon.Asterisk) == DialogResult.Yes)
									{
										if (File.Exists(App.ThisApp.FileName))
										{
											SQLiteHelper sQLiteHelper2 = new SQLiteHelper(sQLiteCommand3);
											foreach (DataItem item in list3)
											{
												var value = new Dictionary<string, object>
												{
													{
														"ImportedUniqueId",
														Guid.Empty.ToString()
													},
													{
														"LastRead",
														DateTime.MinValue
													}
												};
												// Each row is matched by ExportedUniqueId.
												// ImportedUniqueId is set back to the Guid.Empty
												// string and LastRead to DateTime.MinValue, which
												// makes the row importable again.
												sQLiteHelper2.Update("CAx_Openings", value, "ExportedUniqueId", item.DataDict["ExportedUniqueId"]);
											}
										}
										App.ThisApp.MyOTReadForm.SyncWithDB();
									}
									else
									{
										// Paired with addSelectionChangedEvent in EndImport, which
										// runs at the end of the batch, on cancel and on error.
										App.ThisApp.removeSelectionChangedEvent();
										importHandlerActive = true;
										// The handler must be registered before any element
										// transaction, so that duplicate warnings are recorded and
										// removed. It is removed again at the end of the batch,
										// or when the batch is cancelled or fails.
										application.FailuresProcessing += FailuresProcessor;
										// Collects the family file names that are needed but have
										// no matching symbol in the document. LoadCAxFamilies
										// fills it and removes the names it manages to load.
										HashSet<string> familyNames2 = new HashSet<string>();
										App.ThisApp.MyOTReadForm.ReadProgressBar.Value = 0.0;
										// The bar's maximum is the number of items, which matches
										// the progress formula used in the ImportElement branch.
										App.ThisApp.MyOTReadForm.ReadProgressBar.Maximum = exchangeRequest.SelListe.Count;
										// Families are loaded before any item is handled, because
										// CreateElement skips without notice any item whose family
										// symbol it cannot find.
										LoadCAxFamilies(document, sQLiteCommand3, familyNames2, exchangeRequest.SelListe);
										overlappingElements.Clear();
										if (File.Exists(App.ThisApp.FileName))
										{
											// Builds the backup path beside the database, for
											// example C:\p\proj.db becomes C:\p\proj_org.db.
											string directoryName = Path.GetDirectoryName(App.ThisApp.FileName);
											string fileNameWithoutExtension = Path.GetFileNameWithoutExtension(App.ThisApp.FileName);
											string fileName = Path.Combine(directoryName, fileNameWithoutExtension);
											fileName += "_org";
											fileName += Path.GetExtension(App.ThisApp.FileName);
											FileInfo fileInfo;
											// The ReadOnly attribute left on an earlier backup is
											// cleared first, because File.Copy cannot overwrite a
											// read-only file.
											if (File.Exists(fileName))
											{
												fileInfo = new FileInfo(fileName);
												File.SetAttributes(fileName, fileInfo.Attributes & ~FileAttributes.ReadOnly);
											}
											File.Copy(App.ThisApp.FileName, fileName, overwrite: true);
											fileInfo = new FileInfo(fileName);
											// The fresh copy is made read-only again, so that the
											// backup of the database state before the import is
											// kept.
											File.SetAttributes(fileName, fileInfo.Attributes | FileAttributes.ReadOnly);
										}
										// The same request is queued again as ImportElement.
										// IntValue holds the starting count that the progress
										// display measures against.
										if (exchangeRequest.SelListe.Any())
										{
											App.TimeStamp = DateTime.Now;
											exchangeRequest.ReqId = RequestId.ImportElement;
											exchangeRequest.IntValue = exchangeRequest.SelListe.Count;
											App.ThisApp.MyHandler.Request.MakeXRequest(exchangeRequest);
											App.ThisApp.MyExEvent.Raise();
										}
										else
										{
											// With nothing to import, the setup made just above is
											// undone at once.
											EndImport(application);
										}
									}
								}
							}
						}
						catch (Exception ex4)
						{
							// A failure while preparing is logged and the setup is undone. No
							// ImportElement request has been queued by then.
							Trace.WriteLine($"[{DateTime.Now}]:{ex4.Message}");
							Trace.Indent();
							Trace.WriteLine(ex4.StackTrace);
							Trace.Unindent();
							Trace.Flush();
							EndImport(application);
						}
						break;
					}
				}
			}
			catch (Exception ex5)
			{
				Trace.WriteLine($"[{DateTime.Now}]:{ex5.Message}");
				Trace.Indent();
				Trace.WriteLine(ex5.StackTrace);
				Trace.Unindent();
				Trace.Flush();
			}
			finally
			{
				// Runs after every request, including None and failed ones.
				App.ThisApp.WakeOTReadFormUp();
			}
		}

		/// <summary>
		/// Pops one entry from Item1 of the top SelStack entry and returns true while Item1 still
		/// has entries. On an empty SelStack, or an empty Item1, Peek or Pop throws.
		/// </summary>
		public static RequestHandlerFunction WriteFamilyToDb = delegate(Document doc, ExchangeRequest xrequest)
		{
			xrequest.SelStack.Peek().Item1.Pop();
			return xrequest.SelStack.Peek().Item1.Any();
		};

		/// <summary>
		/// Has the same body as WriteFamilyToDb: one pop from Item1 of the top SelStack entry, then
		/// a check for any remaining entries.
		/// </summary>
		public static RequestHandlerFunction WriteElementToDb = delegate(Document doc, ExchangeRequest xrequest)
		{
			xrequest.SelStack.Peek().Item1.Pop();
			return xrequest.SelStack.Peek().Item1.Any();
		};


		/// <summary>
		/// For each family name in the items, a symbol that matches the first such item's
		/// FamilySymbolName is looked up among the mechanical equipment symbols. If any name has no
		/// symbol, the family files are read from CAx_Families, written under a folder named after
		/// the database file, and loaded. Names still in familyNames afterwards are reported in a
		/// single message.
		/// </summary>
		public static void LoadCAxFamilies(Document doc, SQLiteCommand cmd, HashSet<string> familyNames, IList<DataItem> selListe)
		{
			bool flag = false;
			Dictionary<string, DataItem> dictionary = new Dictionary<string, DataItem>();
			foreach (DataItem sel in selListe)
			{
				// Only the first item of each family name is kept, so only its FamilySymbolName is
				// checked. A FamilyName that is not a string gives a null key, and ContainsKey
				// then throws ArgumentNullException.
				string key = sel.DataDict["FamilyName"] as string;
				if (!dictionary.ContainsKey(key))
				{
					dictionary.Add(key, sel);
				}
			}
			using (Dictionary<string, DataItem>.Enumerator enumerator = dictionary.GetEnumerator())
			{
				while (enumerator.MoveNext())
				{
					KeyValuePair<string, DataItem> item = enumerator.Current;
					using (FilteredElementCollector filteredElementCollector = new FilteredElementCollector(doc))
					{
						string famName = item.Key;
						// A family counts as present only if a symbol with both the expected
						// symbol name and the expected family name exists.
						if (!new List<Element>(from e in filteredElementCollector.OfCategory(BuiltInCategory.OST_MechanicalEquipment).OfClass(typeof(FamilySymbol))
							where e.Name.Equals(item.Value.DataDict["FamilySymbolName"]) && (e as FamilySymbol).FamilyName.Equals(famName)
							select e).Any())
						{
							// The ".rfa" suffix is added because the FamilyName column of
							// CAx_Families is matched against the file name.
							familyNames.Add(famName + ".rfa");
							flag = true;
						}
					}
				}
			}
			// When every family is present, the method returns without querying the database and
			// without a message.
			if (!flag)
			{
				return;
			}
			List<string> paramNames = new List<string>();
			foreach (string familyName in familyNames)
			{
				// One parameter per name, so two names give "IN (@fam0,@fam1)". These parameters
				// stay on the caller's shared command after the query.
				string paramName = "@fam" + paramNames.Count;
				paramNames.Add(paramName);
				cmd.Parameters.AddWithValue(paramName, familyName);
			}
			cmd.CommandText = "SELECT * FROM CAx_Families WHERE FamilyName IN (" + string.Join(",", paramNames) + ")";
			using (SQLiteDataAdapter sQLiteDataAdapter = new SQLiteDataAdapter(cmd))
			{
				using (DataTable dataTable = new DataTable())
				{
					sQLiteDataAdapter.Fill(dataTable);
					if (dataTable.Rows.Count != 0)
					{
						string fileNameWithoutExtension = Path.GetFileNameWithoutExtension(App.ThisApp.FileName);
						string directoryName = Path.GetDirectoryName(App.ThisApp.FileName);
						// Full path of the folder named after the database file, with a single
						// trailing separator. For C:\p\proj.db this is C:\p\proj\.
						string familyBasePath = Path.GetFullPath(Path.Combine(directoryName, fileNameWithoutExtension)).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
						foreach (DataRow row in dataTable.Rows)
						{
							// A row without blob content is skipped. Its name stays in familyNames
							// and is reported as not loaded.
							byte[] array = row["RevitFamily"] as byte[];
							if (array == null)
							{
								continue;
							}
							string category = row["Category"].ToString();
							string familyFileName = row["FamilyName"].ToString();
							// Family files go to a subfolder named by the row's Category, for
							// example C:\p\proj\Category\Name.rfa.
							string save_path = Path.Combine(directoryName, fileNameWithoutExtension, category, familyFileName);
							try
							{
								save_path = Path.GetFullPath(save_path);
								// A row whose resolved path lies outside the base folder is
								// skipped, for example one whose Category of ".." leads to
								// C:\p\Name.rfa. Its name then stays unloaded.
								if (!save_path.StartsWith(familyBasePath, StringComparison.OrdinalIgnoreCase))
								{
									continue;
								}
								// Creates the category folder if needed. WriteAllBytes replaces
								// any file already at that path.
								Directory.CreateDirectory(Path.GetDirectoryName(save_path));
								File.WriteAllBytes(save_path, array);
								// Each family is loaded in its own transaction, so one failing row
								// does not undo the others. The name is removed after the commit
								// whatever LoadFamily returns.
								using (Transaction transaction = new Transaction(doc))
								{
									transaction.Start("Load family");
									doc.LoadFamily(save_path, out var _);
									transaction.Commit();
									// The row's FamilyName equals an entry of familyNames, because
									// the query matched it exactly, so this removes the name that
									// was added above.
									familyNames.Remove(familyFileName);
								}
							}
							catch (Exception ex)
							{
								// The failure is logged and the loop goes on to the next row. The
								// failing name stays in the set and is reported.
								Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
								Trace.Indent();
								Trace.WriteLine(ex.StackTrace);
								Trace.Unindent();
								Trace.Flush();
							}
						}
					}
					// Anything left in familyNames is reported as not loaded, also when no rows
					// come back at all.
					if (familyNames.Any())
					{
						Util.InfoMsg("Benötigte Familien konnten nicht geladen werden", "Einige der zum Erzeugen der Öffnungen benötigten Familien wurden nicht gefunden.");
					}
				}
			}
		}

		/// <summary>
		/// Handles a whole list in one call over one connection, with local counters in place of
		/// the static ones. After the loop, recorded overlaps whose key element still exists are
		/// selected and shown, and the user can mark their rows Deleted and delete those elements.
		/// </summary>
		private static void CreateElementsInProject(UIDocument uidoc, IList<DataItem> seList, System.Threading.Semaphore sem)
		{
			using SQLiteConnection sQLiteConnection = new SQLiteConnection($"Data Source={App.ThisApp.FileName};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;");
			Document document = uidoc.Document;
			using SQLiteCommand sQLiteCommand = new SQLiteCommand();
			sQLiteCommand.Connection = sQLiteConnection;
			sQLiteConnection.Open();
			SQLiteHelper sQLiteHelper = new SQLiteHelper(sQLiteCommand);
			int count = seList.Count;
			overlappingElements.Clear();
			using FilteredElementCollector filteredElementCollector = new FilteredElementCollector(document);
			using ElementClassFilter elementFilter = new ElementClassFilter(typeof(Level), inverted: false);
			// Levels keyed by name, taken in order of rising elevation. InsertDatabaseRow adds any
			// level it creates to this map, so later items in the same list reuse that level.
			IOrderedEnumerable<Level> source = from e in filteredElementCollector.WherePasses(elementFilter).Cast<Level>()
				orderby e.Elevation
				select e;
			Dictionary<string, Level> dictionary = new Dictionary<string, Level>();
			foreach (Level item in source)
			{
				dictionary.Add(item.Name, item);
			}
			int deleted = 0;
			int created = 0;
			int modified = 0;
			int processed = 0;
			try
			{
				foreach (DataItem se in seList)
				{
					using FilteredElementCollector filteredElementCollector2 = new FilteredElementCollector(document);
					// An item without a matching family symbol is skipped but still counted as
					// processed.
					List<Element> source2 = new List<Element>(from e in filteredElementCollector2.OfCategory(BuiltInCategory.OST_MechanicalEquipment).OfClass(typeof(FamilySymbol))
						where e.Name.Equals(se.DataDict["FamilySymbolName"]) && (e as FamilySymbol).FamilyName.Equals(se.DataDict["FamilyName"])
						select e);
					if (source2.Any() && source2.First() is FamilySymbol famSym)
					{
						// Deleting needs a symbol with a "CAx Typ" parameter and an element that
						// still exists. The database row is removed inside the span of the Revit
						// transaction. A SQLiteException leaves that transaction uncommitted, so
						// disposing it rolls the element deletion back.
						if (se.RowType == DataRowType.Removed)
						{
							try
							{
								using (Transaction transaction = new Transaction(document))
								{
									transaction.Start("delete element");
									if (famSym.LookupParameter("CAx Typ") != null)
									{
										Element element = document.GetElement(se.ImportedUniqueId);
										if (element != null)
										{
											document.Delete(element.Id);
											string text = "DELETE FROM CAx_Openings WHERE ExportedUniqueId = @expUid";
											sQLiteHelper.Execute(text, new[] { new SQLiteParameter("@expUid", Convert.ToString(se.DataDict["ExportedUniqueId"])) });
											deleted++;
										}
									}
									transaction.Commit();
								}
							}
							catch (SQLiteException ex)
							{
								Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
								Trace.Indent();
								Trace.WriteLine(ex.StackTrace);
								Trace.Unindent();
								Trace.Flush();
							}
						}
						else if (se.RowType == DataRowType.New)
						{
							// Creates the instance and raises the local created counter through
							// the ref argument.
							InsertDatabaseRow(document, famSym, se, ref created, dictionary);
						}
						else if (se.RowType == DataRowType.Updated)
						{
							UpdateDatabaseRow(document, famSym, se, ref modified);
						}
					}
					// The text is refreshed every 20 items, that is at 0, 20, 40 processed, to
					// keep UI updates rare. The final count is written after the loop.
					if (processed % 20 == 0)
					{
						App.ThisApp.MyOTReadForm.SetInfoText($"{processed} von {count} Elemente erzeugt");
					}
					processed++;
				}
			}
			catch (Exception ex2)
			{
				// Any other exception ends the loop at that item. The overlap check and the
				// summary still run.
				Trace.WriteLine($"[{DateTime.Now}]:{ex2.Message}");
				Trace.Indent();
				Trace.WriteLine(ex2.StackTrace);
				Trace.Unindent();
				Trace.Flush();
			}
			App.ThisApp.MyOTReadForm.SetInfoText($"{processed} von {count} Elemente erzeugt");
			List<ElementId> list = new List<ElementId>();
			// Only key elements that still exist are offered for deletion. Keys deleted earlier
			// are left out of the list.
			if (overlappingElements.Any())
			{
				foreach (ElementId key in overlappingElements.Keys)
				{
					if (document.GetElement(key) != null)
					{
						list.Add(key);
					}
				}
				if (list.Any())
				{
					uidoc.Selection.SetElementIds(list);
					uidoc.ShowElements(list);
					uidoc.RefreshActiveView();
					using (Form form = new Form())
					{
						form.TopMost = true;
						if (MessageBox.Show(form, $"{overlappingElements.Count} Elemente überlagern schon vorhandene Elemente.\nSollen sie gelöscht werden?", "Fehler", MessageBoxButtons.YesNo) == DialogResult.Yes)
						{
							foreach (ElementId item2 in list)
							{
								Element element2 = document.GetElement(item2);
								var value = new Dictionary<string, object>
								{
									{
										"Deleted",
										true
									}
								};
								// The Deleted flag is written before the elements go, because the
								// element's UniqueId is needed to find its row.
								sQLiteHelper.Update("CAx_Openings", value, "ImportedUniqueId", element2.UniqueId);
							}
							using (Transaction transaction2 = new Transaction(document))
							{
								transaction2.Start("Delete Elements");
								document.Delete(list);
								transaction2.Commit();
							}
						}
					}
				}
			}
			App.ThisApp.MyOTReadForm.SyncWithDB();
			using (Form form2 = new Form())
			{
				form2.TopMost = true;
				// Here the overlap figure is the number of elements actually offered, not the
				// number of recorded pairs.
				MessageBox.Show(form2, $"{deleted} Elemente gelöscht.\n{created} Elemente erzeugt.\n{modified} Elemente geändert.\n{list.Count} Elemente überlagern bereits vorhandene.", "Elemente importiert");
			}
			sQLiteConnection.Close();
		}

		/// <summary>
		/// Handles one item of the chained import and counts into the static counters. The level
		/// map is rebuilt on every call, so a level created for an earlier item is found in the
		/// document.
		/// </summary>
		private static void CreateElement(UIDocument uidoc, DataItem item)
		{
			Document document = uidoc.Document;
			using (FilteredElementCollector filteredElementCollector = new FilteredElementCollector(document))
			{
				using ElementClassFilter elementFilter = new ElementClassFilter(typeof(Level), inverted: false);
				IOrderedEnumerable<Level> source = from e in filteredElementCollector.WherePasses(elementFilter).Cast<Level>()
					orderby e.Elevation
					select e;
				Dictionary<string, Level> dictionary = new Dictionary<string, Level>();
				foreach (Level item2 in source)
				{
					dictionary.Add(item2.Name, item2);
				}
				try
				{
					using (FilteredElementCollector filteredElementCollector2 = new FilteredElementCollector(document))
					{
						List<Element> source2 = new List<Element>(from e in filteredElementCollector2.OfCategory(BuiltInCategory.OST_MechanicalEquipment).OfClass(typeof(FamilySymbol))
							where e.Name.Equals(item.DataDict["FamilySymbolName"]) && (e as FamilySymbol).FamilyName.Equals(item.DataDict["FamilyName"])
							select e);
						if (source2.Any() && source2.First() is FamilySymbol famSym)
						{
							// Deleting needs both a "CAx Typ" parameter on the symbol and an
							// existing element. Otherwise the transaction commits with no change
							// and nothing is counted.
							if (item.RowType == DataRowType.Removed)
							{
								try
								{
									using (Transaction transaction = new Transaction(document))
									{
										transaction.Start("delete element");
										if (famSym.LookupParameter("CAx Typ") != null)
										{
											Element element = document.GetElement(item.ImportedUniqueId);
											if (element != null)
											{
												// The database row is deleted in its own SQLite
												// transaction before the element. If that SQL fails,
												// the rollback is logged and the element is still
												// deleted and counted.
												using (SQLiteConnection sQLiteConnection = new SQLiteConnection($"Data Source={App.ThisApp.FileName};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;"))
												{
													using (SQLiteCommand sQLiteCommand = new SQLiteCommand(sQLiteConnection))
													{
														sQLiteConnection.Open();
														SQLiteTransaction transaction2 = sQLiteConnection.BeginTransaction();
														try
														{
															sQLiteCommand.Transaction = transaction2;
															sQLiteCommand.CommandText = "DELETE FROM CAx_Openings WHERE ExportedUniqueId = @expUid";
															sQLiteCommand.Parameters.AddWithValue("@expUid", Convert.ToString(item.DataDict["ExportedUniqueId"]));
															sQLiteCommand.ExecuteNonQuery();
															transaction2.Commit();
														}
														catch (Exception ex2)
														{
															transaction2.Rollback();
															Trace.WriteLine($"[{DateTime.Now}]:{ex2.Message}");
															Trace.Indent();
															Trace.WriteLine(ex2.StackTrace);
															Trace.Unindent();
															Trace.Flush();
														}
														finally
														{
															sQLiteConnection.Close();
														}
													}
												}
												document.Delete(element.Id);
												I_del++;
											}
										}
										transaction.Commit();
									}
								}
								catch (SQLiteException ex3)
								{
									Trace.WriteLine($"[{DateTime.Now}]:{ex3.Message}");
									Trace.Indent();
									Trace.WriteLine(ex3.StackTrace);
									Trace.Unindent();
									Trace.Flush();
								}
							}
							else if (item.RowType == DataRowType.New)
							{
								// New rows are created with the static I_new counter passed by
								// reference, so the total carries over into the final summary.
								InsertDatabaseRow(document, famSym, item, ref I_new, dictionary);
							}
							else if (item.RowType == DataRowType.Updated)
							{
								// Updates share the static I_mod counter in the same way.
								UpdateDatabaseRow(document, famSym, item, ref I_mod);
							}
						}
					}
				}
				catch (Exception ex4)
				{
					// Logs the exceptions that the row methods let through, so one bad item does
					// not stop the chain.
					Trace.WriteLine($"[{DateTime.Now}]:{ex4.Message}");
					Trace.Indent();
					Trace.WriteLine(ex4.StackTrace);
					Trace.Unindent();
					Trace.Flush();
				}
			}
		}

		/// <summary>
		/// Inside one Revit transaction it activates the symbol, finds or creates the level, places
		/// the instance, copies the column values into parameters and pins the instance. Only after
		/// the commit does it write the instance's UniqueId and the timestamp to the row. Any
		/// exception before the commit leaves the transaction uncommitted and it is rolled back.
		/// </summary>
		private static void InsertDatabaseRow(Document doc, FamilySymbol famSym, DataItem dataItem, ref int i_new, Dictionary<string, Level> levels)
		{
			try
			{
				FamilyInstance familyInstance2 = null;
				using (Transaction transaction = new Transaction(doc))
				{
					transaction.Start("Create Elements");
					if (!famSym.IsActive)
					{
						famSym.Activate();
					}
					// LocationPoint holds "x,y,z" with a dot as decimal separator, for example
					// "1.5,2,0.25" becomes (1.5, 2, 0.25) under any culture. A null value makes
					// Split throw, which is caught below, and the item is skipped.
					string[] array = (dataItem.DataDict["LocationPoint"] as string).Split(',');
					NumberFormatInfo provider = new NumberFormatInfo
					{
						NumberDecimalSeparator = "."
					};
					XYZ pnt = new XYZ(double.Parse(array[0], provider), double.Parse(array[1], provider), double.Parse(array[2], provider));
					Level level = null;
					// The "as double?" cast yields a value only for a boxed double. Anything else,
					// even a boxed int 3, becomes 0.0.
					double valueOrDefault = (dataItem.DataDict["Par_Ebene_H"] as double?) ?? 0.0;
					foreach (Level value in levels.Values)
					{
						// Takes the first level whose elevation Util.IsEqual treats as equal to
						// Par_Ebene_H.
						if (Util.IsEqual(value.Elevation, valueOrDefault))
						{
							level = value;
							break;
						}
					}
					if (level == null)
					{
						// With no matching level, one is created at that elevation and named from
						// Par_Ebene_B. A floor plan with the same name is created for it and added
						// to the map.
						level = Level.Create(doc, valueOrDefault);
						level.Name = dataItem.DataDict["Par_Ebene_B"].ToString();
						using (FilteredElementCollector filteredElementCollector = new FilteredElementCollector(doc))
						{
							using ElementClassFilter elementFilter = new ElementClassFilter(typeof(ViewFamilyType), inverted: false);
							List<Element> source = new List<Element>(from type in filteredElementCollector.WherePasses(elementFilter)
								where (type as ViewFamilyType).ViewFamily == ViewFamily.FloorPlan
								select type);
							// First throws when the document has no floor plan view type. The
							// exception reaches the outer catch, and the whole insert is rolled
							// back.
							ViewPlan viewPlan = ViewPlan.Create(doc, source.First().Id, level.Id);
							viewPlan.Name = level.Name;
							levels.Add(level.Name, level);
						}
					}
					// Vertical axis through the point, used as the rotation axis for wall and
					// floor openings.
					Line bound = Line.CreateBound(pnt, new XYZ(pnt.X, pnt.Y, pnt.Z + 1.0));
					// Symbols without a "CAx Typ" parameter get no instance. The transaction then
					// commits empty, and neither the row nor the counter changes.
					if (famSym.LookupParameter("CAx Typ") != null)
					{
						// The instance is placed at z 0 on the chosen level. The z of
						// LocationPoint only sets the height of the rotation axis.
						familyInstance2 = doc.Create.NewFamilyInstance(new XYZ(pnt.X, pnt.Y, 0.0), famSym, level, Autodesk.Revit.DB.Structure.StructuralType.NonStructural);
						// The instance's free host offset, or 0 when it has none, is copied into
						// CAx_Versatzhöhe_Bauteil.
						Parameter parameter = familyInstance2.get_Parameter(BuiltInParameter.INSTANCE_FREE_HOST_OFFSET_PARAM);
						double num = ((parameter != null) ? parameter.AsDouble() : 0.0);
						if (familyInstance2.LookupParameter("CAx_Versatzhöhe_Bauteil") != null)
						{
							familyInstance2.LookupParameter("CAx_Versatzhöhe_Bauteil").Set(num);
						}
						// The level elevation is taken from the start level parameter if the
						// instance has one, otherwise from its LevelId.
						Parameter parameter2 = familyInstance2.get_Parameter(BuiltInParameter.RBS_START_LEVEL_PARAM);
						Level level2 = ((parameter2 != null) ? (doc.GetElement(parameter2.AsElementId()) as Level) : (doc.GetElement(familyInstance2.LevelId) as Level));
						if (level2 != null && familyInstance2.LookupParameter("CAx_Ebenenhöhenwert") != null)
						{
							familyInstance2.LookupParameter("CAx_Ebenenhöhenwert").Set(level2.Elevation);
						}
						// Each text parameter is set only if the instance has it and it is
						// writable. A null value in DataDict makes ToString throw, which rolls
						// back the whole insert.
						Parameter parameter3 = familyInstance2.LookupParameter("CAx_Gewerk");
						if (parameter3 != null && !parameter3.IsReadOnly)
						{
							string value2 = dataItem.DataDict["Par_Gewerk"].ToString();
							parameter3.Set(value2);
						}
						parameter3 = familyInstance2.LookupParameter("CAx Nutzung");
						if (parameter3 != null && !parameter3.IsReadOnly)
						{
							string value3 = dataItem.DataDict["Par_Nutzung"].ToString();
							parameter3.Set(value3);
						}
						parameter3 = familyInstance2.LookupParameter("Kommentare");
						if (parameter3 != null && !parameter3.IsReadOnly)
						{
							string value4 = dataItem.DataDict["Par_Kommentare"].ToString();
							parameter3.Set(value4);
						}
						parameter3 = familyInstance2.LookupParameter("CAx_Kommentar");
						if (parameter3 != null && !parameter3.IsReadOnly)
						{
							string value5 = dataItem.DataDict["Par_Kommentar"].ToString();
							parameter3.Set(value5);
						}
						parameter3 = familyInstance2.LookupParameter("CAx_Architekt_Kommentar");
						if (parameter3 != null && !parameter3.IsReadOnly)
						{
							string value6 = dataItem.DataDict["Par_Architekt_Kommentar"].ToString();
							parameter3.Set(value6);
						}
						parameter3 = familyInstance2.LookupParameter("CAx_Tragwerk_Kommentar");
						if (parameter3 != null && !parameter3.IsReadOnly)
						{
							string value7 = dataItem.DataDict["Par_Tragwerk_Kommentar"].ToString();
							parameter3.Set(value7);
						}
						parameter3 = familyInstance2.LookupParameter("CAx_Gebäudetechnik_Kommentar");
						if (parameter3 != null && !parameter3.IsReadOnly)
						{
							string value8 = dataItem.DataDict["Par_Gebäudetechnik_Kommentar"].ToString();
							parameter3.Set(value8);
						}
						// A "CAx Typ" starting with WS or WD selects this branch. Only "DD" and
						// "DD RU" match the next one, while UpdateDatabaseRow accepts any type
						// starting with DD.
						if (famSym.LookupParameter("CAx Typ").AsString().StartsWith("WS") || famSym.LookupParameter("CAx Typ").AsString().StartsWith("WD"))
						{
							valueOrDefault = (dataItem.DataDict["Rotation"] as double?) ?? 0.0;
							// Revit's rotation angle is in radians. The model is regenerated after
							// the rotation and before the dimension parameters are written.
							familyInstance2.Location.Rotate(bound, valueOrDefault);
							doc.Regenerate();
							parameter3 = familyInstance2.LookupParameter("OKB_zu_Achse");
							if (parameter3 != null && !parameter3.IsReadOnly)
							{
								valueOrDefault = (dataItem.DataDict["Par_OKB_zu_Achse"] as double?) ?? 0.0;
								parameter3.Set(valueOrDefault);
							}
							parameter3 = familyInstance2.LookupParameter("Tiefe");
							if (parameter3 != null && !parameter3.IsReadOnly)
							{
								valueOrDefault = (dataItem.DataDict["Par_Tiefe"] as double?) ?? 0.0;
								parameter3.Set(valueOrDefault);
							}
							parameter3 = familyInstance2.LookupParameter("Trassenbreite");
							if (parameter3 != null && !parameter3.IsReadOnly)
							{
								valueOrDefault = (dataItem.DataDict["Par_Trassenbreite"] as double?) ?? 0.0;
								parameter3.Set(valueOrDefault);
							}
							if (familyInstance2.LookupParameter("Trassenhöhe") != null)
							{
								valueOrDefault = (dataItem.DataDict["Par_Trassenhöhe"] as double?) ?? 0.0;
								familyInstance2.LookupParameter("Trassenhöhe").Set(valueOrDefault);
							}
							if (familyInstance2.LookupParameter("X_Überstand") != null)
							{
								valueOrDefault = (dataItem.DataDict["Par_X_Überstand"] as double?) ?? 0.0;
								familyInstance2.LookupParameter("X_Überstand").Set(valueOrDefault);
							}
							if (familyInstance2.LookupParameter("Z_Überstand") != null)
							{
								valueOrDefault = (dataItem.DataDict["Par_Z_Überstand"] as double?) ?? 0.0;
								familyInstance2.LookupParameter("Z_Überstand").Set(valueOrDefault);
							}
							// The top level is set only when Par_Ebene_O names a level in the map.
							// Otherwise it keeps its default.
							Parameter parameter4 = familyInstance2.get_Parameter(BuiltInParameter.FAMILY_TOP_LEVEL_PARAM);
							if (parameter4 != null)
							{
								string key = dataItem.DataDict["Par_Ebene_O"].ToString();
								if (levels.ContainsKey(key))
								{
									parameter4.Set(levels[key].Id);
								}
							}
						}
						else if (famSym.LookupParameter("CAx Typ").AsString().Equals("DD") || famSym.LookupParameter("CAx Typ").AsString().Equals("DD RU"))
						{
							valueOrDefault = (dataItem.DataDict["Rotation"] as double?) ?? 0.0;
							familyInstance2.Location.Rotate(bound, valueOrDefault);
							doc.Regenerate();
							if (familyInstance2.LookupParameter("Versatz") != null)
							{
								valueOrDefault = (dataItem.DataDict["Par_Versatz"] as double?) ?? 0.0;
								familyInstance2.LookupParameter("Versatz").Set(valueOrDefault);
							}
							if (familyInstance2.LookupParameter("Offset") != null)
							{
								valueOrDefault = (dataItem.DataDict["Par_Offset"] as double?) ?? 0.0;
								familyInstance2.LookupParameter("Offset").Set(valueOrDefault);
							}
							if (familyInstance2.LookupParameter("Z_Niveauversatz") != null)
							{
								valueOrDefault = (dataItem.DataDict["Par_Z_Niveauversatz"] as double?) ?? 0.0;
								familyInstance2.LookupParameter("Z_Niveauversatz").Set(valueOrDefault);
							}
							if (familyInstance2.LookupParameter("Tiefe_Obj") != null)
							{
								valueOrDefault = (dataItem.DataDict["Par_Tiefe_Obj"] as double?) ?? 0.0;
								familyInstance2.LookupParameter("Tiefe_Obj").Set(valueOrDefault);
							}
							if (familyInstance2.LookupParameter("Breite_Obj") != null)
							{
								valueOrDefault = (dataItem.DataDict["Par_Breite_Obj"] as double?) ?? 0.0;
								familyInstance2.LookupParameter("Breite_Obj").Set(valueOrDefault);
							}
							if (familyInstance2.LookupParameter("X_Überstand") != null)
							{
								valueOrDefault = (dataItem.DataDict["Par_X_Überstand"] as double?) ?? 0.0;
								familyInstance2.LookupParameter("X_Überstand").Set(valueOrDefault);
							}
							if (familyInstance2.LookupParameter("Y_Überstand") != null)
							{
								valueOrDefault = (dataItem.DataDict["Par_Y_Überstand"] as double?) ?? 0.0;
								familyInstance2.LookupParameter("Y_Überstand").Set(valueOrDefault);
							}
							if (familyInstance2.LookupParameter("Deckenhöhe") != null)
							{
								valueOrDefault = (dataItem.DataDict["Par_Deckenhöhe"] as double?) ?? 0.0;
								familyInstance2.LookupParameter("Deckenhöhe").Set(valueOrDefault);
							}
						}
						// Whatever was copied into CAx_Kommentar above is overwritten with
						// "erstellt: " and the batch date in German short format, day.month.year.
						parameter3 = familyInstance2.LookupParameter("CAx_Kommentar");
						if (parameter3 != null && !parameter3.IsReadOnly)
						{
							CultureInfo cultureInfo2 = new CultureInfo("de-DE");
							parameter3.Set("erstellt: " + App.TimeStamp.ToString("d", cultureInfo2));
						}
						// The instance is pinned. UpdateDatabaseRow unpins it for its changes and
						// pins it again.
						familyInstance2.Pinned = true;
					}
					transaction.Commit();
				}
				// The row is only linked when an instance was created and its transaction
				// committed.
				if (familyInstance2 != null)
				{
					using SQLiteConnection sQLiteConnection = new SQLiteConnection($"Data Source={App.ThisApp.FileName};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;");
					using SQLiteCommand sQLiteCommand = new SQLiteCommand(sQLiteConnection);
					sQLiteConnection.Open();
					SQLiteTransaction transaction2 = sQLiteConnection.BeginTransaction();
					try
					{
						sQLiteCommand.Transaction = transaction2;
						// Matches the row by ExportedUniqueId and stores the new element's
						// UniqueId and the batch timestamp.
						sQLiteCommand.CommandText = "UPDATE CAx_Openings SET ImportedUniqueId=@familyUniqueId, LastRead=@timestamp WHERE ExportedUniqueId=@ExpUniqueId";
						sQLiteCommand.Prepare();
						sQLiteCommand.Parameters.AddWithValue("@familyUniqueId", familyInstance2.UniqueId);
						sQLiteCommand.Parameters.AddWithValue("@timestamp", App.TimeStamp);
						sQLiteCommand.Parameters.AddWithValue("@ExpUniqueId", dataItem.DataDict["ExportedUniqueId"].ToString());
						sQLiteCommand.ExecuteNonQuery();
						transaction2.Commit();
					}
					catch (SQLiteException ex)
					{
						transaction2.Rollback();
						Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
						Trace.Indent();
						Trace.WriteLine(ex.StackTrace);
						Trace.Unindent();
						Trace.Flush();
					}
					// The counter is raised even when the row update was rolled back.
					i_new++;
				}
			}
			catch (Exception ex2)
			{
				Trace.WriteLine($"[{DateTime.Now}]:{ex2.Message}");
				Trace.Indent();
				Trace.WriteLine(ex2.StackTrace);
				Trace.Unindent();
				Trace.Flush();
			}
		}

		/// <summary>
		/// Finds the element by ImportedUniqueId, moves it to the new LocationPoint, copies the
		/// column values, stamps the comment with "geändert: ", and pins it again, all in one
		/// transaction. Afterwards only LastRead is updated. Only a SQLiteException is caught here;
		/// any other exception reaches the caller's catch, and the uncommitted transaction is
		/// rolled back.
		/// </summary>
		private static void UpdateDatabaseRow(Document doc, FamilySymbol famSym, DataItem dataItem, ref int i_mod)
		{
			try
			{
				FamilyInstance familyInstance = null;
				using (Transaction transaction = new Transaction(doc))
				{
					transaction.Start("Load family");
					if (famSym.LookupParameter("CAx Typ") != null)
					{
						Element element = doc.GetElement(dataItem.ImportedUniqueId);
						if (element != null)
						{
							// An element that is not a FamilyInstance yields null here, and the
							// next line then throws.
							familyInstance = doc.GetElement(element.Id) as FamilyInstance;
							familyInstance.Pinned = false;
							string[] array = (dataItem.DataDict["LocationPoint"] as string).Split(',');
							NumberFormatInfo provider = new NumberFormatInfo
							{
								NumberDecimalSeparator = "."
							};
							XYZ xYZ = new XYZ(double.Parse(array[0], provider), double.Parse(array[1], provider), double.Parse(array[2], provider));
							LocationPoint locationPoint = familyInstance.Location as LocationPoint;
							// The element is moved by the difference of the two points, for
							// example from (1,2,0) to (1.5,2,0) by (0.5,0,0). Points that
							// Util.IsEqual treats as equal leave it in place.
							if (!Util.IsEqual(locationPoint.Point, xYZ))
							{
								ElementTransformUtils.MoveElement(doc, element.Id, xYZ - locationPoint.Point);
							}
							Parameter parameter = familyInstance.LookupParameter("CAx_Gewerk");
							if (parameter != null && !parameter.IsReadOnly)
							{
								string value = dataItem.DataDict["Par_Gewerk"].ToString();
								parameter.Set(value);
							}
							parameter = familyInstance.LookupParameter("CAx Nutzung");
							if (parameter != null && !parameter.IsReadOnly)
							{
								string value2 = dataItem.DataDict["Par_Nutzung"].ToString();
								parameter.Set(value2);
							}
							parameter = familyInstance.LookupParameter("Kommentare");
							if (parameter != null && !parameter.IsReadOnly)
							{
								string value3 = dataItem.DataDict["Par_Kommentare"].ToString();
								parameter.Set(value3);
							}
							parameter = familyInstance.LookupParameter("CAx_Kommentar");
							if (parameter != null && !parameter.IsReadOnly)
							{
								string value4 = dataItem.DataDict["Par_Kommentar"].ToString();
								parameter.Set(value4);
							}
							parameter = familyInstance.LookupParameter("CAx_Architekt_Kommentar");
							if (parameter != null && !parameter.IsReadOnly)
							{
								string value5 = dataItem.DataDict["Par_Architekt_Kommentar"].ToString();
								parameter.Set(value5);
							}
							parameter = familyInstance.LookupParameter("CAx_Tragwerk_Kommentar");
							if (parameter != null && !parameter.IsReadOnly)
							{
								string value6 = dataItem.DataDict["Par_Tragwerk_Kommentar"].ToString();
								parameter.Set(value6);
							}
							parameter = familyInstance.LookupParameter("CAx_Gebäudetechnik_Kommentar");
							if (parameter != null && !parameter.IsReadOnly)
							{
								string value7 = dataItem.DataDict["Par_Gebäudetechnik_Kommentar"].ToString();
								parameter.Set(value7);
							}
							// Rotation and the top level are set only on creation. Updates change
							// only position and parameter values.
							if (famSym.LookupParameter("CAx Typ").AsString().StartsWith("WS") || famSym.LookupParameter("CAx Typ").AsString().StartsWith("WD"))
							{
								parameter = familyInstance.LookupParameter("OKB_zu_Achse");
								if (parameter != null && !parameter.IsReadOnly)
								{
									double value8 = (dataItem.DataDict["Par_OKB_zu_Achse"] as double?) ?? 0.0;
									parameter.Set(value8);
								}
								parameter = familyInstance.LookupParameter("Tiefe");
								if (parameter != null && !parameter.IsReadOnly)
								{
									double value9 = (dataItem.DataDict["Par_Tiefe"] as double?) ?? 0.0;
									parameter.Set(value9);
								}
								parameter = familyInstance.LookupParameter("Trassenbreite");
								if (parameter != null && !parameter.IsReadOnly)
								{
									double value10 = (dataItem.DataDict["Par_Trassenbreite"] as double?) ?? 0.0;
									parameter.Set(value10);
								}
								parameter = familyInstance.LookupParameter("Trassenhöhe");
								if (parameter != null && !parameter.IsReadOnly)
								{
									double value11 = (dataItem.DataDict["Par_Trassenhöhe"] as double?) ?? 0.0;
									parameter.Set(value11);
								}
								parameter = familyInstance.LookupParameter("X_Überstand");
								if (parameter != null && !parameter.IsReadOnly)
								{
									double value12 = (dataItem.DataDict["Par_X_Überstand"] as double?) ?? 0.0;
									parameter.Set(value12);
								}
								parameter = familyInstance.LookupParameter("Z_Überstand");
								if (parameter != null && !parameter.IsReadOnly)
								{
									double value13 = (dataItem.DataDict["Par_Z_Überstand"] as double?) ?? 0.0;
									parameter.Set(value13);
								}
							}
							else if (famSym.LookupParameter("CAx Typ").AsString().StartsWith("DD"))
							{
								parameter = familyInstance.LookupParameter("Versatz");
								if (parameter != null && !parameter.IsReadOnly)
								{
									double value14 = (dataItem.DataDict["Par_Versatz"] as double?) ?? 0.0;
									parameter.Set(value14);
								}
								parameter = familyInstance.LookupParameter("Offset");
								if (parameter != null && !parameter.IsReadOnly)
								{
									double value15 = (dataItem.DataDict["Par_Offset"] as double?) ?? 0.0;
									parameter.Set(value15);
								}
								parameter = familyInstance.LookupParameter("Z_Niveauversatz");
								if (parameter != null && !parameter.IsReadOnly)
								{
									double value16 = (dataItem.DataDict["Par_Z_Niveauversatz"] as double?) ?? 0.0;
									parameter.Set(value16);
								}
								parameter = familyInstance.LookupParameter("Breite_Obj");
								if (parameter != null && !parameter.IsReadOnly)
								{
									double value17 = (dataItem.DataDict["Par_Breite_Obj"] as double?) ?? 0.0;
									parameter.Set(value17);
								}
								parameter = familyInstance.LookupParameter("Tiefe_Obj");
								if (parameter != null && !parameter.IsReadOnly)
								{
									double value18 = (dataItem.DataDict["Par_Tiefe_Obj"] as double?) ?? 0.0;
									parameter.Set(value18);
								}
								parameter = familyInstance.LookupParameter("X_Überstand");
								if (parameter != null && !parameter.IsReadOnly)
								{
									double value19 = (dataItem.DataDict["Par_X_Überstand"] as double?) ?? 0.0;
									parameter.Set(value19);
								}
								parameter = familyInstance.LookupParameter("Y_Überstand");
								if (parameter != null && !parameter.IsReadOnly)
								{
									double value20 = (dataItem.DataDict["Par_Y_Überstand"] as double?) ?? 0.0;
									parameter.Set(value20);
								}
								parameter = familyInstance.LookupParameter("Deckenhöhe");
								if (parameter != null && !parameter.IsReadOnly)
								{
									double value21 = (dataItem.DataDict["Par_Deckenhöhe"] as double?) ?? 0.0;
									parameter.Set(value21);
								}
							}
							// The comment becomes "geändert: " and the batch date, replacing any
							// value from Par_Kommentar written above.
							parameter = familyInstance.LookupParameter("CAx_Kommentar");
							if (parameter != null && !parameter.IsReadOnly)
							{
								CultureInfo provider2 = new CultureInfo("de-DE");
								parameter.Set("geändert: " + App.TimeStamp.ToString("d", provider2));
							}
							familyInstance.Pinned = true;
						}
					}
					transaction.Commit();
				}
				if (familyInstance != null)
				{
					using SQLiteConnection sQLiteConnection = new SQLiteConnection($"Data Source={App.ThisApp.FileName};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;");
					using SQLiteCommand sQLiteCommand = new SQLiteCommand(sQLiteConnection);
					sQLiteConnection.Open();
					SQLiteTransaction transaction2 = sQLiteConnection.BeginTransaction();
					try
					{
						sQLiteCommand.Transaction = transaction2;
						// ImportedUniqueId is left unchanged, because the row already points at
						// this element.
						sQLiteCommand.CommandText = "UPDATE CAx_Openings SET LastRead=@timestamp WHERE ExportedUniqueId=@ExpUniqueId";
						sQLiteCommand.Prepare();
						sQLiteCommand.Parameters.AddWithValue("@timestamp", App.TimeStamp);
						sQLiteCommand.Parameters.AddWithValue("@ExpUniqueId", dataItem.DataDict["ExportedUniqueId"].ToString());
						sQLiteCommand.ExecuteNonQuery();
						transaction2.Commit();
					}
					catch (Exception ex)
					{
						transaction2.Rollback();
						Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
						Trace.Indent();
						Trace.WriteLine(ex.StackTrace);
						Trace.Unindent();
						Trace.Flush();
					}
					finally
					{
						sQLiteConnection.Close();
					}
					// Counted even when the LastRead update failed and was rolled back.
					i_mod++;
				}
			}
			catch (SQLiteException ex2)
			{
				Trace.WriteLine($"[{DateTime.Now}]:{ex2.Message}");
				Trace.Indent();
				Trace.WriteLine(ex2.StackTrace);
				Trace.Unindent();
				Trace.Flush();
			}
		}

		/// <summary>
		/// Maps the cursor to model coordinates in the active view. It takes the cursor's fraction
		/// of the window width and height and scales the X and Y of the zoom-corner diagonal by
		/// them. With window Top 100, Bottom 500 and cursor Y 400, the vertical fraction is
		/// (400-500)/(100-500) = 0.25, a quarter of the way up from the bottom. A null active UI
		/// view makes GetWindowRectangle throw.
		/// </summary>
		private XYZ getP3(UIDocument uidoc)
		{
			UIView activeUiView = GetActiveUiView(uidoc);
			Autodesk.Revit.DB.Rectangle windowRectangle = activeUiView.GetWindowRectangle();
			System.Drawing.Point position = Cursor.Position;
			Cursor.Position = new System.Drawing.Point(position.X, position.Y);
			double num = (double)(position.X - windowRectangle.Left) / (double)(windowRectangle.Right - windowRectangle.Left);
			double num2 = (double)(position.Y - windowRectangle.Bottom) / (double)(windowRectangle.Top - windowRectangle.Bottom);
			IList<XYZ> zoomCorners = activeUiView.GetZoomCorners();
			XYZ p = zoomCorners[0];
			XYZ xYZ = zoomCorners[1] - p;
			return p + num * xYZ.X * XYZ.BasisX + num2 * xYZ.Y * XYZ.BasisY;
		}

		/// <summary>
		/// Returns the open UI view whose ViewId is the active view's id, or null if none matches.
		/// </summary>
		private UIView GetActiveUiView(UIDocument uidoc)
		{
			View activeView = uidoc.Document.ActiveView;
			IList<UIView> openUIViews = uidoc.GetOpenUIViews();
			UIView result = null;
			foreach (UIView item in openUIViews)
			{
				if (item.ViewId.Equals(activeView.Id))
				{
					result = item;
					break;
				}
			}
			return result;
		}

		/// <summary>
		/// Attached during a batch, it sees the failures of every transaction that commits. It
		/// records DuplicateInstances pairs in overlappingElements and calls DeleteWarning on every
		/// failure message of any kind, so duplicate warnings do not interrupt the import.
		/// </summary>
		public static void FailuresProcessor(object sender, Autodesk.Revit.DB.Events.FailuresProcessingEventArgs e)
		{
			bool flag = false;
			Autodesk.Revit.ApplicationServices.Application application = sender as Autodesk.Revit.ApplicationServices.Application;
			using UIApplication uIApplication = new UIApplication(application);
			_ = uIApplication.ActiveUIDocument.Document;
			FailuresAccessor failuresAccessor = e.GetFailuresAccessor();
			// The messages are copied to a list before the loop, because warnings are deleted
			// while it runs.
			foreach (FailureMessageAccessor item in failuresAccessor.GetFailureMessages().ToList())
			{
				try
				{
					FailureDefinitionId failureDefinitionId = item.GetFailureDefinitionId();
					if (!(failureDefinitionId == BuiltInFailures.InaccurateFailures.InaccurateSketchLine) && !(failureDefinitionId == BuiltInFailures.InaccurateFailures.InaccurateLine) && failureDefinitionId == BuiltInFailures.OverlapFailures.DuplicateInstances)
					{
						List<ElementId> list = item.GetFailingElementIds().ToList();
						// Only the first pair for a key is kept. A failure with fewer than two ids
						// throws on the second index; the exception is logged and that warning is
						// not deleted.
						if (!overlappingElements.ContainsKey(list[0]))
						{
							// In the Yes/No resolution of Execute, Yes deletes the key side and No
							// deletes the value side, replacing its UniqueId in the database by the
							// UniqueId of the key element.
							overlappingElements.Add(list[0], list[1]);
						}
					}
					// A message that cannot be deleted throws here, is logged, and leaves the flag
					// as it is.
					failuresAccessor.DeleteWarning(item);
					flag = true;
				}
				catch (Exception ex)
				{
					Trace.WriteLine($"[{DateTime.Now}]:{ex.Message}");
					Trace.Indent();
					Trace.WriteLine(ex.StackTrace);
					Trace.Unindent();
					Trace.Flush();
				}
			}
			if (flag)
			{
				e.SetProcessingResult(FailureProcessingResult.ProceedWithCommit);
			}
			e.SetProcessingResult(FailureProcessingResult.Continue);
		}
	}
}
