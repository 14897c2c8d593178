using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.UI;
using Xunit;

// App, Data and the updater registry are static: the tests run one after the other.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace MivaRia.Tests
{
    public class OpeningTests
    {
        static readonly string Source = Path.Combine(Path.GetDirectoryName(typeof(OpeningTests).Assembly.Location), "..", "..", "..");

        Document doc;

        /// <summary>The messages of the WinForms message boxes the commands showed; each is answered with its default button.</summary>
        static readonly List<string> Boxes = new List<string>();

        static OpeningTests()
        {
            System.Windows.Forms.Application.Idle += (s, e) =>
            {
                foreach (var form in System.Windows.Forms.Application.OpenForms.Cast<System.Windows.Forms.Form>().Where(f => f.Modal).ToList())
                {
                    Boxes.Add(form.Text);
                    form.Close();
                }
            };
        }

        /// <summary>Starts the add-in on the test model with the given picks (null: finish a multiple pick).</summary>
        ExternalCommandData Open(params int?[] picks)
        {
            Application app = new Application();
            doc = Document.FromXml(File.ReadAllText(Path.Combine(Source, "openings.xml")), app);
            UIApplication uiapp = new UIApplication(app) { ActiveUIDocument = new UIDocument(doc) };
            foreach (int? id in picks)
                uiapp.ActiveUIDocument.Selection.Picks.Enqueue(new Reference(new ElementId(id ?? -1), null));
            Assert.Equal(Result.Succeeded, new App().OnStartup(new UIControlledApplication(uiapp)));
            TaskDialog.Shown.Clear();
            Boxes.Clear();
            return new ExternalCommandData(uiapp);
        }

        List<FamilyInstance> Openings()
        {
            return new FilteredElementCollector(doc).OfClass(typeof(FamilyInstance)).Cast<FamilyInstance>().ToList();
        }

        [Fact]
        public void Create_opening_in_a_wall_around_the_picked_duct()
        {
            ExternalCommandData data = Open(31, null, 40, null);
            Assert.Equal(Result.Succeeded, CreateOpening.Run(data));
            FamilyInstance opening = Openings().Single();
            Assert.Equal("_HLSE_CAx WD_Bezug_UKD_OKB", opening.Symbol.Family.Name);
            foreach (Parameter p in opening.Parameters) Console.WriteLine(p.Definition.Name + " = " + p.AsValueString());
            Console.WriteLine((opening.Location as LocationPoint).Point + " rot " + (opening.Location as LocationPoint).Rotation);
            Console.WriteLine(string.Join(",", opening.GetEntity(ElementSchemaHelper.GetElementSchema()).Get<IList<ElementId>>("ElementIdList")));
        }
    }
}
