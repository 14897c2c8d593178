/*
 * Carries out the add-in's work inside Revit when its external event fires. It can export
 * AUSSP-marked generic-model instances and their families to a SQLite database, import them back
 * as instances, reconcile comment values, sync the open forms or highlight elements. Long jobs run
 * as chains: a start request switches the request id to a per-item step, requeues it and raises
 * the event. Each later call handles the first list item, removes it and requeues until the list
 * is empty. Static counters, the duplicate-pair map and App state such as TimeStamp and the cancel
 * flags carry over between those calls.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.UI;
using DalroMex;
using VelvaTro_Utils;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Util = VelvaTro_Utils.Util;

namespace OpeningsTransfer
{
	/// <summary>
	/// Handles one queued request per call in Revit's API context. Chained steps queue their next
	/// request through App.ThisApp.MyHandler.Request and then raise App.ThisApp.MyExEvent.
	/// </summary>
	public class RequestHandler : IExternalEventHandler
	{
		/// <summary>
		/// Millimetres per foot, the ratio between Revit's internal length unit and millimetres.
		/// </summary>
		private const double FT2MM = 304.8;

		private const double EPS = 1e-07;

		private readonly Data m_data = new Data();

		/// <summary>
		/// Holds the pending request. Execute removes it with Take, and each chain step puts the
		/// updated request back with MakeXRequest before raising the event again.
		/// </summary>
		public Request Request { get; } = new Request();

		public RequestHandler()
		{
		}

		/// <summary>
		/// Pairs of element ids taken from duplicate-instance warnings by FailuresProcessor during
		/// an import. It is cleared when an import starts and read when the import completes.
		/// </summary>
		private static Dictionary<ElementId, ElementId> overlappingElements = new Dictionary<ElementId, ElementId>();

		/// <summary>
		/// Pops the top entry off the first stack of the topmost SelStack tuple. It returns whether
		/// that stack still holds entries, so a caller can repeat until it returns false. The
		/// document argument is not used, and WriteElementToDb below behaves the same way.
		/// </summary>
		public static RequestHandlerFunction WriteFamilyToDb = delegate (Document doc, ExchangeRequest xrequest)
		{
			xrequest.SelStack.Peek().Item1.Pop();
			return xrequest.SelStack.Peek().Item1.Any();
		};

		public static RequestHandlerFunction WriteElementToDb = delegate (Document doc, ExchangeRequest xrequest)
		{
			xrequest.SelStack.Peek().Item1.Pop();
			return xrequest.SelStack.Peek().Item1.Any();
		};

		/// <summary>
		/// Runs an update of an open window. Where WPF is missing (Mono: the tests and the host
		/// example) the update cannot load; it is skipped and the request's own work goes on.
		/// </summary>
		private static void Ui(Action update)
		{
			try
			{
				update();
			}
			catch (Exception ex) when (ex is TypeLoadException || ex is FileNotFoundException)
			{
				Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
			}
		}

		public string GetName() => Resources.VelvaTro.RequestHandlerName;

		/// <summary>
		/// Reads the active document once per call, takes the single pending request and dispatches
		/// on its id. Any exception that a case does not catch itself is traced, and the finally
		/// block wakes both forms whichever request ran.
		/// </summary>
		public void Execute(UIApplication uiapp)
		{
			UIDocument activeUIDocument = uiapp.ActiveUIDocument;
			Autodesk.Revit.ApplicationServices.Application application = uiapp.Application;
			Document document = activeUIDocument.Document;
			try
			{
				// Grab request id and perform action specified
				//
				ExchangeRequest xrequest = Request.Take();
				_ = App.ThisApp.FileName;
				switch (xrequest.ReqId)
				{
					case RequestId.None:
						break;
					case RequestId.ExportElementsToDatabase:
					{
						// Every database access in this class opens its own pooled connection to
						// App.ThisApp.FileName with this same connection string, so no connection
						// is held between calls.
						using (SQLiteConnection dbcon = new SQLiteConnection(string.Format("Data Source={0};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;", App.ThisApp.FileName)))
						using (SQLiteCommand cmd = new SQLiteCommand(dbcon))
						{
							dbcon.Open();
							// A cancel pressed before the chain starts resets the flag and leaves
							// without exporting anything.
							if (App.CancelExport)
							{
								App.CancelExport = false;
								break;
							}
							// load CAx_Openings columns
							DataTable colNames = new DataTable();
							try
							{
								cmd.CommandText = "PRAGMA table_info(CAx_Openings);";
								SQLiteDataAdapter sqda = new SQLiteDataAdapter(cmd);
								sqda.Fill(colNames);
							}
							catch (Exception ex)
							{
								Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
								Trace.Indent();
								Trace.WriteLine(ex.StackTrace);
								Trace.Unindent();
								Trace.Flush();
							}

							var dbColumns = colNames.AsEnumerable().Select(r => r["name"].ToString()).ToList();
							// Families are stored first, so the CAx_Families blobs exist before
							// the ExportElement steps write any opening row.
							WriteFamiliesToDatabase(document, cmd, xrequest.SelListe);

							Ui(() => App.ThisApp.MyOTWriteForm.WriteProgressBar.Value = 0);
							// From here on the bar counts elements. Its maximum is the number of
							// items, and each ExportElement step sets its value to the number
							// already done.
							Ui(() => App.ThisApp.MyOTWriteForm.WriteProgressBar.Maximum = xrequest.SelListe.Count);

							// One timestamp serves the whole chain, so every exported row gets the
							// same LastWrite and the final UserLog row records the same moment.
							App.TimeStamp = DateTime.Now;
							// Turns this request into the first per-item step. IntValue keeps the
							// original count for progress, the request is requeued and the event
							// raised, so Execute runs again later with ExportElement.
							xrequest.ReqId = RequestId.ExportElement;
							xrequest.IntValue = xrequest.SelListe.Count;
							App.ThisApp.MyHandler.Request.MakeXRequest(xrequest);
							App.ThisApp.MyExEvent.Raise();
						}
						break;
					}

					case RequestId.ExportElement:
					{
						// A cancel stops the chain here. The flag is reset and no further request
						// is queued, so the remaining items are left unexported.
						if (App.CancelExport)
						{
							App.CancelExport = false;
							break;
						}
						try
						{
							if (xrequest.SelListe.Any())
							{
								// Exactly one item is exported per call. It is removed before
								// requeuing, so the list shrinks by one each round and the else
								// branch runs once it is empty.
								ExportElement(document, xrequest.SelListe.ElementAt(0));
								xrequest.SelListe.RemoveAt(0);
								App.ThisApp.MyHandler.Request.MakeXRequest(xrequest);
								App.ThisApp.MyExEvent.Raise();

								// The number of items done so far. With IntValue 10 and 7 items
								// left, idx is 3 and the text reports 3 of 10.
								int idx = xrequest.IntValue - xrequest.SelListe.Count;

								Ui(() => App.ThisApp.MyOTWriteForm.WriteProgressBar.Value = idx);
								Ui(() => App.ThisApp.MyOTWriteForm.SetInfoText(string.Format(Resources.VelvaTro.ElementsCreated, idx, xrequest.IntValue)));
							}
							else
							{
								// Speichervorgang ist abgeschlossen
								//
								using (SQLiteConnection dbcon = new SQLiteConnection(string.Format("Data Source={0};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;", App.ThisApp.FileName)))
								using (SQLiteCommand cmd = new SQLiteCommand(dbcon))
								{
									dbcon.Open();
									SQLiteTransaction transaction = dbcon.BeginTransaction();
									Ui(() => App.ThisApp.MyOTWriteForm.RefreshDb_Click(null, null));

									// The UserLog row marks an export with Is_TgaUser true and the
									// chain's start time. The import completion writes false
									// instead.
									var dict = new Dictionary<string, object>()
									{
										{ "Is_TgaUser", true },
										{ "UserTime", App.TimeStamp }
									};

									cmd.Transaction = transaction;
									SQLiteHelper sqlite_db = new SQLiteHelper(cmd);
									sqlite_db.Insert("UserLog", dict, false);
									transaction.Commit();

									// The message box is owned by a temporary TopMost form, so it
									// opens in front. The form is disposed right after the box
									// closes.
									using (var dummy = new System.Windows.Forms.Form { TopMost = true })
									{
										MessageBox.Show(dummy, Resources.VelvaTro.AllExported, Resources.VelvaTro.ExportElements);
									}
								}
							}
						}
						catch (SQLiteException ex)
						{
							Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
							Trace.Indent();
							Trace.WriteLine(ex.StackTrace);
							Trace.Unindent();
							Trace.Flush();
						}
						finally
						{
							// Runs after every ExportElement step, not only the last one. Removing
							// a handler that is not subscribed has no effect on a C# event, and
							// selection-changed handling is re-added each time.
							application.FailuresProcessing -= FailuresProcessor;
							App.ThisApp.AddSelectionChangedEvent();
						}
						break;
					}
					case RequestId.ImportElementsFromDatabase:
					{
						// Synchronisation mit Datenbank
						//
						try
						{
							using (SQLiteConnection dbcon = new SQLiteConnection(string.Format("Data Source={0};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;", App.ThisApp.FileName)))
							using (SQLiteCommand cmd = new SQLiteCommand(dbcon))
							{
								dbcon.Open();

								// load CAx_Openings columns
								DataTable colNames = new DataTable();
								try
								{
									cmd.CommandText = "PRAGMA table_info(CAx_Openings);";
									SQLiteDataAdapter sqda = new SQLiteDataAdapter(cmd);
									sqda.Fill(colNames);
								}
								catch (Exception ex)
								{
									Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
									Trace.Indent();
									Trace.WriteLine(ex.StackTrace);
									Trace.Unindent();
									Trace.Flush();
								}

								App.TimeStamp = DateTime.Now;
								var dbColumns = colNames.AsEnumerable().Select(r => r["name"].ToString()).ToList();

								var missingTypesList = new List<DataItem>();

								I_del = 0;
								I_new = 0;
								I_mod = 0;

								// Collects items that were imported before, that is with a
								// non-empty ImportedUniqueId, but whose instance is no longer in
								// the project.
								foreach (DataItem item in xrequest.SelListe)
								{
									Element elem = document.GetElement(item.ImportedUniqueId);
									// Wenn eine ImportedUniqueId vorhanden ist, aber der Element nicht im Projekt gefunden wird, ...
									if (item.ImportedUniqueId != Guid.Empty.ToString() && elem == null)
									{
										missingTypesList.Add(item);
									}
								}

								// Answering Yes resets those rows instead of importing:
								// ImportedUniqueId goes back to the empty GUID and LastRead to
								// DateTime.MinValue, matched by ExportedUniqueId. The read form is
								// then resynced. Answering No, or having no missing items, goes on
								// to the import.
								if (missingTypesList.Count > 0 && System.Windows.Forms.MessageBox.Show(string.Format(Resources.VelvaTro.ElementsNotFoundMsg, missingTypesList.Count), Resources.VelvaTro.ElementsNotFoundMsg,
									MessageBoxButtons.YesNo, MessageBoxIcon.Asterisk) == DialogResult.Yes)
								{
									// ... zurücksetzen
									if (File.Exists(App.ThisApp.FileName))
									{
										SQLiteHelper sqlite_db = new SQLiteHelper(cmd);
										foreach(DataItem item in missingTypesList)
										{
											Dictionary<string, object> data = new Dictionary<string, object>();
											data.Add("ImportedUniqueId", Guid.Empty.ToString());
											data.Add("LastRead", DateTime.MinValue);

											sqlite_db.Update("CAx_Openings", data, "ExportedUniqueId", item.DataDict["ExportedUniqueId"]);
										}
									}
									Ui(() => App.ThisApp.MyOTReadForm.SyncWithDB());
								}
								else
								{
									// Selection-changed handling stays off and FailuresProcessor
									// stays subscribed for the whole import chain. The cancel,
									// empty-list, error and completion paths each undo both.
									App.ThisApp.RemoveSelectionChangedEvent();

									application.FailuresProcessing += FailuresProcessor;

									var familyNames = new HashSet<string>();

									// progressbar setzen
									Ui(() => App.ThisApp.MyOTReadForm.ReadProgressBar.Value = 0);
									Ui(() => App.ThisApp.MyOTReadForm.ReadProgressBar.Maximum = xrequest.SelListe.Count);

									// Loads any family that the selected items need and the
									// project lacks, before the first instance is placed.
									LoadCAxFamilies(document, cmd, familyNames, xrequest.SelListe);

									// Pairs from an earlier import are discarded, so the
									// end-of-import count and dialog cover this run only.
									overlappingElements.Clear();

									// eine Sicherung* der aktuellen Datenbank anlegen.
									// *die Sicherung ist schreibgeschützt
									//
									if (File.Exists(App.ThisApp.FileName))
									{
										// The backup sits next to the database with _org added
										// before the extension. For openings.db the backup is
										// openings_org.db.
										string path = Path.GetDirectoryName(App.ThisApp.FileName);
										path = Path.Combine(path, Path.GetFileNameWithoutExtension(App.ThisApp.FileName));
										path += "_org" + Path.GetExtension(App.ThisApp.FileName);
										// File.Copy cannot overwrite a read-only file. The flag
										// left on the previous backup is therefore cleared first
										// and set again once the copy is done.
										if (File.Exists(path))
										{
											FileInfo fileInfo = new FileInfo(path);
											File.SetAttributes(path, fileInfo.Attributes & ~FileAttributes.ReadOnly);
										}
										File.Copy(App.ThisApp.FileName, path, true);
										// Backup-Datei ist schreibgeschützt
										FileInfo fileInfo2 = new FileInfo(path);
										File.SetAttributes(path, fileInfo2.Attributes | FileAttributes.ReadOnly);
									}

									if (xrequest.SelListe.Any())
									{
										App.TimeStamp = DateTime.Now;

										xrequest.ReqId = RequestId.ImportElement;
										// IntValue keeps the total, so the progress value and the
										// ElementsCreated text can be computed as items are
										// removed.
										xrequest.IntValue = xrequest.SelListe.Count;
										App.ThisApp.MyHandler.Request.MakeXRequest(xrequest);
										App.ThisApp.MyExEvent.Raise();
									}
									else
									{
										// With nothing to import the chain never starts, so the
										// failure handler and selection handling are restored
										// here.
										application.FailuresProcessing -= FailuresProcessor;
										Ui(() => App.ThisApp.MyOTReadForm.ReadProgressBar.Value = 0);
										App.ThisApp.AddSelectionChangedEvent();
									}
								}
							}
						}
						catch (Exception ex)
						{
							// Any failure while preparing the import also restores the failure
							// handler, the progress bar and selection handling before the error is
							// traced.
							application.FailuresProcessing -= FailuresProcessor;

							Ui(() => App.ThisApp.MyOTReadForm.ReadProgressBar.Value = 0);
							App.ThisApp.AddSelectionChangedEvent();

							Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
							Trace.Indent();
							Trace.WriteLine(ex.StackTrace);
							Trace.Unindent();
							Trace.Flush();
							break;
						}
						break;
					}

					case RequestId.ImportElement:
					{
						// When import is cancelled the chain stops. CancelImport is reset and the
						// failure handler and selection-changed handling are restored.
						if (App.CancelImport)
						{
							App.CancelImport = false;
							application.FailuresProcessing -= FailuresProcessor;
							Ui(() => App.ThisApp.MyOTReadForm.ReadProgressBar.Value = 0);
							App.ThisApp.AddSelectionChangedEvent();
							break;
						}

						try
						{
							if (xrequest.SelListe.Any())
							{
								// CreateElement deletes, creates or updates the one instance that
								// matches the item's row type. It traces its own errors, so the
								// chain continues with the next item.
								CreateElement(activeUIDocument, xrequest.SelListe.ElementAt(0));
								xrequest.SelListe.RemoveAt(0);
								App.ThisApp.MyHandler.Request.MakeXRequest(xrequest);
								App.ThisApp.MyExEvent.Raise();

								int idx = xrequest.IntValue - xrequest.SelListe.Count;

								// progressbar setzen
								Ui(() => App.ThisApp.MyOTReadForm.ReadProgressBar.Value = ((idx < xrequest.IntValue) ? idx % App.ThisApp.MyOTReadForm.ReadProgressBar.Maximum - 0.5 : xrequest.IntValue));
								Ui(() => App.ThisApp.MyOTReadForm.SetInfoText(string.Format(Resources.VelvaTro.ElementsCreated, idx, xrequest.IntValue)));
							}
							else
							{
								// Import-Vorgang ist abgeschlossen
								//
								// UserLog bearbeiten
								//
								using (SQLiteConnection dbcon = new SQLiteConnection(string.Format("Data Source={0};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;", App.ThisApp.FileName)))
								using (SQLiteCommand cmd = new SQLiteCommand(dbcon))
								{
									dbcon.Open();
									SQLiteTransaction transaction = dbcon.BeginTransaction();

									// Is_TgaUser false marks this UserLog row as an import.
									// UserTime is the chain's start time.
									var dict = new Dictionary<string, object>()
									{
										{ "Is_TgaUser", false },
										{ "UserTime", App.TimeStamp }
									};

									cmd.Transaction = transaction;
									SQLiteHelper sqlite_db = new SQLiteHelper(cmd);
									sqlite_db.Insert("UserLog", dict, false);
									transaction.Commit();
								}

								// Dubletten löschen

								if (overlappingElements.Any())
								{
									// Geometrische Dubletten gefunden
									//
									DialogResult yesno;
									// The count is the number of pairs that FailuresProcessor
									// recorded during this import.
									using (var dummy = new System.Windows.Forms.Form { TopMost = true })
									{
										yesno = MessageBox.Show(dummy, string.Format(Resources.VelvaTro.ResultMsg, overlappingElements.Count), Resources.VelvaTro.OverlappingElements, MessageBoxButtons.YesNo, MessageBoxIcon.Warning);
									}

									using (var trans_elem = new Transaction(document))
									{
										trans_elem.Start("overlapping elements");

										// Yes deletes the newly created duplicates. No first moves
										// the database links from each new instance to its
										// existing twin, then deletes the new instances once that
										// update has committed, so the rows point at elements that remain.
										if (yesno == DialogResult.Yes)
										{
											// Deleting the dictionary's values removes only the
											// second element of each pair.
											document.Delete(overlappingElements.Values);
										}
										else
										{
											bool dbUpdated = false;
											using (SQLiteConnection sqLiteConnection = new SQLiteConnection(string.Format("Data Source={0};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;", App.ThisApp.FileName)))
											using (SQLiteCommand sqLiteCommand = new SQLiteCommand(sqLiteConnection))
											{
												sqLiteConnection.Open();
												SQLiteTransaction sqLiteTransaction = sqLiteConnection.BeginTransaction();

												try
												{
													sqLiteCommand.Transaction = sqLiteTransaction;
													// The statement is prepared once and executed per
													// pair, with the parameters of that pair.
													sqLiteCommand.CommandText = "UPDATE [CAx_Openings] SET ImportedUniqueId=@impUid WHERE ImportedUniqueId=@newUid";
													sqLiteCommand.Prepare();
													// Each pair's key is the existing element and its
													// value the new one. A row whose ImportedUniqueId
													// equals the new instance's UniqueId ends up holding
													// the existing instance's UniqueId instead.
													foreach (KeyValuePair<ElementId, ElementId> kvp in overlappingElements)
													{
														Element existingElem = document.GetElement(kvp.Key);
														Element newElem = document.GetElement(kvp.Value);
														sqLiteCommand.Parameters.Clear();
														sqLiteCommand.Parameters.AddWithValue("@newUid", newElem.UniqueId.ToString());
														sqLiteCommand.Parameters.AddWithValue("@impUid", existingElem.UniqueId.ToString());
														sqLiteCommand.ExecuteNonQuery();
													}
													// Commit transaction
													sqLiteTransaction.Commit();
													dbUpdated = true;
												}
												catch (Exception ex3)
												{
													// A failed relink rolls back every pair together, so
													// no row is left half moved.
													sqLiteTransaction.Rollback();
													Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex3.Message));
													Trace.Indent();
													Trace.WriteLine(ex3.StackTrace);
													Trace.Unindent();
													Trace.Flush();
												}
												finally
												{
													// In the No branch the failure handler, the progress
													// bar and selection handling are restored here,
													// before the Revit transaction commits.
													application.FailuresProcessing -= FailuresProcessor;

													Ui(() => App.ThisApp.MyOTReadForm.ReadProgressBar.Value = 0);
													App.ThisApp.AddSelectionChangedEvent();
												}
											}

											// When the relink rolled back, the new instances are
											// kept, because their rows still reference them.
											if (dbUpdated)
												document.Delete(overlappingElements.Values);
										}

										trans_elem.Commit();

										// The chain is over, so a late cancel press must not carry
										// into the next import. The cancel button is disabled as
										// well.
										App.CancelImport = false;
										Ui(() => App.ThisApp.MyOTReadForm.Button_cancelImport.IsEnabled = false);
									}
								}

								// Nachricht vor der temporären Deaktivierung des Fehlermeldungs-Eventhandlers zusammenstellen ...
								//
								Ui(() => App.ThisApp.MyOTReadForm.SyncWithDB());
								using (var dummy = new System.Windows.Forms.Form { TopMost = true })
								{
									// I_del, I_new and I_mod were reset when this import started
									// and were counted by CreateElement's helpers.
									// overlappingElements is not cleared here, so its count stays
									// until the next import clears it.
									MessageBox.Show(dummy, string.Format(Resources.VelvaTro.ResultMsg2, I_del, I_new, I_mod, overlappingElements.Count), "Elemente importiert");
								}

								// An optional OT_Message.txt in the add-in folder is shown as an
								// extra note after every completed import.
								string path = Path.Combine(App.AddinDirectory, "OT_Message.txt");
								if (File.Exists(path))
								{
									string message = File.ReadAllText(path);
									VelvaTro_Utils.Util.InfoMsg("Geänderte Elemente Prüfen", message, MessageBoxButtons.OK);
								}
								// Final restore for the import chain. The Yes branch above depends
								// on it, since only the No branch restored these settings earlier.
								application.FailuresProcessing -= FailuresProcessor;

								Ui(() => App.ThisApp.MyOTReadForm.ReadProgressBar.Value = 0);
								App.ThisApp.AddSelectionChangedEvent();
							}
						}
						catch (Exception ex)
						{
							// An exception here is traced after the failure handler, the progress
							// bar and selection handling are restored. If it occurs before
							// MakeXRequest, no further step is queued and the chain stops.
							application.FailuresProcessing -= FailuresProcessor;
							Ui(() => App.ThisApp.MyOTReadForm.ReadProgressBar.Value = 0);
							App.ThisApp.AddSelectionChangedEvent();

							Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
							Trace.Indent();
							Trace.WriteLine(ex.StackTrace);
							Trace.Unindent();
							Trace.Flush();
						}
						break;
					}
					case RequestId.AdjustComments:
					{
						// Starts the comment chain only when there are items. With an empty list
						// nothing is queued and only the counters are reset. Raise only schedules
						// the next call, so the counters are already zero when the first
						// AdjustComment step runs.
						if (xrequest.SelListe.Any())
						{
							App.TimeStamp = DateTime.Now;

							xrequest.ReqId = RequestId.AdjustComment;
							xrequest.IntValue = xrequest.SelListe.Count;
							App.ThisApp.MyHandler.Request.MakeXRequest(xrequest);
							App.ThisApp.MyExEvent.Raise();
						}
						// I_mod is reset here, together with I_epMod and I_dbMod, which
						// AdjustComment counts into.
						I_mod = 0;
						I_epMod = 0;
						I_dbMod = 0;
						break;
					}
					case RequestId.AdjustComment:
					{
						// The AdjustComment chain shares the import's cancel flag. It stops here
						// without resetting that flag.
						if (App.CancelImport)
							break;

						try
						{
							if (xrequest.SelListe.Any())
							{
								// The counters are passed by ref, so AdjustCommentParameter adds
								// to the static fields directly. They are reported once the list
								// is empty.
								AdjustCommentParameter(activeUIDocument, xrequest.SelListe.ElementAt(0), ref I_epMod, ref I_dbMod);
								xrequest.SelListe.RemoveAt(0);
								App.ThisApp.MyHandler.Request.MakeXRequest(xrequest);
								App.ThisApp.MyExEvent.Raise();

								int idx = xrequest.IntValue - xrequest.SelListe.Count;

								// progressbar setzen
								Ui(() => App.ThisApp.MyOTXchangeForm.ReadProgressBar.Value = ((idx < xrequest.IntValue) ? idx % App.ThisApp.MyOTXchangeForm.ReadProgressBar.Maximum - 0.5 : xrequest.IntValue));
								Ui(() => App.ThisApp.MyOTXchangeForm.SetInfoText(string.Format(Resources.VelvaTro.ElementsEdited, idx, xrequest.IntValue)));
							}
							else
							{
								using (var dummy = new System.Windows.Forms.Form { TopMost = true })
								{
									MessageBox.Show(dummy, string.Format(Resources.VelvaTro.ResultCmdMsg1, I_epMod, I_dbMod));
								}
							}
						}
						catch (Exception ex)
						{
							Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
							Trace.Indent();
							Trace.WriteLine(ex.StackTrace);
							Trace.Unindent();
							Trace.Flush();
						}
						break;
					}
					case RequestId.GetDataValues:
					case RequestId.SyncWithDB:
					{
						using (var collector = new FilteredElementCollector(document))
						{
							// Only visible, non-linked generic-model instances in the active view
							// are gathered. GetElementParameterValues keeps those whose type is
							// marked AUSSP.
							var collection = collector
								.WhereElementIsNotElementType()
								.OfCategory(BuiltInCategory.OST_GenericModel)
								.OfClass(typeof(FamilyInstance))
								.Where(e => !e.IsExternalFileReference()
											&& !e.IsHidden(document.ActiveView)
											&& e.IsValidObject)
								.ToList();

							App.TimeStamp = DateTime.Now;

							var selList = GetElementParameterValues(document, collection);

							// Open form was clicked
							Ui(() =>
							{
							// The read form takes precedence: when both forms are visible, only
							// the read form receives the list.
							if (App.ThisApp.MyOTReadForm != null && App.ThisApp.MyOTReadForm.IsVisible)
								App.ThisApp.MyOTReadForm.ReadParameterData(selList);
							else if (App.ThisApp.MyOTWriteForm != null && App.ThisApp.MyOTWriteForm.IsVisible)
								App.ThisApp.MyOTWriteForm.ReadParameterData(selList);
							});

						}
						// Form ist noch offen
						Ui(() =>
						{
						if (App.ThisApp.MyOTReadForm != null && App.ThisApp.MyOTReadForm.IsVisible)
						{
							App.ThisApp.MyOTReadForm.SyncWithDB();
						}
						else if (App.ThisApp.MyOTWriteForm != null && App.ThisApp.MyOTWriteForm.IsVisible)
						{
							App.ThisApp.MyOTWriteForm.SyncWithDB();
						}
						else if (App.ThisApp.MyOTXchangeForm != null && App.ThisApp.MyOTXchangeForm.IsVisible)
						{
							// The exchange form is synced only when ReadElementDBParameters
							// returns at least one opening. The read and write forms are resynced
							// whenever they are visible.
							App.OpeningsList = OpeningsTransferHelper.ReadElementDBParameters(document, xrequest.boolValue, true);
							if (App.OpeningsList.Any())
								App.ThisApp.MyOTXchangeForm.SyncWithDB();
						}
						});
						break;
					}
					case RequestId.AddSelectionChangedEvent:
					{
						App.ThisApp.AddSelectionChangedEvent();
						break;
					}
					case RequestId.RemoveSelectionChangedEvent:
					{
						App.ThisApp.RemoveSelectionChangedEvent();
						break;
					}
					case RequestId.FormClosedEvent:
						{
							// Removes the idle-task handler and clears its delegate before the
							// external event is disposed. After this MyExEvent is null, and
							// nothing can be raised through it until it is set again.
							if (App.ThisApp.MySelectionChangedWatcher != null)
							{
								App.ThisApp.MySelectionChangedWatcher.removeHandlerFromIdleTask(App.UiControlledApplication);
								if (App.ThisApp.MySelectionChangedWatcher.OnSelectionChangedDelegate != null)
									App.ThisApp.MySelectionChangedWatcher.OnSelectionChangedDelegate = null;
							}

							App.ThisApp.MyExEvent.Dispose();
							App.ThisApp.MyExEvent = null;
							break;
						}
					case RequestId.HighlightExportedElements:
					case RequestId.HighlightExtDb:
					{
						// Items are looked up by ExportedUniqueId and those without an element are
						// skipped. The current selection is replaced, not extended.
						ICollection<ElementId> selection = new List<ElementId>();
						foreach (DataItem item in xrequest.SelListe)
						{
							Element elem = document.GetElement(item.ExportedUniqueId);
							if (elem != null)
							{
								selection.Add(elem.Id);
							}
						}
						activeUIDocument.Selection.SetElementIds(selection);
						activeUIDocument.ShowElements(selection);
						activeUIDocument.RefreshActiveView();
						break;
					}
					case RequestId.HighlightImportedElements:
					case RequestId.HighlightRvtDb:
					{
						// Same as the exported highlight, but by ImportedUniqueId, which points at
						// the instances this project created on import.
						ICollection<ElementId> selection = new List<ElementId>();
						foreach (DataItem item in xrequest.SelListe)
						{
							Element elem = document.GetElement(item.ImportedUniqueId);
							if (elem != null)
							{
								selection.Add(elem.Id);
							}
						}
						activeUIDocument.Selection.SetElementIds(selection);
						activeUIDocument.ShowElements(selection);
						activeUIDocument.RefreshActiveView();
						break;
					}
					case RequestId.ModifyReadElements:
					{
						// One Revit transaction wraps all items, while each item's row gets its
						// own SQLite transaction. Only items whose imported instance still exists
						// are written.
						using (Transaction trans_elem = new Transaction(document))
						{
							trans_elem.Start("Create Elements");

							using (SQLiteConnection dbcon = new SQLiteConnection(string.Format("Data Source={0};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;", App.ThisApp.FileName)))
							using (SQLiteCommand cmd = new SQLiteCommand(dbcon))
							{
								dbcon.Open();
								App.TimeStamp = DateTime.Now;

								foreach (DataItem item in xrequest.SelListe)
								{
									string uid = item.ImportedUniqueId;
									Element inst = document.GetElement(uid);
									if (inst != null)
									{
										SQLiteTransaction transaction = dbcon.BeginTransaction();
										cmd.Transaction = transaction;
										// LastRead is always written. Each comment column is added
										// only when the item carries a value for it.
										Dictionary<string, object> table_data = new Dictionary<string, object>() { { "LastRead", App.TimeStamp } };

										// Kommentare einlesen
										string[] commentDbKeysArch = {
											"CAx_Architekt_WWW_Verweis",
											"CAx_Architekt_Kommentar",
											"CAx_Tragwerk_WWW_Verweis",
											"CAx_Tragwerk_Kommentar",
											"CAx_Gebäudetechnik_WWW_Verweis",
											"CAx_Gebäudetechnik_Kommentar"
										};

										foreach (string p in commentDbKeysArch)
										{
											Autodesk.Revit.DB.Parameter param = inst.LookupParameter(p);
											if (param != null)
											{
												// Only string-valued parameters take the value.
												// ElementId, Double, Integer and any other storage
												// type hit continue, which moves to the next name.
												switch (param.StorageType)
												{
													case StorageType.ElementId:
														continue;
													case StorageType.Double:
														continue;
													case StorageType.Integer:
														continue;
													case StorageType.String:
														break;
													default:
														continue;
												}

												// Each of the six names must be a key of
												// App.DbParamNamesDict, which maps the Revit
												// parameter name to the database column. DataDict is
												// keyed by that column.
												if (item.DataDict.ContainsKey(App.DbParamNamesDict[p]))
												{
													string stringValue = item.DataDict[App.DbParamNamesDict[p]].ToString();
													param.Set(stringValue);
													table_data.Add(App.DbParamNamesDict[p], stringValue);
												}
											}
										}

										SQLiteHelper wrapper = new SQLiteHelper(cmd);
										// The row is matched by ExportedUniqueId, even though the
										// element was found through its imported id.
										wrapper.Update("CAx_Openings", table_data, "ExportedUniqueId", item.ExportedUniqueId);
										transaction.Commit();
									}
								}
							}
							trans_elem.Commit();
						}
						break;
					}
					case RequestId.ModifyWriteElements:
					{
						// Mirror of ModifyReadElements for the exporting side: elements are found
						// by ExportedUniqueId, and LastWrite is stamped instead of LastRead.
						using (Transaction trans_elem = new Transaction(document))
						{
							trans_elem.Start("Create Elements");

							using (SQLiteConnection dbcon = new SQLiteConnection(string.Format("Data Source={0};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;", App.ThisApp.FileName)))
							using (SQLiteCommand cmd = new SQLiteCommand(dbcon))
							{
								dbcon.Open();
								App.TimeStamp = DateTime.Now;

								foreach (DataItem item in xrequest.SelListe)
								{
									string uid = item.ExportedUniqueId;
									Element inst = document.GetElement(uid);
									if (inst != null)
									{
										SQLiteTransaction transaction = dbcon.BeginTransaction();
										cmd.Transaction = transaction;
										Dictionary<string, object> table_data = new Dictionary<string, object>() { { "LastWrite", App.TimeStamp } };

										// Kommentare einlesen
										string[] commentDbKeysArch = {
											"CAx_Architekt_WWW_Verweis",
											"CAx_Architekt_Kommentar",
											"CAx_Tragwerk_WWW_Verweis",
											"CAx_Tragwerk_Kommentar",
											"CAx_Gebäudetechnik_WWW_Verweis",
											"CAx_Gebäudetechnik_Kommentar"
										};

										foreach (string p in commentDbKeysArch)
										{
											Autodesk.Revit.DB.Parameter param = inst.LookupParameter(p);
											if (param != null)
											{
												switch (param.StorageType)
												{
													case StorageType.ElementId:
														continue;
													case StorageType.Double:
														continue;
													case StorageType.Integer:
														continue;
													case StorageType.String:
														break;
													default:
														continue;
												}

												if (item.DataDict.ContainsKey(App.DbParamNamesDict[p]))
												{
													string stringValue = item.DataDict[App.DbParamNamesDict[p]].ToString();
													param.Set(stringValue);
													table_data.Add(App.DbParamNamesDict[p], stringValue);
												}
											}
										}

										SQLiteHelper wrapper = new SQLiteHelper(cmd);
										wrapper.Update("CAx_Openings", table_data, "ExportedUniqueId", item.ExportedUniqueId);
										transaction.Commit();
									}
								}
							}
							trans_elem.Commit();
						}
						break;
					}
					default:
						break;
				}
			}
			catch (Exception ex)
			{
				Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
				Trace.Indent();
				Trace.WriteLine(ex.StackTrace);
				Trace.Unindent();
				Trace.Flush();
			}
			finally
			{
				// Both forms are woken after every request, including failed and cancelled ones.
				Ui(() => App.ThisApp.WakeOTReadFormUp());
				Ui(() => App.ThisApp.WakeOTWriteFormUp());
			}
		}

		/// <summary>
		/// Counts of instances deleted, created and updated during one import. They are reset when
		/// ImportElementsFromDatabase starts and shown in the completion message.
		/// </summary>
		private static int I_del = 0;

		private static int I_new = 0;

		private static int I_mod = 0;

		/// <summary>
		/// I_epMod counts items whose instance AdjustCommentParameter changed, and I_dbMod counts
		/// items whose row it changed. AdjustComments resets both.
		/// </summary>
		private static int I_epMod = 0;

		private static int I_dbMod = 0;

		/// <summary>
		/// Fills ParaDict and a few typed fields of dataItem from the instance parameters named in
		/// App.DbParamNamesDict. Parameters the instance lacks are skipped, so their columns stay
		/// absent from ParaDict.
		/// </summary>
		public static void InsertParamsInList(FamilyInstance familyInst, DataItem dataItem)
		{
			// Only Versatz is looked up through a built-in parameter's label, so its name follows
			// the Revit UI language. Every other key is used as the parameter name exactly as
			// written.
			var bipDict = new Dictionary<string, Autodesk.Revit.DB.BuiltInParameter>
			{
				{ "Versatz", BuiltInParameter.INSTANCE_ELEVATION_PARAM }
			};

			// F formatting takes its digit count from NumberDecimalDigits. A converted value of
			// 0.3048 therefore becomes 0.305, with a dot whatever the current culture.
			NumberFormatInfo numberFormatInfo = new NumberFormatInfo
			{
				NumberDecimalSeparator = ".",
				NumberDecimalDigits = 3
			};

			foreach (var kvp in App.DbParamNamesDict)
			{
				string label = bipDict.ContainsKey(kvp.Key) ? LabelUtils.GetLabelFor(bipDict[kvp.Key]) : kvp.Key;
				Autodesk.Revit.DB.Parameter param = familyInst.LookupParameter(label);
				if (param == null)
					continue;

				switch (param.StorageType)
				{
					case StorageType.Integer:
						{
							// ParaDict is keyed by the database column, which is the map's value,
							// and holds the raw parameter value.
							dataItem.ParaDict[kvp.Value] = param.AsInteger();
							Trace.WriteLine(string.Format("[{0}] - {1} - {2}", kvp.Value, param.Id.IntegerValue, param.AsInteger()));
							Trace.Flush();
							switch (kvp.Key)
							{
								case "CAx_Basis_Bauteil_Tragend":
									// Only the value 1 counts as true; 0 or any other integer
									// gives false.
									dataItem.Basis_Bauteil_Tragend = param.AsInteger() == 1;
									break;
								default:
									break;
							}
						}
						break;
					case StorageType.Double:
						{
							// ParaDict keeps the internal value. Depth, Width and Height receive
							// the text of the value after Util.FootToMeter.
							double paramValue = param.AsDouble();
							dataItem.ParaDict[kvp.Value] = paramValue;
							Trace.WriteLine(string.Format("[{0}] - {1} - {2}", kvp.Value, param.Id.IntegerValue, param.AsDouble()));
							Trace.Flush();
							paramValue = Util.FootToMeter(paramValue);
							switch (kvp.Key)
							{
								case "Tiefe":
								case "Deckenhöhe":
								case "WS Tiefe":
									dataItem.Depth = paramValue.ToString("F", numberFormatInfo);
									break;
								case "Trassenbreite":
								case "Breite_Obj":
								case "WS Breite":
									dataItem.Width = paramValue.ToString("F", numberFormatInfo);
									break;
								case "Trassenhöhe":
								case "Tiefe_Obj":
								case "WS Höhewert":
									dataItem.Height = paramValue.ToString("F", numberFormatInfo);
									break;
							}
							break;
						}
					case StorageType.ElementId:
						{
							dataItem.ParaDict[kvp.Value] = param.AsElementId();
							Trace.WriteLine(string.Format("[{0}] - {1} - {2}", kvp.Key, param.Id.IntegerValue, param.AsInteger()));
							Trace.Flush();
						}
						break;
					case StorageType.String:
						{
							dataItem.ParaDict[kvp.Value] = param.AsString();
							Trace.WriteLine(string.Format("[{0}] - {1} - {2}", kvp.Key, param.Id.IntegerValue, param.AsString()));
							Trace.Flush();
							switch (kvp.Key)
							{
								case "CAx_Gewerk":
									dataItem.Gewerk = param.AsString();
									break;
							}
						}
						break;
					default:
						break;
				}
			}
		}

		/// <summary>
		/// Makes sure every family the items need exists in the project. Families without a
		/// matching type are fetched as blobs from CAx_Families, written to disk and loaded. cmd is
		/// the caller's open command and receives the query parameters.
		/// </summary>
		public static void LoadCAxFamilies(Document doc, SQLiteCommand cmd, HashSet<string> familyNames, IList<DataItem> selListe)
		{
			bool familiesLoaded = false;
			// Falls eine Familie mehrmals vorkommt, nur einmal importieren
			Dictionary<string, DataItem> filteredDict = new Dictionary<string, DataItem>();
			// Only the first item per FamilyName is kept, so only that item's FamilySymbolName is
			// checked against the project.
			foreach (DataItem item in selListe)
			{
				string key = item.DataDict["FamilyName"] as string;
				if (!filteredDict.ContainsKey(key))
					filteredDict.Add(key, item);
			}
			foreach (var kvp in filteredDict)
			{

				using (var collector = new FilteredElementCollector(doc))
				{
					// A family counts as present only when a type with the same symbol name and
					// family name exists. Otherwise the name plus .rfa is queued, which matches
					// the FamilyName values that WriteFamiliesToDatabase stores.
					var matchingSymbols = new List<Element>(collector
											.OfCategory(BuiltInCategory.OST_GenericModel)
											.OfClass(typeof(FamilySymbol))
											.Where(e => e.Name.Equals(kvp.Value.DataDict["FamilySymbolName"])
														&& (e as FamilySymbol).FamilyName.Equals(kvp.Key)).ToList());

					// Falls die Familie nicht im Projekt vorhanden ist, soll sie geladen werden
					if (!matchingSymbols.Any())
					{
						string famName = kvp.Key;
						familyNames.Add(famName + ".rfa");
						familiesLoaded = true;
					}
				}
			}

			// Sind alle Familien im Projekt geladen ?
			//
			if (!familiesLoaded)
				return;

			var familyParams = new List<string>();
			foreach (string famName in familyNames)
			{
				// Nothing reaches this point when no family is missing. One placeholder per name
				// keeps the names out of the SQL text: two names give IN (@fam0,@fam1).
				string paramName = "@fam" + familyParams.Count;
				familyParams.Add(paramName);
				cmd.Parameters.AddWithValue(paramName, famName);
			}
			cmd.CommandText = "SELECT * FROM CAx_Families WHERE FamilyName IN (" + string.Join(",", familyParams) + ")";

			using (SQLiteDataAdapter sqda = new SQLiteDataAdapter(cmd))
			{
				using (DataTable dtbl = new DataTable())
				{
					sqda.Fill(dtbl);
					if (dtbl.Rows.Count != 0)
					{
						string fileName = Path.GetFileNameWithoutExtension(App.ThisApp.FileName);
						string appPath = Path.GetDirectoryName(App.ThisApp.FileName);
						// Blobs are written below a folder next to the database, named after the
						// database file, with one subfolder per category.
						string familyDir = Path.GetFullPath(Path.Combine(appPath, fileName));
						foreach (DataRow tRow in dtbl.Rows)
						{
							byte[] family = tRow["RevitFamily"] as byte[];

							if (family != null)
							{
								string category = tRow["Category"].ToString();
								string familyFileName = tRow["FamilyName"].ToString();
								try
								{
									string save_path = Path.GetFullPath(Path.Combine(familyDir, category, familyFileName));
									// IsInsideFolder rejects any Category or FamilyName value that
									// would resolve outside that folder, for example one
									// containing ... Such rows are traced and skipped.
									if (!IsInsideFolder(familyDir, save_path))
									{
										Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, save_path));
										Trace.Flush();
										continue;
									}
									Directory.CreateDirectory(Path.GetDirectoryName(save_path));
									File.WriteAllBytes(save_path, family);
									using (Transaction trans_elem = new Transaction(doc))
									{
										trans_elem.Start("Load family");

										// Each family loads in its own transaction. A name is
										// removed from familyNames only after its load has
										// committed, so whatever remains is reported as not found.
										doc.LoadFamily(save_path, out var _);
										trans_elem.Commit();
										familyNames.Remove(familyFileName);
									}
								}
								catch (Exception ex2)
								{
									Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex2.Message));
									Trace.Indent();
									Trace.WriteLine(ex2.StackTrace);
									Trace.Unindent();
									Trace.Flush();
								}
							}
						}
					}
					if (familyNames.Any())
					{
						Util.InfoMsg(Resources.VelvaTro.FamiliesNotFound, Resources.VelvaTro.FamiliesNotFoundMsg);
					}
				}
			}
		}

		/// <summary>
		/// Stores every family used by the items' exported instances as an .rfa blob in
		/// CAx_Families, staging each file in a folder next to the database. It runs once at the
		/// start of an export chain.
		/// </summary>
		public static bool WriteFamiliesToDatabase(Document doc, SQLiteCommand cmd, IList<DataItem> selListe)
		{
			string path = string.Empty;
			List<string> loadedFamilies = new List<string>();

			try
			{
				// Exportierte Familien bestimmen
				// ==========================
				HashSet<string> exportedFamiliesPaths = new HashSet<string>();
				HashSet<string> exportedFamiliesNames = new HashSet<string>();

				int familyNo = 1;
				Ui(() => App.ThisApp.MyOTWriteForm.WriteProgressBar.Value = 0);
				foreach (DataItem item in selListe)
				{
					// Families are gathered through each item's exported instance and its type.
					// Items whose instance is gone add nothing, and a family used by many items is
					// stored once.
					if (doc.GetElement(item.ExportedUniqueId) is FamilyInstance inst1 &&
						doc.GetElement(inst1.GetTypeId()) is FamilySymbol instFamilySymbol)
					{
						exportedFamiliesNames.Add(instFamilySymbol.FamilyName);
					}
				}

				// Familien in Datenbank speichern
				// ==========================
				try
				{
					foreach (string famName in exportedFamiliesNames)
					{
						if (Util.FindElementByName(doc, typeof(Family), famName) is Family family)
						{
							// Familie im Projekt live editieren
							Document familyDoc = null;
							try
							{
								using (var trans = new Transaction(doc))
								{
									// EditFamily opens a separate family document. It is closed
									// right after saving, or in the finally block when no save was
									// needed.
									familyDoc = doc.EditFamily(family);
									if (familyDoc != null && familyDoc.IsFamilyDocument)
									{
										// The category folder is named after the BuiltInCategory
										// enum member. The same name is stored as Category and
										// later used as the subfolder in LoadCAxFamilies.
										BuiltInCategory builtInCategory = (BuiltInCategory)family.FamilyCategory.Id.IntegerValue;
										string catName = System.Enum.GetName(typeof(BuiltInCategory), builtInCategory);
										DirectoryInfo sdir = Directory.CreateDirectory(Path.Combine(Path.GetDirectoryName(App.ThisApp.FileName), catName));

										string familyTitle = familyDoc.Title;

										// Path.GetExtension returns an empty string when there is
										// no extension, so a title of Opening becomes Opening.rfa,
										// while Opening.rfa stays as it is.
										string ext = Path.GetExtension(familyTitle);
										if (ext != null && ext != ".rfa")
										{
											familyTitle += ".rfa";
										}

										path = Path.Combine(sdir.FullName, familyTitle);
										exportedFamiliesPaths.Add(sdir.FullName);

										// A file already at that path is reused as it is, without
										// saving the family again.
										if (!File.Exists(path))
										{
											SaveAsOptions saveAsOptions = new SaveAsOptions
											{
												OverwriteExistingFile = true
											};

											familyDoc.SaveAs(path, saveAsOptions);
											familyDoc.Close(saveModified: false);
											familyDoc = null;
											loadedFamilies.Add(path);
										}
										if (File.Exists(App.ThisApp.FileName))
										{
											byte[] rFamily = null;
											try
											{
												rFamily = File.ReadAllBytes(path);
											}
											catch (Exception)
											{ }
											// Each family is inserted as a new row. The statement
											// is set again and its parameters cleared for every
											// family.
											cmd.CommandText = "INSERT INTO CAx_Families (Category, FamilyName, RevitFamily) VALUES (@category, @fName, @rFamily)";
											cmd.Prepare();
											cmd.Parameters.Clear();
											cmd.Parameters.AddWithValue("@category", catName);
											cmd.Parameters.AddWithValue("@fName", familyTitle);
											cmd.Parameters.Add("@rFamily", DbType.Binary, rFamily.Length);
											cmd.Parameters["@rFamily"].Value = rFamily;
											cmd.ExecuteNonQuery();
											// progressbar setzen
											Ui(() => App.ThisApp.MyOTWriteForm.WriteProgressBar.Value = (familyNo * 100 / exportedFamiliesNames.Count));
											Ui(() => App.ThisApp.MyOTWriteForm.SetInfoText(string.Format(Resources.VelvaTro.FamiliesExported, familyNo, exportedFamiliesNames.Count)));
											familyNo = familyNo + 1;
										}
									}
								}
							}
							catch (SQLiteException ex)
							{
								Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
								Trace.Indent();
								Trace.WriteLine(ex.StackTrace);
								Trace.Unindent();
								Trace.Flush();
							}
							finally
							{
								if (familyDoc != null)
									familyDoc.Close(saveModified: false);
							}
						}
					}
				}
				catch (Exception ex2)
				{
					Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex2.Message));
					Trace.Indent();
					Trace.WriteLine(ex2.StackTrace);
					Trace.Unindent();
					Trace.Flush();
				}

				// The category folders only stage the blobs. They are deleted with their contents
				// once the rows are written.
				foreach (string item2 in exportedFamiliesPaths)
				{
					Directory.Delete(item2, true);
				}
			}
			catch (Exception ex3)
			{
				Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex3.Message));
				Trace.Indent();
				Trace.WriteLine(ex3.StackTrace);
				Trace.Unindent();
				Trace.Flush();
			}

			// The result is true whatever happened; failures are only traced.
			return true;
		}

		/// <summary>
		/// Writes one item's ParaDict into CAx_Openings through its own connection. It inserts,
		/// updates or marks the row deleted according to RowType, inside one SQLiteHelper
		/// transaction.
		/// </summary>
		private static void ExportElement(Document doc, DataItem item)
		{
			using (SQLiteConnection dbcon = new SQLiteConnection(string.Format("Data Source={0};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;", App.ThisApp.FileName)))
			using (SQLiteCommand cmd = new SQLiteCommand(dbcon))
			{
				dbcon.Open();

				SQLiteHelper wrapper = new SQLiteHelper(cmd);

				// Die im sqlite-Format geprüften Anfangswerte der Columns der Tabelle bereitstellen
				//
				string dbQuery = string.Format("SELECT * FROM CAx_Openings");
				DataTable dbTable = wrapper.Select(dbQuery);

				// Rows are keyed by the string in their second column and looked up by
				// ExportedUniqueId. ToDictionary throws if two rows share that value.
				Dictionary<string, object> dbRows = dbTable.AsEnumerable().ToDictionary<DataRow, string, object>(row => row.Field<string>(1), row => row);

				wrapper.BeginTransaction();
				// An existing row's ID_Number and non-empty ImportedUniqueId are copied into
				// ParaDict. The write below then carries them over instead of the values read from
				// Revit.
				if (dbRows.Any() && dbRows.ContainsKey(item.ExportedUniqueId))
				{
					DataRow dbRow = dbRows[item.ExportedUniqueId] as DataRow;
					long? idx = dbRow["ID_Number"] as long?;
					if (idx.HasValue)
						item.ParaDict["ID_Number"] = idx.Value;
					string impUid = dbRow["ImportedUniqueId"] as string;
					if (impUid != string.Empty)
						item.ParaDict["ImportedUniqueId"] = impUid;
				}

				// Columns der Datentabelle ermitteln
				//
				HashSet<string> dbColNames = dbTable.Columns.Cast<DataColumn>().Select(c => c.ColumnName).ToHashSet();
				Dictionary<string, object> table_data = new Dictionary<string, object>();
				int fromUser = 0;
				foreach (string columnName in dbColNames)
				{
					Trace.WriteLine(columnName);
					if (item.ParaDict.ContainsKey(columnName))
					{
						table_data.Add(columnName, item.ParaDict[columnName]);
					}
				}

				// FromUser is a bit field that starts at 0 here. New and Removed set bits 1 and 2,
				// giving 3, and Updated sets only bit 1, giving 1. Other row types write nothing,
				// though the transaction is still opened and committed.
				if (item.RowType == DataRowType.New)
				{
					table_data["LastWrite"] = App.TimeStamp;
					table_data["Deleted"] = false;
					table_data["ID_Number"] = null;
					table_data["FromUser"] = (fromUser |= 3);
					wrapper.Insert("CAx_Openings", table_data, ignore_duplicates: false);
				}
				else if (item.RowType == DataRowType.Updated)
				{
					table_data["Deleted"] = false;
					table_data["LastWrite"] = App.TimeStamp;
					table_data["FromUser"] = (fromUser |= 1);

					// On update the non-geometric columns are dropped, so values edited on the
					// database side are not overwritten by Revit's values.
					foreach (string p in App.DbParamNamesNonGeoDict.Values)
						if (table_data.ContainsKey(p))
							table_data.Remove(p);

					wrapper.Update("CAx_Openings", table_data, "ExportedUniqueId", item.ExportedUniqueId);
				}
				else if (item.RowType == DataRowType.Removed)
				{
					table_data["Deleted"] = true;
					table_data["LastWrite"] = App.TimeStamp;
					table_data["FromUser"] = (fromUser |= 3);
					wrapper.Update("CAx_Openings", table_data, "ExportedUniqueId", item.ExportedUniqueId);
				}

				wrapper.Commit();
			}
		}

		/// <summary>
		/// Applies one imported row to the project. It finds the type the item names, then deletes,
		/// creates or updates the instance according to RowType. Every exception is traced and the
		/// call simply returns.
		/// </summary>
		private static void CreateElement(UIDocument uidoc, DataItem item)
		{
			Document doc = uidoc.Document;
			using (FilteredElementCollector levelCollector = new FilteredElementCollector(doc))
			{
				using (ElementClassFilter levelFilter = new ElementClassFilter(typeof(Level), inverted: false))
				{
					// Levels are keyed by name and passed on, so InsertDatabaseRow can match them
					// or add to them.
					var col_levels = levelCollector
									.WherePasses(levelFilter)
									.Cast<Level>()
									.OrderBy(e => e.Elevation);

					Dictionary<string, Level> levels = new Dictionary<string, Level>();

					foreach (Level level in col_levels)
					{
						levels.Add(level.Name, level);
					}

					try
					{
						using (FilteredElementCollector famInstCollector = new FilteredElementCollector(doc))
						{
							var collection = new List<Element>(famInstCollector
																.OfCategory(BuiltInCategory.OST_GenericModel)
																.OfClass(typeof(FamilySymbol))
																.Where(e => e.Name.Equals(item.DataDict["FamilySymbolName"])
																			&& (e as FamilySymbol).FamilyName.Equals(item.DataDict["FamilyName"])).ToList());
							{
								// When no type matches the item's family and symbol names, the
								// item is skipped without a message or a count.
								if (collection.Any())
								{
									FamilySymbol famSym = collection.First() as FamilySymbol;
									{
										// For Removed, the row is deleted by ExportedUniqueId,
										// then the imported instance, and I_del is counted. Both
										// happen only when the type has CAx Typ and the instance
										// still exists.
										if (item.RowType == DataRowType.Removed)
										{
											try
											{
												using (var trans_elem = new Transaction(doc))
												{
													trans_elem.Start("delete element");

													if (famSym.LookupParameter("CAx Typ") != null)
													{
														Element inst = doc.GetElement(item.ImportedUniqueId);
														if (inst != null)
														{
															using (SQLiteConnection dbcon = new SQLiteConnection(string.Format("Data Source={0};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;", App.ThisApp.FileName)))
															using (SQLiteCommand cmd = new SQLiteCommand(dbcon))
															{
																dbcon.Open();
																SQLiteTransaction transaction = dbcon.BeginTransaction();

																try
																{
																	cmd.Transaction = transaction;
																	cmd.CommandText = "DELETE FROM CAx_Openings WHERE ExportedUniqueId = @ExpUniqueId";
																	cmd.Parameters.AddWithValue("@ExpUniqueId", item.DataDict["ExportedUniqueId"]);
																	cmd.ExecuteNonQuery();
																	transaction.Commit();
																}
																catch (Exception ex)
																{
																	transaction.Rollback();
																	Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
																	Trace.Indent();
																	Trace.WriteLine(ex.StackTrace);
																	Trace.Unindent();
																	Trace.Flush();
																}
															}
															doc.Delete(inst.Id);
															++I_del;
														}
													}

													trans_elem.Commit();
												}
												return;
											}
											catch (SQLiteException e)
											{
												Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, e.Message));
												Trace.Indent();
												Trace.WriteLine(e.StackTrace);
												Trace.Unindent();
												Trace.Flush();
												return;
											}
										}
										if (item.RowType == DataRowType.New)
										{
											InsertDatabaseRow(doc, famSym, item, ref I_new, levels);
											return;
										}
										// UpdatedExt is handled like Updated here. Other row types
										// fall through and return without changing anything.
										if (item.RowType == DataRowType.Updated || item.RowType == DataRowType.UpdatedExt)
										{
											UpdateDatabaseRow(doc, famSym, item, ref I_mod);
											return;
										}
									}
								}
							}
							return;
						}
					}
					catch (Exception ex2)
					{
						Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex2.Message));
						Trace.Indent();
						Trace.WriteLine(ex2.StackTrace);
						Trace.Unindent();
						Trace.Flush();
						return;
					}
				}
			}
		}

		/// <summary>
		/// Reconciles one item between its instance and its CAx_Openings row in a single SQLite
		/// transaction. Changed instances and changed rows are counted through the ref counters,
		/// and the row's timestamp and Modified flag are written for every item.
		/// </summary>
		private static void AdjustCommentParameter(UIDocument uidoc, DataItem item, ref int I_epMod, ref int I_dbMod)
		{
			using (SQLiteConnection dbcon = new SQLiteConnection(string.Format("Data Source={0};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;", App.ThisApp.FileName)))
			using (SQLiteCommand cmd = new SQLiteCommand(dbcon))
			{
				dbcon.Open();

				try
				{
					using (SQLiteTransaction transaction = dbcon.BeginTransaction())
					{
						// FieldIdx decides the direction. The export side stamps LastWrite and
						// finds instances by ExportedUniqueId, while the import side stamps
						// LastRead and uses ImportedUniqueId.
						string lastTimeStamp = App.FieldIdx == TransferIndex.ExportIdx ? "LastWrite" : "LastRead";

						cmd.Transaction = transaction;
						// The UPDATE is built up step by step. With one changed column X it ends
						// as UPDATE CAx_Openings SET LastWrite=@timestamp, Modified=@Modified,
						// X=@X, FromUser=@FromUser WHERE ExportedUniqueId=@ExpUniqueId.
						cmd.CommandText = "UPDATE CAx_Openings SET " + lastTimeStamp + "=@timestamp, Modified=@Modified";
						cmd.Prepare();

						Document doc = uidoc.Document;
						bool modifiedDbRow = false;
						bool modifiedElement = false;

						// A DBNull FromUser becomes null, and the lifted bit operations below keep
						// it null.
						int? fromUser = item.DataDict["FromUser"] == System.DBNull.Value ? null : (int?)item.DataDict["FromUser"];

						// Familieninstanz ist in der Datenbank als geändert markiert
						//
						if (item.RowType == DataRowType.UpdatedExt)
						{
							// von Revit aus geänderte Datenbank-Parameter in die Familieninstanz schreiben
							//
							Element elem = doc.GetElement(App.FieldIdx == TransferIndex.ExportIdx ? item.ExportedUniqueId : item.ImportedUniqueId);
							// UpdatedExt copies database values into the instance. Each parameter
							// that is present in DataDict and writable gets the database value
							// when it differs from the value read from Revit, compared by the
							// runtime type of the database value.
							if (elem != null)
							{
								FamilyInstance fi = doc.GetElement(elem.Id) as FamilyInstance;

								var dict = App.FieldIdx == TransferIndex.ExportIdx ? App.DbParamNamesNonGeoArchDict : App.DbParamNamesNonGeoMepDict;
								using (Transaction trans_elem = new Transaction(doc))
								{
									trans_elem.Start("Set vars");
									fi.Pinned = false;

									foreach (var p in dict.Keys)
									{
										string dbKey = dict[p];
										if (item.DataDict.ContainsKey(dbKey))
										{
											Type type = item.DataDict[dbKey].GetType();

											if (type == typeof(int))
											{
												Autodesk.Revit.DB.Parameter testPar = fi.LookupParameter(p);
												if (testPar != null && !testPar.IsReadOnly)
												{
													int newVal = (int)item.DataDict[dbKey];
													int oldVal = (int)item.ParaDict[dbKey];

													if (newVal != oldVal)
													{
														testPar.Set(newVal);
														modifiedElement = true;
													}
												}
											}
											else if (type == typeof(bool))
											{
												Autodesk.Revit.DB.Parameter testPar = fi.LookupParameter(p);
												if (testPar != null && !testPar.IsReadOnly)
												{
													bool newVal = (bool)item.DataDict[dbKey];
													bool oldVal = (bool)item.ParaDict[dbKey];

													if (newVal != oldVal)
													{
														// A bool is written as 1 or 0, the integer form of a
														// yes/no parameter.
														testPar.Set(newVal ? 1 : 0);
														modifiedElement = true;
													}
												}
											}
											else if (type == typeof(double))
											{
												Autodesk.Revit.DB.Parameter testPar = fi.LookupParameter(p);
												if (testPar != null && !testPar.IsReadOnly)
												{
													double newVal = (double)item.DataDict[dbKey];
													double oldVal = (double)item.ParaDict[dbKey];

													if (newVal != oldVal)
													{
														testPar.Set(newVal);
														modifiedElement = true;
													}
												}
											}
											else if (type == typeof(string))
											{
												Autodesk.Revit.DB.Parameter testPar = fi.LookupParameter(p);
												if (testPar != null && !testPar.IsReadOnly)
												{
													string newVal = item.DataDict[dbKey].ToString();
													string oldVal = item.ParaDict[dbKey].ToString();

													if (!newVal.Equals(oldVal))
													{
														testPar.Set(newVal);
														modifiedElement = true;
													}
												}
											}
											else if (type == typeof(DBNull))
											{
												continue;
											}
										}
									}
									trans_elem.Commit();
								}
							}
						}
						else if (item.RowType == DataRowType.Updated)
						{
							// Updated goes the other way, using the opposite map. Revit values
							// from ParaDict that differ are written into the row, each as an extra
							// SET column.
							var dict = App.FieldIdx == TransferIndex.ExportIdx ? App.DbParamNamesNonGeoMepDict : App.DbParamNamesNonGeoArchDict;
							foreach (var p in dict.Keys)
							{
								string dbKey = dict[p];
								if (item.DataDict.ContainsKey(dbKey))
								{
									Type type = item.DataDict[dbKey].GetType();
									if (type == typeof(int))
									{
										int newVal = (int)item.DataDict[dbKey];
										int oldVal = (int)item.ParaDict[dbKey];

										if (newVal != oldVal)
										{
											cmd.CommandText = cmd.CommandText + ", " + dbKey + "=" + "@" + dbKey;
											cmd.Parameters.AddWithValue("@" + dbKey, oldVal);
											modifiedDbRow = true;
										}
									}
									else if (type == typeof(bool))
									{
										bool newVal = (bool)item.DataDict[dbKey];
										bool oldVal = (bool)item.ParaDict[dbKey];

										if (newVal != oldVal)
										{
											cmd.CommandText = cmd.CommandText + ", " + dbKey + "=" + "@" + dbKey;
											cmd.Parameters.AddWithValue("@" + dbKey, oldVal);
											modifiedDbRow = true;
										}
									}
									else if (type == typeof(string))
									{
										string newVal = item.DataDict[dbKey].ToString();
										string oldVal = item.ParaDict[dbKey].ToString();
										if (!newVal.Equals(oldVal))
										{
											cmd.CommandText = cmd.CommandText + ", " + dbKey + "=" + "@" + dbKey;
											cmd.Parameters.AddWithValue("@" + dbKey, oldVal);
											modifiedDbRow = true;
										}
									}
								}
							}
						}

						// FromUser is updated as a bit mask. A changed instance clears bit 2 on
						// the export side (mask 1+4+8) or bit 8 on the import side (mask 1+2+4),
						// and a changed row sets bit 2 or 8. For example, 15 on the export side
						// with an instance change becomes 13.
						if (modifiedElement)
						{
							++I_epMod;
							// StatusBit FromUser aktualisieren
							//
							if (App.FieldIdx == TransferIndex.ExportIdx)
								fromUser &= 1 + 4 + 8;
							else if (App.FieldIdx == TransferIndex.ImportIdx)
								fromUser &= 1 + 2 + 4;
							cmd.CommandText += ", FromUser=@FromUser";
							cmd.Parameters.AddWithValue("@FromUser", fromUser);
						}
						if (modifiedDbRow)
						{
							++I_dbMod;

							if (App.FieldIdx == TransferIndex.ExportIdx)
								fromUser |= 2;
							else if (App.FieldIdx == TransferIndex.ImportIdx)
								fromUser |= 8;

							cmd.CommandText += ", FromUser=@FromUser";
							cmd.Parameters.AddWithValue("@FromUser", fromUser);
						}

						// Modified is true only when this item's row received Revit values.
						// Otherwise false is written, which clears an earlier mark.
						cmd.Parameters.AddWithValue("@timestamp", App.TimeStamp);

						// Falls eine Änderung gefunden wurde, steht in der Datenbank "Modified" als true
						cmd.Parameters.AddWithValue("@Modified", modifiedDbRow);

						// WHERE-Bestandteil zu UPDATE anhängen
						//
						cmd.Parameters.AddWithValue("@ExpUniqueId", item.ExportedUniqueId);
						cmd.CommandText += " WHERE ExportedUniqueId=@ExpUniqueId";
						cmd.ExecuteNonQuery();

						transaction.Commit();
					}
				}
				catch (Exception ex)
				{
					Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
					Trace.Indent();
					Trace.WriteLine(ex.StackTrace);
					Trace.Unindent();
					Trace.Flush();
				}
			}
		}

		/// <summary>
		/// Places a new instance for an item from its stored location, level and parameter values.
		/// It then links the row by writing the instance's UniqueId into ImportedUniqueId.
		/// </summary>
		private static void InsertDatabaseRow(Document doc, FamilySymbol famSym, DataItem dataItem, ref int i_new, Dictionary<string, Level> levels)
		{
			try
			{
				FamilyInstance fi = null;
				using (Transaction trans_elem = new Transaction(doc))
				{
					trans_elem.Start("Create Elements");

					// A type must be active before instances of it can be placed.
					if (!famSym.IsActive)
						famSym.Activate();

					// LocationPoint holds three dot-decimal numbers joined by commas. For example,
					// 1.5,2,0 gives the point (1.5, 2, 0) whatever the current culture.
					string[] vectorComponents = (dataItem.DataDict["LocationPoint"] as string).Split(',');

					NumberFormatInfo numberFormatInfo = new NumberFormatInfo
					{
						NumberDecimalSeparator = "."
					};
					XYZ targetPoint = new XYZ(double.Parse(vectorComponents[0], numberFormatInfo), double.Parse(vectorComponents[1], numberFormatInfo), double.Parse(vectorComponents[2], numberFormatInfo));

					//
					// Ebene anlegen falls noch nicht vorhanden
					//
					Level level = null;
					// A missing or non-double Par_Ebene_H becomes 0, so such items are matched
					// against a level at elevation 0.
					double? elevH = dataItem.DataDict["Par_Ebene_H"] as double? ?? default(double);
					foreach (Level lvl in levels.Values)
					{
						if (Util.IsEqual(lvl.Elevation, elevH.Value))
						{
							level = lvl;
							break;
						}
					}

					// When no level has that elevation, one is created and named after
					// Par_Ebene_B. A floor plan view of the same name is made from the first
					// floor-plan view type, and the level is added to levels for later lookups in
					// this call.
					if (level == null)
					{
						level = Level.Create(doc, elevH.Value);
						level.Name = dataItem.DataDict["Par_Ebene_B"].ToString();

						using (var collector = new FilteredElementCollector(doc))
						{
							using (var viewFTFilter = new ElementClassFilter(typeof(ViewFamilyType), inverted: false))
							{
								var viewFTypes = new List<Element>(collector
											.WherePasses(viewFTFilter)
											.Where(type => (type as ViewFamilyType).ViewFamily == ViewFamily.FloorPlan));

								//  Set the new view name to the level name
								ViewPlan.Create(doc, viewFTypes.First().Id, level.Id).Name = level.Name;
								levels.Add(level.Name, level);
							}
						}
					}

					// Platzieren einer Familie auf einer Achse
					Line line = Line.CreateBound(targetPoint, new XYZ(targetPoint.X, targetPoint.Y, targetPoint.Z + 1));

					if (famSym.LookupParameter("CAx Typ") != null)
					{
						// The instance is placed at the target X and Y with Z 0 on the chosen
						// level. Only types with a CAx Typ parameter are placed at all.
						fi = doc.Create.NewFamilyInstance(new XYZ(targetPoint.X, targetPoint.Y, 0), famSym, level, Autodesk.Revit.DB.Structure.StructuralType.NonStructural);

						// Bei MW wird, wenn der Elevation-Wert auf 0 gesetzt wird,
						// der Wert auf der externen Aufrufebene gesetzt.
						Autodesk.Revit.DB.Parameter elev = fi.get_Parameter(BuiltInParameter.INSTANCE_ELEVATION_PARAM);
						// The instance's elevation and its level's elevation are copied into
						// CAx_Versatzhöhe_Bauteil and CAx_Ebenenhöhenwert when those parameters
						// exist.
						double db_param_elev = elev != null ? elev.AsDouble() : 0;

						Autodesk.Revit.DB.Parameter CAx_VersatzHeight = fi.LookupParameter("CAx_Versatzhöhe_Bauteil");
						if (CAx_VersatzHeight != null)
							CAx_VersatzHeight.Set(db_param_elev);

						Autodesk.Revit.DB.Parameter level_elem = fi.get_Parameter(BuiltInParameter.SCHEDULE_LEVEL_PARAM);
						Level level_val = level_elem != null ?
											(doc.GetElement(level_elem.AsElementId()) as Level) : (doc.GetElement(fi.LevelId) as Level);

						Autodesk.Revit.DB.Parameter CAx_LevelElevHeight = fi.LookupParameter("CAx_Ebenenhöhenwert");
						if (level_val != null && CAx_LevelElevHeight != null)
							CAx_LevelElevHeight.Set(level_val.Elevation);

						Autodesk.Revit.DB.Parameter paraKommentar;

						// The CAx Typ value picks the parameter set. WS or WD prefixes take the
						// first set, and the exact values DD, DS, DD BS and DD RU take the second.
						// Any other value gets neither set and no rotation.
						if (famSym.LookupParameter("CAx Typ").AsString().StartsWith("WS") || famSym.LookupParameter("CAx Typ").AsString().StartsWith("WD"))
						{
							// Rotation is passed to Rotate unchanged. Rotate takes radians, as
							// does LocationPoint.Rotation, which GetElementParameterValues stores
							// under this key. Regenerate updates the instance before its
							// parameters are set.
							double? rotDeg = dataItem.DataDict["Rotation"] as double? ?? default(double);
							fi.Location.Rotate(line, rotDeg.Value);
							doc.Regenerate();

							paraKommentar = fi.LookupParameter("OKB_zu_Achse");
							if (paraKommentar != null)
							{
								double? val = dataItem.DataDict["Par_OKB_zu_Achse"] as double? ?? default(double);
								paraKommentar.Set(val.Value);
							}

							paraKommentar = fi.LookupParameter("OKB_zu_UK");
							if (paraKommentar != null)
							{
								double? val = dataItem.DataDict["Par_OKB_zu_UK"] as double? ?? default(double);
								paraKommentar.Set(val.Value);
							}

							paraKommentar = fi.LookupParameter("Tiefe");
							if (paraKommentar != null)
							{
								double? val = dataItem.DataDict["Par_Tiefe"] as double? ?? default(double);
								paraKommentar.Set(val.Value);
							}

							paraKommentar = fi.LookupParameter("Trassenbreite");
							if (paraKommentar != null)
							{
								double? val = dataItem.DataDict["Par_Trassenbreite"] as double? ?? default(double);
								paraKommentar.Set(val.Value);
							}

							paraKommentar = fi.LookupParameter("Trassenhöhe");
							if (paraKommentar != null)
							{
								double? val = dataItem.DataDict["Par_Trassenhöhe"] as double? ?? default(double);
								paraKommentar.Set(val.Value);
							}

							paraKommentar = fi.LookupParameter("X_Überstand");
							if (paraKommentar != null)
							{
								double? val = dataItem.DataDict["Par_X_Überstand"] as double? ?? default(double);
								paraKommentar.Set(val.Value);
							}

							paraKommentar = fi.LookupParameter("Z_Überstand");
							if (paraKommentar != null)
							{
								double? val = dataItem.DataDict["Par_Z_Überstand"] as double? ?? default(double);
								paraKommentar.Set(val.Value);
							}

							paraKommentar = fi.LookupParameter("WS Höhewert");
							if (paraKommentar != null)
							{
								double? val = dataItem.DataDict["Par_WsHoehewert"] as double? ?? default(double);
								paraKommentar.Set(val.Value);
							}

							paraKommentar = fi.LookupParameter("WS Tiefe");
							if (paraKommentar != null)
							{
								double? val = dataItem.DataDict["Par_WsTiefe"] as double? ?? default(double);
								paraKommentar.Set(val.Value);
							}

							paraKommentar = fi.LookupParameter("WS Breite");
							if (paraKommentar != null)
							{
								double? val = dataItem.DataDict["Par_WsBreite"] as double? ?? default(double);
								paraKommentar.Set(val.Value);
							}

							// The base level is set only when a level named Par_Ebene_O exists in
							// levels.
							paraKommentar = fi.get_Parameter(BuiltInParameter.FAMILY_BASE_LEVEL_PARAM);
							if (paraKommentar != null)
							{
								string par_Ebene_O = dataItem.DataDict["Par_Ebene_O"].ToString();
								if (levels.ContainsKey(par_Ebene_O))
									paraKommentar.Set(levels[par_Ebene_O].Id);
							}
						}
						else if (famSym.LookupParameter("CAx Typ").AsString().Equals("DD") ||
								   famSym.LookupParameter("CAx Typ").AsString().Equals("DS") ||
								   famSym.LookupParameter("CAx Typ").AsString().Equals("DD BS") ||
									 famSym.LookupParameter("CAx Typ").AsString().Equals("DD RU"))
						{
							double? rotDeg = dataItem.DataDict["Rotation"] as double? ?? default(double);
							fi.Location.Rotate(line, rotDeg.Value);
							doc.Regenerate();

							paraKommentar = fi.LookupParameter("Versatz von Host");
							if (paraKommentar != null)
							{
								double? val = dataItem.DataDict["Par_Versatz"] as double? ?? default(double);
								paraKommentar.Set(val.Value);
							}

							paraKommentar = fi.LookupParameter("Offset");
							if (paraKommentar != null)
							{
								double? val = dataItem.DataDict["Par_Offset"] as double? ?? default(double);
								paraKommentar.Set(val.Value);
							}

							paraKommentar = fi.LookupParameter("Z_Niveauversatz");
							if (paraKommentar != null)
							{
								double? val = dataItem.DataDict["Par_Z_Niveauversatz"] as double? ?? default(double);
								paraKommentar.Set(val.Value);
							}

							paraKommentar = fi.LookupParameter("Breite_Obj");
							if (paraKommentar != null)
							{
								double? val = dataItem.DataDict["Par_Breite_Obj"] as double? ?? default(double);
								paraKommentar.Set(val.Value);
							}

							paraKommentar = fi.LookupParameter("Tiefe_Obj");
							if (paraKommentar != null)
							{
								double? val = dataItem.DataDict["Par_Tiefe_Obj"] as double? ?? default(double);
								paraKommentar.Set(val.Value);
							}

							paraKommentar = fi.LookupParameter("X_Überstand");
							if (paraKommentar != null)
							{
								double? val = dataItem.DataDict["Par_X_Überstand"] as double? ?? default(double);
								paraKommentar.Set(val.Value);
							}

							paraKommentar = fi.LookupParameter("Y_Überstand");
							if (paraKommentar != null)
							{
								double? val = dataItem.DataDict["Par_Y_Überstand"] as double? ?? default(double);
								paraKommentar.Set(val.Value);
							}

							paraKommentar = fi.LookupParameter("Deckenhöhe");
							if (paraKommentar != null)
							{
								double? val = dataItem.DataDict["Par_Deckenhöhe"] as double? ?? default(double);
								paraKommentar.Set(val.Value);
							}

							paraKommentar = fi.LookupParameter("Winkel X");
							if (paraKommentar != null)
							{
								double? val_angle = dataItem.DataDict["Par_Winkel_X"] as double? ?? default;
								// The angle is converted to display units and written as text with
								// at most two decimals in the current culture, so 30.5 stays 30.5
								// and 45 stays 45.
								double val = UnitUtils.ConvertFromInternalUnits(val_angle.Value, paraKommentar.DisplayUnitType);
								paraKommentar.SetValueString(string.Format("{0:0.##}", val));
							}
						}

						paraKommentar = fi.LookupParameter("CAx_Kommentar");
						if (paraKommentar != null)
						{
							CultureInfo culDE = new CultureInfo("de-DE");
							// The comment records the creation as a German short date, taken from
							// App.TimeStamp at the start of the chain.
							paraKommentar.Set("erstellt: " + App.TimeStamp.ToString("d", culDE));
						}

						fi.Pinned = true;
					}

					trans_elem.Commit();
				}

				// The row is linked only when an instance was placed.
				if (fi != null)
				{
					using (SQLiteConnection dbcon = new SQLiteConnection(string.Format("Data Source={0};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;", App.ThisApp.FileName)))
					using (SQLiteCommand cmd = new SQLiteCommand(dbcon))
					{
						dbcon.Open();

						SQLiteTransaction transaction = dbcon.BeginTransaction();
						try
						{
							cmd.Transaction = transaction;
							// Update last read field
							//
							if(dataItem.DataDict.ContainsKey("FromUser") && (dataItem.DataDict["FromUser"] != System.DBNull.Value))
							{
								object fromUser = dataItem.DataDict["FromUser"];
								// UniqueId im sqlite-kompatiblen Format schreiben
								cmd.CommandText = "UPDATE CAx_Openings SET ImportedUniqueId=@familyUniqueId, LastRead=@timestamp, FromUser=@fromUser WHERE ExportedUniqueId=@ExpUniqueId";
								// Bits 4 and 8 are cleared from FromUser: 15 becomes 3, and null
								// stays null.
								cmd.Parameters.AddWithValue("@fromUser", (int?)fromUser & ~(4 + 8));
							}
							else
							{
								// UniqueId im sqlite-kompatiblen Format schreiben
								cmd.CommandText = "UPDATE CAx_Openings SET ImportedUniqueId=@familyUniqueId, LastRead=@timestamp WHERE ExportedUniqueId=@ExpUniqueId";
							}

							// The parameters are added after Prepare. Their names must match the
							// placeholders of whichever statement was chosen above.
							cmd.Prepare();
							cmd.Parameters.AddWithValue("@familyUniqueId", fi.UniqueId);
							cmd.Parameters.AddWithValue("@timestamp", App.TimeStamp);
							cmd.Parameters.AddWithValue("@ExpUniqueId", dataItem.DataDict["ExportedUniqueId"].ToString());

							cmd.ExecuteNonQuery();

							transaction.Commit();
						}
						catch (SQLiteException ex)
						{
							transaction.Rollback();

							Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
							Trace.Indent();
							Trace.WriteLine(ex.StackTrace);
							Trace.Unindent();
							Trace.Flush();
						}

						// i_new is counted once the instance exists, whether or not the row update
						// committed.
						++i_new;
					}
				}
			}
			catch (Exception ex2)
			{
				Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex2.Message));
				Trace.Indent();
				Trace.WriteLine(ex2.StackTrace);
				Trace.Unindent();
				Trace.Flush();
			}
		}

		/// <summary>
		/// Brings an already imported instance in line with its row. It moves the instance and sets
		/// its parameters, then stamps LastRead and adjusts FromUser in the row.
		/// </summary>
		private static void UpdateDatabaseRow(Document doc, FamilySymbol famSym, DataItem dataItem, ref int i_mod)
		{
			try
			{
				FamilyInstance fi = null;
				using (Transaction trans_elem = new Transaction(doc))
				{
					trans_elem.Start("Load family");

					if (famSym.LookupParameter("CAx Typ") != null)
					{
						// Only an instance found by ImportedUniqueId is updated. A missing one
						// leaves fi null, so no row update or count happens.
						Element inst = doc.GetElement(dataItem.ImportedUniqueId);
						if (inst != null)
						{
							fi = doc.GetElement(inst.Id) as FamilyInstance;

							// Platzierungspunkt ortsveränderbar halten
							//
							fi.Pinned = false;

							string[] vectorComponents = (dataItem.DataDict["LocationPoint"] as string).Split(',');

							NumberFormatInfo numberFormatInfo = new NumberFormatInfo
							{
								NumberDecimalSeparator = "."
							};
							XYZ targetPoint = new XYZ(double.Parse(vectorComponents[0], numberFormatInfo), double.Parse(vectorComponents[1], numberFormatInfo), double.Parse(vectorComponents[2], numberFormatInfo));

							LocationPoint fiLocation = fi.Location as LocationPoint;

							// The instance is moved by the difference vector only when
							// Util.IsEqual finds the two positions different.
							if (!Util.IsEqual(fiLocation.Point, targetPoint))
								ElementTransformUtils.MoveElement(doc, inst.Id, targetPoint - fiLocation.Point);

							Autodesk.Revit.DB.Parameter paramKommentar = null;

							paramKommentar = fi.LookupParameter("CAx_Gewerk");
							if (paramKommentar != null && !paramKommentar.IsReadOnly)
							{
								string value = dataItem.DataDict["Par_Gewerk"].ToString();
								paramKommentar.Set(value);
							}

							paramKommentar = fi.LookupParameter("CAx Nutzung");
							if (paramKommentar != null && !paramKommentar.IsReadOnly)
							{
								string value = dataItem.DataDict["Par_Nutzung"].ToString();
								paramKommentar.Set(value);
							}

							// Kommentare and CAx_Kommentar are set only when the text differs.
							// CAx_Gewerk and CAx Nutzung are always set when writable.
							paramKommentar = fi.LookupParameter("Kommentare");
							if (paramKommentar != null && !paramKommentar.IsReadOnly)
							{
								string newVal = dataItem.DataDict["Par_Kommentare"].ToString();
								string oldVal = paramKommentar.AsString();
								if (!newVal.Equals(oldVal))
									paramKommentar.Set(newVal);
							}

							paramKommentar = fi.LookupParameter("CAx_Kommentar");
							if (paramKommentar != null && !paramKommentar.IsReadOnly)
							{
								string textLine = dataItem.DataDict["Par_Kommentar"].ToString();
								string oldVal = paramKommentar.AsString();
								if (!textLine.Equals(oldVal))
									paramKommentar.Set(textLine);
							}

							if (famSym.LookupParameter("CAx Typ").AsString().StartsWith("WS") || famSym.LookupParameter("CAx Typ").AsString().StartsWith("WD"))
							{
								paramKommentar = fi.LookupParameter("OKB_zu_Achse");
								if (paramKommentar != null && !paramKommentar.IsReadOnly)
								{
									double? value = dataItem.DataDict["Par_OKB_zu_Achse"] as double? ?? default(double);
										paramKommentar.Set(value.Value);
								}

								paramKommentar = fi.LookupParameter("Tiefe");
								if (paramKommentar != null && !paramKommentar.IsReadOnly)
								{
									double? value = dataItem.DataDict["Par_Tiefe"] as double? ?? default(double);
										paramKommentar.Set(value.Value);
								}

								paramKommentar = fi.LookupParameter("Trassenbreite");
								if (paramKommentar != null && !paramKommentar.IsReadOnly)
								{
									double? value = dataItem.DataDict["Par_Trassenbreite"] as double? ?? default(double);
									paramKommentar.Set(value.Value);
								}

								paramKommentar = fi.LookupParameter("Trassenhöhe");
								if (paramKommentar != null && !paramKommentar.IsReadOnly)
								{
									double? value = dataItem.DataDict["Par_Trassenhöhe"] as double? ?? default(double);
									paramKommentar.Set(value.Value);
								}

								paramKommentar = fi.LookupParameter("X_Überstand");
								if (paramKommentar != null && !paramKommentar.IsReadOnly)
								{
									double? value = dataItem.DataDict["Par_X_Überstand"] as double? ?? default(double);
										paramKommentar.Set(value.Value);
								}

								paramKommentar = fi.LookupParameter("Z_Überstand");
								if (paramKommentar != null && !paramKommentar.IsReadOnly)
								{
									double? value = dataItem.DataDict["Par_Z_Überstand"] as double? ?? default(double);
										paramKommentar.Set(value.Value);
								}


								// The four WS parameters are set without the read-only check used
								// for the others.
								Autodesk.Revit.DB.Parameter paramWsHoehe = fi.LookupParameter("WS Höhe");
								if (paramWsHoehe != null)
								{
										double? value = dataItem.DataDict["Par_WsHoehe"] as double? ?? default(double);
										paramWsHoehe.Set(value.Value);
								}

								Autodesk.Revit.DB.Parameter paramWsHoehewert = fi.LookupParameter("WS Höhewert");
								if (paramWsHoehewert != null)
								{
									double? value = dataItem.DataDict["Par_WsHoehewert"] as double? ?? default(double);
										paramWsHoehewert.Set(value.Value);
								}

								Autodesk.Revit.DB.Parameter paramWsTiefe = fi.LookupParameter("WS Tiefe");
								if (paramWsTiefe != null)
								{
									double? value = dataItem.DataDict["Par_WsTiefe"] as double? ?? default(double);
									paramWsTiefe.Set(value.Value);
								}

								Autodesk.Revit.DB.Parameter paramWsBreite = fi.LookupParameter("WS Breite");
								if (paramWsBreite != null)
								{
									double? value = dataItem.DataDict["Par_WsBreite"] as double? ?? default(double);
									paramWsBreite.Set(value.Value);
								}
							}
							else if (famSym.LookupParameter("CAx Typ").AsString().StartsWith("DD"))
							{
								// Only CAx Typ values that start with DD reach this set.
								paramKommentar = fi.LookupParameter("Versatz");
								if (paramKommentar != null && !paramKommentar.IsReadOnly)
								{
										double? value = dataItem.DataDict["Par_Versatz"] as double? ?? default(double);
										paramKommentar.Set(value.Value);
								}

								paramKommentar = fi.LookupParameter("Offset");
								if (paramKommentar != null && !paramKommentar.IsReadOnly)
								{
									double? value = dataItem.DataDict["Par_Offset"] as double? ?? default(double);
									paramKommentar.Set(value.Value);
								}

								paramKommentar = fi.LookupParameter("Z_Niveauversatz");
								if (paramKommentar != null && !paramKommentar.IsReadOnly)
								{
										double? value = dataItem.DataDict["Par_Z_Niveauversatz"] as double? ?? default(double);
										paramKommentar.Set(value.Value);
								}

								paramKommentar = fi.LookupParameter("Breite_Obj");
								if (paramKommentar != null && !paramKommentar.IsReadOnly)
								{
										double? value = dataItem.DataDict["Par_Breite_Obj"] as double? ?? default(double);
										paramKommentar.Set(value.Value);
								}

								paramKommentar = fi.LookupParameter("Tiefe_Obj");
								if (paramKommentar != null && !paramKommentar.IsReadOnly)
								{
									double? value = dataItem.DataDict["Par_Tiefe_Obj"] as double? ?? default(double);
									paramKommentar.Set(value.Value);
								}

								paramKommentar = fi.LookupParameter("X_Überstand");
								if (paramKommentar != null && !paramKommentar.IsReadOnly)
								{
										double? value = dataItem.DataDict["Par_X_Überstand"] as double? ?? default(double);
										paramKommentar.Set(value.Value);
								}

								paramKommentar = fi.LookupParameter("Y_Überstand");
								if (paramKommentar != null && !paramKommentar.IsReadOnly)
								{
									double? value = dataItem.DataDict["Par_Y_Überstand"] as double? ?? default(double);
										paramKommentar.Set(value.Value);
								}

								paramKommentar = fi.LookupParameter("Deckenhöhe");
								if (paramKommentar != null && !paramKommentar.IsReadOnly)
								{
									double? value = dataItem.DataDict["Par_Deckenhöhe"] as double? ?? default(double);
										paramKommentar.Set(value.Value);
								}

								paramKommentar = fi.LookupParameter("Winkel X");
								if (paramKommentar != null && !paramKommentar.IsReadOnly)
								{
										double? val_angle = dataItem.DataDict["Par_Winkel_X"] as double? ?? default(double);
										double val = UnitUtils.ConvertFromInternalUnits(val_angle.Value, paramKommentar.DisplayUnitType);
										paramKommentar.SetValueString(string.Format("{0:0.##}", val));
								}
							}

							// The comment records the change as a German short date, taken from
							// the chain's timestamp.
							paramKommentar = fi.LookupParameter("CAx_Kommentar");
							if (paramKommentar != null && !paramKommentar.IsReadOnly)
							{
								CultureInfo culDE = new CultureInfo("de-DE");
								paramKommentar.Set("geändert: " + App.TimeStamp.ToString("d", culDE));
							}

							fi.Pinned = true;
						}
					}

					trans_elem.Commit();
				}

				if (fi != null)
				{
					using (SQLiteConnection dbcon = new SQLiteConnection(string.Format("Data Source={0};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;", App.ThisApp.FileName)))
					using (SQLiteCommand cmd = new SQLiteCommand(dbcon))
					{
						dbcon.Open();

						SQLiteTransaction transaction = dbcon.BeginTransaction();
						try
						{
							cmd.Transaction = transaction;
							// Update last read field
							//
							cmd.CommandText = "UPDATE CAx_Openings SET LastRead=@timestamp, FromUser=@fromUser";

							cmd.Prepare();
							cmd.Parameters.AddWithValue("@timestamp", App.TimeStamp);
							cmd.Parameters.AddWithValue("@ExpUniqueId", dataItem.DataDict["ExportedUniqueId"].ToString());
							int? fromUser = dataItem.DataDict["FromUser"] == System.DBNull.Value ? null : (int?)dataItem.DataDict["FromUser"];

							// Bit 1 is cleared from FromUser: 7 becomes 6, and null stays null.
							cmd.Parameters.AddWithValue("@fromUser", fromUser & (2 + 4 + 8));

							cmd.CommandText += " WHERE ExportedUniqueId=@ExpUniqueId";

							cmd.ExecuteNonQuery();
							transaction.Commit();
						}
						catch (Exception ex)
						{
							transaction.Rollback();
							Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
							Trace.Indent();
							Trace.WriteLine(ex.StackTrace);
							Trace.Unindent();
							Trace.Flush();
						}
						++i_mod;
					}
				}
			}
			catch (SQLiteException ex)
			{
				Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
				Trace.Indent();
				Trace.WriteLine(ex.StackTrace);
				Trace.Unindent();
				Trace.Flush();
			}
		}
		/// <summary>
		/// Turns each AUSSP-marked instance into a DataItem whose ParaDict holds Revit's values
		/// keyed by database column, ready to be compared with rows or exported.
		/// </summary>
		public static List<DataItem> GetElementParameterValues(Document doc, ICollection<Element> collection)
		{
			List<DataItem> selList = new List<DataItem>();
			foreach (Element e in collection)
			{
				FamilyInstance elem = e as FamilyInstance;
				Autodesk.Revit.DB.Parameter casTyp = elem.Symbol.LookupParameter("CAx_KZ");
				// Only instances whose type has CAx_KZ equal to AUSSP become items. Apart from
				// CAx_KZ, only ParaDict and the typed fields are filled below.
				if (casTyp != null && casTyp.HasValue && casTyp.AsString().Equals("AUSSP"))
				{
					selList.Add(new DataItem(new Dictionary<string, object>(), new Dictionary<string, object>()));
					selList.Last().RowType = DataRowType.Default;
					selList.Last().ParaDict["CAx_KZ"] = selList.Last().DataDict["CAx_KZ"] = casTyp.AsString();
					selList.Last().ParaDict["ExportedUniqueId"] = selList.Last().ExportedUniqueId = elem.UniqueId;
					// New items start unlinked. ImportedUniqueId is the empty GUID string and
					// LastRead is DateTime.MinValue, the same values that the reset in
					// ImportElementsFromDatabase writes back.
					selList.Last().ParaDict["ImportedUniqueId"] = selList.Last().ImportedUniqueId = Guid.Empty.ToString();
					selList.Last().ParaDict["LastWrite"] = selList.Last().LastWrite = App.TimeStamp;
					selList.Last().ParaDict["LastRead"] = selList.Last().LastRead = DateTime.MinValue;
					selList.Last().ParaDict["CategoryName"] = elem.Symbol.Family.FamilyCategory.Name;
					selList.Last().ParaDict["FamilyName"] = selList.Last().FamilyName = (elem.Symbol.Family as Element).Name;
					selList.Last().ParaDict["FamilySymbolName"] = (elem.Symbol as Element).Name;
					if (elem.Location is LocationPoint locationPoint)
					{
						selList.Last().ParaDict["LocationPoint"] = selList.Last().LocationPoint = Util.PointString(locationPoint.Point);
						selList.Last().ParaDict["Rotation"] = locationPoint.Rotation;
					}
					Level lvl = doc.GetElement(elem.LevelId) as Level;
					if (lvl != null)
					{
						selList.Last().ParaDict["Par_Ebene_B"] = selList.Last().LevelName_B = (lvl as Element).Name;
						selList.Last().ParaDict["Par_Ebene_H"] = selList.Last().Level = lvl.Elevation;
					}
					Autodesk.Revit.DB.Parameter lvlO = elem.get_Parameter(BuiltInParameter.INSTANCE_REFERENCE_LEVEL_PARAM);
					if (lvlO != null && lvlO.HasValue)
					{
						if (doc.GetElement(lvlO.AsElementId()) is Level levelO)
						{
							string lv_O = levelO.Name;
							selList.Last().ParaDict["Par_Ebene_O"] = selList.Last().LevelName_O = lv_O;
						}
					}
					selList.Last().ParaDict["FacingOrientation"] = Util.PointString(elem.FacingOrientation);
					selList.Last().ParaDict["HandOrientation"] = Util.PointString(elem.HandOrientation);
					// ID_Number starts as 0 of type long. ExportElement replaces it with the
					// stored number when a row already exists.
					selList.Last().ParaDict["ID_Number"] = 0L;
					InsertParamsInList(elem, selList.Last());
				}
			}
			return selList;
		}
		/// <summary>
		/// Loads all CAx_Openings rows, keyed by their second column. An empty table gives null
		/// rather than an empty dictionary.
		/// </summary>
		public static Dictionary<string, object> GetDatabaseParameterValues()
		{
			using (SQLiteConnection dbcon = new SQLiteConnection(string.Format("Data Source={0};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;", App.ThisApp.FileName)))
			using (var cmd = new SQLiteCommand())
			{
				cmd.Connection = dbcon;
				cmd.CommandText = string.Format("SELECT * FROM CAx_Openings");
				dbcon.Open();
				var reader = cmd.ExecuteReader();
				using (var dtbl = new DataTable())
				{
					dtbl.Load(reader, LoadOption.OverwriteChanges);
					if (dtbl.Rows.Count > 0)
						return dtbl.AsEnumerable().ToDictionary<DataRow, string, object>(row => row.Field<string>(1), row => row);
				}
			}
			return null;
		}

		#region ---Helper methods---

		/// <summary>
		/// Appending the separator stops a sibling folder from passing. For base folder proj, a
		/// path under projX fails, while proj followed by the separator and a file name passes. The
		/// comparison ignores case.
		/// </summary>
		private static bool IsInsideFolder(string baseDir, string fullPath)
		{
			string root = baseDir.EndsWith(Path.DirectorySeparatorChar.ToString()) ? baseDir : baseDir + Path.DirectorySeparatorChar;
			return fullPath.StartsWith(root, StringComparison.OrdinalIgnoreCase);
		}

		/// <summary>
		/// Maps the screen cursor position inside the active view's window to a model point, using
		/// that view's X and Y only.
		/// </summary>
		private XYZ GetP3(UIDocument uidoc)
		{
			Autodesk.Revit.UI.UIView rView = GetActiveUiView(uidoc);

			Rectangle iS = rView.GetWindowRectangle();
			
			int iP = 0;
			int jP = 0;

			System.Drawing.Point cursor = Cursor.Position;
			cursor.X = cursor.X + iP;
			cursor.Y = cursor.Y + jP;
			Cursor.Position = new System.Drawing.Point(cursor.X, cursor.Y);

			// Fractions of the window: with Left 100, Right 300 and cursor X 150, pFX is 0.25. Y
			// is measured from Bottom toward Top.
			double pFX = (double)(cursor.X - iS.Left) / (double)(iS.Right - iS.Left);
			double pFY = (double)(cursor.Y - iS.Bottom) / (double)(iS.Top - iS.Bottom);

			IList<XYZ> zFs = rView.GetZoomCorners();
			XYZ r1 = zFs[0];
			XYZ r3 = zFs[1] - r1;

			// The fractions scale the diagonal between the two zoom corners. Fractions of 0.25 and
			// 0.5 therefore land a quarter across and halfway up the visible area.
			return r1 + pFX * r3.X * XYZ.BasisX + pFY * r3.Y * XYZ.BasisY;
		}

		/// <summary>
		/// Returns the open UIView that shows the document's active view, or null when none
		/// matches.
		/// </summary>
		private Autodesk.Revit.UI.UIView GetActiveUiView(UIDocument uidoc)
		{
			Autodesk.Revit.DB.View rView = uidoc.Document.ActiveView;

			// Collect list of open UIViews
			IList<Autodesk.Revit.UI.UIView> uiViews = uidoc.GetOpenUIViews();

			// Find the UIView that corresponds to the active Revit View
			Autodesk.Revit.UI.UIView vetView = null;
			foreach (Autodesk.Revit.UI.UIView uiview in uiViews)
			{
				if (uiview.ViewId.Equals(rView.Id))
				{
					vetView = uiview;
					break;
				}
			}
			return vetView;
		}

		/// <summary>
		/// Collects duplicate-instance pairs and deletes the failure messages of each transaction
		/// that is processed while it is subscribed during an import.
		/// </summary>
		public static void FailuresProcessor(Object sender, FailuresProcessingEventArgs e)
		{
			bool hasWarnings = false;
			using (var newApp = new UIApplication(sender as Autodesk.Revit.ApplicationServices.Application))
			{
				Document doc = newApp.ActiveUIDocument.Document;
				FailuresAccessor failuresAccessor = e.GetFailuresAccessor();

				// The messages are copied to a list first, so the loop is not iterating the set it
				// deletes from.
				foreach (FailureMessageAccessor fma in failuresAccessor.GetFailureMessages().ToList())
				{
					try
					{
						FailureDefinitionId failureId = fma.GetFailureDefinitionId();

						// Dubletten-Elemente
						if (failureId == BuiltInFailures.OverlapFailures.DuplicateInstances)
						{
							// For a DuplicateInstances warning, the first failing id is stored as
							// key and the second as value. A key that is already recorded keeps
							// its first pair.
							List<ElementId> ids = fma.GetFailingElementIds().ToList();

							if (!overlappingElements.ContainsKey(ids[0]))
								overlappingElements.Add(ids[0], ids[1]);
						}

						// Every message is passed to DeleteWarning. Any exception from the lookup
						// or the deletion is traced, and the loop moves on.
						failuresAccessor.DeleteWarning(fma);
						hasWarnings = true;
					}
					catch (Exception ex)
					{
						Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
						Trace.Indent();
						Trace.WriteLine(ex.StackTrace);
						Trace.Unindent();
						Trace.Flush();
					}
				}

				if (hasWarnings)
				{
					e.SetProcessingResult(FailureProcessingResult.ProceedWithCommit);
				}
				e.SetProcessingResult(FailureProcessingResult.Continue);
			}
		}

		#endregion
	}
}
