/*
 * Imports family parameters from a user-chosen XML file into the open family document. The command
 * checks that a family document is open, shows a file dialog that starts in the add-in assembly's
 * folder, and passes the chosen path to Import. Import maps each row's type and group text onto
 * Revit enums. It then either rewrites an existing parameter's value or adds a new parameter,
 * shared or not, with each row in its own transaction. The application's shared parameter file
 * setting is switched for shared rows and restored when the import ends.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;

using Autodesk.Revit.UI;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using System;
using VelvaTro_Utils;
using System.Windows.Forms;
using Type_Parameter_Overrider.Resources;
// ReSharper disable RedundantOverridenMember
// ReSharper disable UseNameofExpression

namespace Type_Parameter_Overrider
{
	/// <summary>
	/// Manual mode means Revit opens no transaction for the command, so Import opens one per row.
	/// </summary>
	[Transaction(TransactionMode.Manual)]
	[Regeneration(RegenerationOption.Manual)]
	public class CmdImportFamilyParameters : IExternalCommand
	{
		public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
		{
			UIApplication uiapp = commandData.Application;
			UIDocument uidoc = uiapp.ActiveUIDocument;
			Autodesk.Revit.ApplicationServices.Application app = uiapp.Application;
			Document doc = uidoc.Document;

			// Only family documents have the FamilyManager that Import writes to, so any project
			// document returns Failed before a dialog is shown.
			if (!doc.IsFamilyDocument)
				return Result.Failed;

			try
			{
				var assemblyFolder = System.IO.Path.GetDirectoryName(typeof(DalroMex.App).Assembly.Location);
				using (OpenFileDialog openFileDialog1 = new OpenFileDialog())
				{
					openFileDialog1.Title = Resources.VelvaTro.XMLFamilyParameterOpenFile;
					openFileDialog1.Filter = Resources.VelvaTro.XMLFiles;
					openFileDialog1.InitialDirectory = assemblyFolder;
					if (openFileDialog1.ShowDialog() == DialogResult.OK)
						Import(app, doc, openFileDialog1.FileName);
				}
			}
			catch (Exception ex)
			{
				// Errors here are only traced, and the command still returns Succeeded.
				Trace.WriteLine(string.Format("{0} - {1}", DateTime.Now, ex.Message));
				Trace.WriteLine(ex.StackTrace);
				Trace.Flush();
			}
			return Result.Succeeded;
		}

		/// <summary>
		/// The import itself: the rows of the XML file fileName into the family document doc.
		/// </summary>
		internal static void Import(Autodesk.Revit.ApplicationServices.Application app, Document doc, string fileName)
		{
			// Shared rows overwrite this application-wide setting, and the finally block puts it
			// back whether the import ends normally or by an exception.
			var oldParamFile = app.SharedParametersFilename;
			try
			{
				var parameterGroupDict = new Dictionary<string, BuiltInParameterGroup>();
				foreach (BuiltInParameterGroup v in Enum.GetValues(typeof(BuiltInParameterGroup)))
				{
					var label = LabelUtils.GetLabelFor(v);
					// Several groups can share one display label, so only the first value met with
					// a given label is kept; without the check, Add would throw on the duplicate.
					if (!parameterGroupDict.ContainsKey(label))
					{
						parameterGroupDict.Add(label, v);
					}
				}
				var parameterTyeDict = new Dictionary<string, ParameterType>();
				foreach (ParameterType v in Enum.GetValues(typeof(ParameterType)))
				{
					// Enum aliases give the same ToString text, so the first value with that name
					// wins. The XML "type" must match the enum name exactly, for example "Length".
					if (!parameterTyeDict.ContainsKey(v.ToString()))
					{
						parameterTyeDict.Add((v.ToString()), v);
					}
				}
				var fm = doc.FamilyManager;

				// Nodes() also yields text and comment nodes, which the XElement cast below skips.
				var selectedItems = from item in XDocument.Load(fileName).Descendants("FamilyParameterList").Nodes()
									select item;
				foreach (var row in selectedItems)
				{
					var nodeElement = row as XElement;
					if (nodeElement != null)
					{
						// A row without a type, groupName, name, value or isFormula attribute
						// throws here. The outer catch then ends the whole import, while rows
						// already committed stay.
						string type = nodeElement.Attribute("type").Value.ToString();
						// Rows whose type or group text has no match are skipped without a
						// message.
						if (parameterTyeDict.ContainsKey(type))
						{
							var ptype = parameterTyeDict[type];

							string group = nodeElement.Attribute("groupName").Value.ToString();
							if (parameterGroupDict.ContainsKey(group))
							{
								var pgroup = parameterGroupDict[group];


								string name = nodeElement.Attribute("name").Value.ToString();
								string value = nodeElement.Attribute("value").Value.ToString();
								var fm_param = fm.get_Parameter(name);
								// The comparison is exact and case-sensitive, so "True" counts as
								// false.
								bool isFormula = nodeElement.Attribute("isFormula").Value.ToString() == "true";
								// An existing parameter with overwriteValue="true" only gets its
								// value or formula rewritten, and one with any other
								// overwriteValue text is left alone. A row whose parameter does
								// not exist, or has no overwriteValue attribute, goes to the add
								// branch below.
								if (fm_param != null && nodeElement.Attribute("overwriteValue") != null)
								{
									if (nodeElement.Attribute("overwriteValue").Value.ToString() == "true")
									{
										using (Transaction tx = new Transaction(doc))
										{
											tx.Start("Transaction Name");
											try
											{
												if (isFormula)
												{
													fm.SetFormula(fm_param, value);
												}
												else
												{
													// Storage types other than these three leave the
													// value unchanged.
													switch (fm_param.StorageType)
													{
														case StorageType.Double:
															// Parsed with the invariant culture ("0.5"), whatever
															// the machine's settings. Doubles are passed to Revit
															// in its internal units.
															fm.Set(fm_param, Double.Parse(value, System.Globalization.CultureInfo.InvariantCulture));
															break;
														case StorageType.Integer:
															// Unlike the double case, this parses with the
															// machine's current culture.
															fm.Set(fm_param, int.Parse(value));
															break;
														case StorageType.String:
															fm.Set(fm_param, value);
															break;
													}
												}
											}
											catch (Exception ex)
											{
												System.Diagnostics.Trace.WriteLine(String.Format("{0} - {1}", System.DateTime.Now, ex.Message));
												System.Diagnostics.Trace.WriteLine(ex.StackTrace);
												System.Diagnostics.Trace.Flush();
											}
											// The commit runs even after the catch, so whatever
											// succeeded before an error in this row is kept.
											tx.Commit();
										}
									}
								}
								else
								{
									using (Transaction tx = new Transaction(doc))
									{
										tx.Start("Transaction Name");
										try
										{
											// A row becomes an instance parameter only when
											// isTypeParameter is exactly "false".
											bool instance = nodeElement.Attribute("isTypeParameter").Value.ToString() == "false";
											if (nodeElement.Attribute("isSharedParameter").Value.ToString() == "true")
											{
												string file = nodeElement.Attribute("sharedParameterFile").Value.ToString();
												if (System.IO.File.Exists(file))
												{
													app.SharedParametersFilename = file;
												}
												else
												{
													Util.ErrorMsg("Datei existiert nicht: " + file);
												}

												// If the file above did not exist, this opens
												// whatever shared parameter file was already set.
												DefinitionFile shared_file = app.OpenSharedParameterFile();

												if (shared_file == null)
												{
													throw new Exception("No SharedParameter File!");
												}
												DefinitionGroup lep_group = null;

												// The loop does not stop at a match, so if several
												// groups hold a definition with this name, the last
												// group wins.
												foreach (DefinitionGroup group_Os in shared_file.Groups)
												{
													foreach (Definition definition in group_Os.Definitions)
													{
														if (definition.Name == name)
														{
															lep_group = group_Os;
														}
													}
												}
												if (lep_group == null)
												{
													// When no group holds the name, the definition goes
													// into the group named by the row's groupName, which
													// is created if the file lacks it.
													lep_group = shared_file.Groups.get_Item(group) ?? shared_file.Groups.Create(group);
												}
												ExternalDefinition PK_Parameter = VelvaTro.HelperParams.GetOrCreateSharedParamDefinition(lep_group, ptype, name, visible: true, guid: Guid.Empty, UserModifiable: true) as ExternalDefinition;

												fm_param = doc.FamilyManager.AddParameter(PK_Parameter, pgroup, instance);
											}
											else
											{
												fm_param = doc.FamilyManager.AddParameter(name, pgroup, ptype, instance);
											}

											if (isFormula)
											{
												// A formula set on a newly added parameter must be
												// valid in this family, or the exception is traced
												// and the parameter is still committed without it.
												fm.SetFormula(fm_param, value);
											}
											else
											{
												switch (fm_param.StorageType)
												{
													case StorageType.Double:
														fm.Set(fm_param, Double.Parse(value, System.Globalization.CultureInfo.InvariantCulture));
														break;
													case StorageType.Integer:
														fm.Set(fm_param, int.Parse(value));
														break;
													case StorageType.String:
														fm.Set(fm_param, value);
														break;
												}
											}
										}
										catch (Exception ex)
										{
											System.Diagnostics.Trace.WriteLine(String.Format("{0} - {1}", System.DateTime.Now, ex.Message));
											System.Diagnostics.Trace.WriteLine(ex.StackTrace);
											System.Diagnostics.Trace.Flush();
										}
										tx.Commit();
									}
								}
							}
						}
					}
				}
			}
			catch (Exception ex)
			{
				Trace.WriteLine(string.Format("{0} - {1}", DateTime.Now, ex.Message));
				Trace.WriteLine(ex.StackTrace);
				Trace.Flush();
				Util.ErrorMsg(string.Format(Resources.VelvaTro.ErrorReadingFileFromDisk, ex.Message));
			}
			finally
			{
				// This runs after every row's transaction, so later commands see the shared
				// parameter file that was set before the import.
				app.SharedParametersFilename = oldParamFile;
			}
		}
		/// <summary>
		/// Copies the items into a new list in enumeration order. The cast and the identity Select
		/// leave each item unchanged.
		/// </summary>
		public static List<T> RawConvertSetToList<T>(IEnumerable<T> @set)
		{
			return @set.Cast<T>().Select(p => p).ToList();
		}
	}
}
