/*
 * Checks EvroTix's startup and panel ordering against ComponentManager's ribbon. It also checks
 * the parameter deletion form against a document built from inline XML, with the task dialog
 * answer queued in advance.
 */
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Windows;
using Xunit;
using RevitApplication = Autodesk.Revit.ApplicationServices.Application;
using UIRibbonPanel = Autodesk.Revit.UI.RibbonPanel;

namespace EvroTix.Tests
{
  /// <summary>
  /// The ribbon is one per session (ComponentManager), so these tests share a class and run one after another.
  /// </summary>
  public class AppTests
  {
    [Fact]
    public void Startup_RegistersDalroMexAndPutsTheSupportPanelFirstOnTheTab()
    {
      // ComponentManager's ribbon persists for the session, so each test starts from an empty set
      // of tabs.
      ComponentManager.Ribbon.Tabs.Clear();
      var uiapp = new UIApplication(new RevitApplication());
      // Another add-in (029) made the tab with its own panel first.
      uiapp.CreateRibbonTab("RALDERIO");
      uiapp.CreateRibbonPanel("RALDERIO", "MagicOpening");

      Assert.Equal(Result.Succeeded, new App().OnStartup(new UIControlledApplication(uiapp)));

      // The support dialog reaches DalroMex's licence dialog through the registered add-in.
      Assert.NotNull(App.Applications["DalroMex"].GetType().GetMethod("LicenseDialog"));
      // The Support panel, named like the tab, ends up before the panel that was there first.
      Assert.Equal(new[] { "RALDERIO", "MagicOpening" }, ComponentManager.Ribbon.FindTab("RALDERIO").Panels.Select(p => p.Source.Name));
      UIRibbonPanel support = uiapp.GetRibbonPanels("RALDERIO").Single(p => p.Name == "RALDERIO");
      Assert.Equal("EvroTix.SupportDialog", ((PushButton)support.GetItems().Single()).ClassName);
    }

    [Fact]
    public void RegisterPanel_OrdersTheTabByTheConfigListAndLeavesOtherTabs()
    {
      ComponentManager.Ribbon.Tabs.Clear();
      // Tab RALDERIO starts with an unlisted panel Other and the two listed ones in the wrong
      // order.
      RibbonTab ralderio = NewTab("RALDERIO", "Other", "MagicOpening", "RALDERIO");
      // Add-Ins holds the same two panels and must stay as it is.
      RibbonTab addIns = NewTab("Add-Ins", "MagicOpening", "RALDERIO");

      App.registerPanel();

      // Panels that the list does not name are taken off the tab.
      Assert.Equal(new[] { "RALDERIO", "MagicOpening" }, ralderio.Panels.Select(p => p.Source.Name));
      Assert.Equal(new[] { "MagicOpening", "RALDERIO" }, addIns.Panels.Select(p => p.Source.Name));
    }

    private static RibbonTab NewTab(string id, params string[] panels)
    {
      // Builds the tab straight in ComponentManager, with each panel known by its Source name.
      var tab = new RibbonTab { Id = id };
      foreach (string name in panels)
        tab.Panels.Add(new Autodesk.Windows.RibbonPanel { Source = new RibbonPanelSource { Name = name } });
      ComponentManager.Ribbon.Tabs.Add(tab);
      return tab;
    }
  }

  public class WinFormShareParamDelTests
  {
    [Theory]
    [InlineData(TaskDialogResult.Yes, new[] { "Cost" })]
    [InlineData(TaskDialogResult.No, new[] { "Fire Rating", "Cost", "Zone" })]
    public void Delete_RemovesTheCheckedProjectParametersOnlyWhenConfirmed(TaskDialogResult answer, string[] left)
    {
      Document doc = Document.FromXml(@"<RevitModel>
  <Binding name=""Fire Rating"" kind=""Type"" ptype=""Text"" categories=""OST_Doors"" />
  <Binding name=""Cost"" kind=""Instance"" ptype=""Text"" categories=""OST_Walls"" />
  <Binding name=""Zone"" kind=""Instance"" ptype=""Text"" categories=""OST_Walls"" />
</RevitModel>", new RevitApplication());
      // The delete step's Yes/No dialog takes the queued answer; clearing first drops answers left
      // in the static queue.
      TaskDialog.Answers.Clear();
      TaskDialog.Answers.Enqueue(answer);

      using (var form = new WinFormShareParamDel(doc))
      {
        form.Show();
        var list = (CheckedListBox)form.Controls.Find("listParameters", true).Single();
        // The list is sorted by name (Cost, Fire Rating, Zone), so the ticks land on indices 1 and
        // 2.
        foreach (string name in new[] { "Fire Rating", "Zone" })
          list.SetItemChecked(list.Items.Cast<Definition>().ToList().FindIndex(d => d.Name == name), true);
        ((Button)form.Controls.Find("btnDelete", true).Single()).PerformClick();
        form.Close();
      }

      // Bindings are read back in document order, which is why the No case expects Fire Rating,
      // Cost, Zone rather than the list's sorted order.
      var names = new System.Collections.Generic.List<string>();
      DefinitionBindingMapIterator it = doc.ParameterBindings.ForwardIterator();
      while (it.MoveNext())
        names.Add(it.Key.Name);
      Assert.Equal(left, names);
    }
  }
}
