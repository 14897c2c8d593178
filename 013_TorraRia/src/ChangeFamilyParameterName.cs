/*
 * Revit command that, in a family document, replaces the family parameter "CAx_testB" with a
 * family parameter "CAx_testC" and then binds that to a new shared parameter "CAx_testD". The new
 * shared definition copies the type and modifiability of the "CAx_testB" definition in the current
 * shared parameter file's "Modelleigenschaften" group, but gets a new GUID. It is written to
 * "test.txt" beside that file. The application-wide shared parameter file setting is switched for
 * this step and restored in a finally block, whether the command succeeds or fails.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using log4net;
using UIApp = Autodesk.Revit.UI.UIApplication;
using RevitApp = Autodesk.Revit.ApplicationServices.Application;

namespace TorraRia
{
    /// <summary>
    /// Manual transaction mode means the command opens its own transactions around each model
    /// change.
    /// </summary>
    [Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.NoCommandData)]
    public class ChangeFamilyParameterName : IExternalCommand, IDisposable
    {

        static readonly ILog log = LogManager.GetLogger(typeof(LoadFamilies));
        static readonly String AddInPath = typeof(App).Assembly.Location;
        static readonly String AddinDirectory = Path.GetDirectoryName(AddInPath);

        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            UIApp uiapp = commandData.Application;
            UIDocument uidoc = uiapp.ActiveUIDocument;
            RevitApp app = uiapp.Application;
            Document doc = uidoc.Document;

            // FamilyManager is only meaningful in family documents, so project documents are
            // refused.
            if (!doc.IsFamilyDocument)
            {
                TaskDialog.Show("Error", "This is not a family document");
                return Result.Failed;
            }

            //get the famil manager
            FamilyManager familyManager = doc.FamilyManager;
            string family_parameter_name = "CAx_testB";

            //Get the parameter for modification
            FamilyParameter familyParameter = familyManager.get_Parameter(family_parameter_name);
            // Saved so the finally block can restore the global setting after it is pointed at
            // test.txt below.
            String oldSharedParameterFile = app.SharedParametersFilename;


            // All the work happens only when the family has a parameter of this name.
            if (null != familyParameter)
            {
                try
                {
                    //Get existing property
                    Definition definition = familyParameter.Definition;
                    BuiltInParameterGroup iParagroup = definition.ParameterGroup;
                    String oldName = LabelUtils.GetLabelFor(iParagroup);

                    //delete the parameter in family with transaction
                    using (Transaction transaction = new Transaction(doc))
                    {
                        // The first transaction holds only the family-parameter replacement.
                        transaction.Start("Transaction Name");
                        //Create the new parameter
                        FamilyParameter newFamilyParameter = familyManager.ReplaceParameter(familyParameter, "CAx_testC", definition.ParameterGroup, true);

                        //Delete Parameter
                        if (null != familyManager.get_Parameter(family_parameter_name))
                            familyManager.RemoveParameter(familyParameter);

                        // Committed before the shared parameter files are touched; the same
                        // Transaction object is started again below for the second replacement.
                        transaction.Commit();

                        // Reads from the original shared parameter file; Groups throws if no such
                        // file is set, which the catch reports as a failure.
                        DefinitionGroup group = app.OpenSharedParameterFile().Groups["Modelleigenschaften"];
                        // A missing group or missing source definition ends the work after the
                        // first replacement, which stays committed.
                        if (null != group)
                        {
                            ExternalDefinition exDefinition = group.Definitions[family_parameter_name] as ExternalDefinition;
                            if (null != exDefinition)
                            {
                                // A new GUID keeps the copy distinct from the source definition,
                                // while the parameter type and user-modifiable flag are carried
                                // over.
                                ExternalDefinitionCreationOptions exDefinitionCreationOptions =
    new ExternalDefinitionCreationOptions("CAx_testD", exDefinition.ParameterType)
    {
        GUID = System.Guid.NewGuid(),
        UserModifiable = exDefinition.UserModifiable
    };

                                // The new file sits in the same folder as the original shared
                                // parameter file.
                                String filename = Path.Combine(Path.GetDirectoryName(oldSharedParameterFile), "test.txt");
                                // The file must exist before Revit can open it as a shared
                                // parameter file, so an empty one is created; opening in Append
                                // mode leaves an existing file's contents untouched.
                                if (!File.Exists(filename))
                                {
                                    using (File.Open(filename, FileMode.Append))
                                    { };
                                }
                                app.SharedParametersFilename = filename;
                                // An existing group or definition in that file, e.g. from a second
                                // run, is reused instead of created again.
                                DefinitionFile newDefinitionFile = app.OpenSharedParameterFile();
                                group = newDefinitionFile.Groups["Modelleigenschaften"] ?? newDefinitionFile.Groups.Create("Modelleigenschaften");
                                ExternalDefinition newDefinition = (group.Definitions["CAx_testD"] as ExternalDefinition) ?? (group.Definitions.Create(exDefinitionCreationOptions) as ExternalDefinition);

                                transaction.Start("Transaction Name");
                                // Swaps the family parameter for the shared definition, keeping it
                                // as an instance parameter, and stores the result back in
                                // familyParameter.
                                familyParameter = familyManager.ReplaceParameter(newFamilyParameter, newDefinition, newDefinition.ParameterGroup, true);
                                transaction.Commit();

                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    Trace.WriteLine(String.Format("[{0}]:{1}", DateTime.Now, ex.Message)); Trace.Indent(); Trace.WriteLine(ex.StackTrace); Trace.Unindent(); Trace.Flush();
                    // Passes the exception text back to Revit through the message parameter.
                    message = ex.Message;
                    return Result.Failed;
                }
                finally
                {
                    // Runs on success and on failure alike, so Revit is not left pointing at
                    // test.txt.
                    app.SharedParametersFilename = oldSharedParameterFile;
                }
            }
            // Returns success even when the parameter was absent.
            return Result.Succeeded;
        }

        public void Dispose()
        {

            // The command holds no resources of its own to release.
            GC.SuppressFinalize(this);
        }
    }
}
