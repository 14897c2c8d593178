/*
 * Builds a small model in memory, runs the macro against it and checks which materials and
 * appearance assets are left. The expected names show that the match is case-sensitive: only
 * elements named exactly "Standard" should go.
 */
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Xunit;
using RevitApplication = Autodesk.Revit.ApplicationServices.Application;

namespace DeleteStandardMaterials.Tests
{
  public class ThisApplicationTests
  {
    [Fact]
    public void Execute_DeletesOnlyMaterialsAndAppearanceAssetsNamedStandard()
    {
      var app = new RevitApplication();
      Document doc = Document.FromXml(@"<RevitModel>
  <Element id=""10"" class=""Material"" name=""Standard"" appearanceAsset=""20"" />
  <Element id=""11"" class=""Material"" name=""Concrete"" />
  <Element id=""12"" class=""Material"" name=""standard"" />
  <Element id=""20"" class=""AppearanceAssetElement"" name=""Standard"" />
  <Element id=""21"" class=""AppearanceAssetElement"" name=""Glass"" />
</RevitModel>", app);
      var macro = new ThisApplication();
      macro.Initialize(new UIApplication(app) { ActiveUIDocument = new UIDocument(doc) });

      // The count box has only an OK button: close it as soon as it shows.
      var timer = new Timer { Interval = 100 };
      // Closes the first open form on each tick. A Windows Forms timer ticks only while messages
      // are pumped, and the modal count box pumps them, so this fires while Execute is still
      // waiting on that box.
      timer.Tick += (s, e) => { foreach (Form f in Application.OpenForms) { f.Close(); break; } };
      timer.Start();
      macro.Execute();
      timer.Stop();
      macro.Close();

      // Material 10 is expected gone, while 12 stays because its name differs from "Standard" only
      // in case.
      Assert.Equal(new[] { "Concrete", "standard" }, new FilteredElementCollector(doc).OfClass(typeof(Material)).Select(e => e.Name).ToArray());
      Assert.Equal(new[] { "Glass" }, new FilteredElementCollector(doc).OfClass(typeof(AppearanceAssetElement)).Select(e => e.Name).ToArray());
    }
  }
}
