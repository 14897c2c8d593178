/*
 * A Windows Forms dialog that is built from the designer layout and then relabelled from localized
 * resources. Its get-GUID handler reads the active document at click time. It looks up a family by
 * a fixed exact name and collects that family's types. It then walks the document's parameter
 * bindings and gathers every bound category named "Projektinformationen" into a new category set.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using log4net;

namespace TorraRia
{
    public partial class DialogGetGUID : Form
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(DialogGetGUID));
        private UIApplication m_uiapp;

        public DialogGetGUID(UIApplication uiapp)
        {
            this.InitializeComponent();
            // Runs after InitializeComponent because it writes to the designer's controls. If it
            // fails, the error is logged and the designer texts stay.
            Localize();
            this.m_uiapp = uiapp;
        }

        internal void Localize()
        {
            try
            {
                this.Text = TorraRia.Resources.VelvaTro.getGUID;
                m_button_getGUID.Text = TorraRia.Resources.VelvaTro.selectFolder;
                m_button_close.Text = TorraRia.Resources.VelvaTro.closeDialog;
            }
            catch (Exception e)
            {
                log.Error(e.ToString());
            }
        }

        private void m_button_close_Click(object sender, EventArgs e)
        {
            this.Close();
        }

        private void m_button_getGUID_Click(object sender, EventArgs e)
        {
            // The document is read when the button is clicked, not when the dialog is created, so
            // it follows document switches.
            Document doc = this.m_uiapp.ActiveUIDocument.Document;

            FilteredElementCollector col_Family =
                new FilteredElementCollector(doc).OfClass(typeof(Family));
            // FirstOrDefault() returns null when no family has exactly this name, and the handler
            // then returns. The comparison is case-sensitive.
            Family fam = col_Family.Cast<Family>().Where(f => f.Name == "_OBRILIX_CAx WD_Bezug_UKD_OKB").FirstOrDefault();
            if (fam == null)
            {
                return;
            }

            FilteredElementCollector col_default = new FilteredElementCollector(doc);
            // Restricts the collector to FamilySymbol elements that belong to the family found
            // above.
            ElementFilter famTypeFilter = new FamilySymbolFilter(fam.Id);

            FilteredElementCollector col_symbolFilter = col_default.OfClass(typeof(FamilySymbol)).WherePasses(famTypeFilter);

            CategorySet newCategorySet = m_uiapp.Application.Create.NewCategorySet();

            // Visits every parameter binding. Each Current is treated as an ElementBinding so its
            // category set can be read.
            DefinitionBindingMapIterator iterator = doc.ParameterBindings.ForwardIterator();
            while (iterator.MoveNext())
            {
                Definition definition = iterator.Key;

                foreach (Category category in ((ElementBinding)iterator.Current).Categories)
                {
                    // An exact, case-sensitive name match, so the category is found only under
                    // this exact name.
                    if (category.Name.Equals("Projektinformationen"))
                    {
                        newCategorySet.Insert(category);
                    }
                }
            }
        }
    }
}
