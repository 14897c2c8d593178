#region Namespaces
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Diagnostics;
using System.Collections.ObjectModel;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Macros;
using Autodesk.Revit.UI;
using Application = Autodesk.Revit.UI.Macros.ApplicationEntryPoint;
using System.Windows.Forms;
#endregion

namespace DeleteStandardMaterials
{
    [Transaction(TransactionMode.Manual), AddInId("B666D44E-5980-4B31-B3CE-D0DD2F61B271")]
    public sealed class ThisApplication : Application
    {
        private void Module_Startup(object sender, EventArgs e)
        {

        }

        private void Module_Shutdown(object sender, EventArgs e)
        {

        }

        #region Revit Macros generated code
        private void InternalStartup()
        {
            this.Startup += new System.EventHandler(Module_Startup);
            this.Shutdown += new System.EventHandler(Module_Shutdown);
        }
        #endregion

        /// <summary>
        /// Collects every Material and AppearanceAssetElement whose name is exactly "Standard"
        /// (case-sensitive) and deletes them together in one transaction, so a single undo restores
        /// all of them.
        /// </summary>
        public void Execute()
        {
            Document doc = this.ActiveUIDocument.Document;
            ICollection<ElementId> ids = new Collection<ElementId>();
            FilteredElementCollector materialCollector = new FilteredElementCollector(doc).OfClass(typeof(Material));
            foreach (Element materialElement in materialCollector)
            {
                if (materialElement.Name == "Standard")
                {
                    ids.Add(materialElement.Id);
                }
            }

            // Appearance assets are separate elements from materials, so a second collector is
            // needed to catch those named "Standard" as well.
            FilteredElementCollector AppearanceAssetCollector = new FilteredElementCollector(doc).OfClass(typeof(AppearanceAssetElement));
            foreach (Element AppearanceAssetElement in AppearanceAssetCollector)
            {
                if (AppearanceAssetElement.Name == "Standard")
                {
                    ids.Add(AppearanceAssetElement.Id);
                }
            }
                        // The count is shown before anything changes. The box only has an OK
                        // button, so deletion always follows it.
                        MessageBox.Show(ids.Count().ToString());

            // The model can only be changed inside a started transaction; the manual mode set on
            // the class means this macro must open and commit its own.
            Transaction t = new Transaction(doc,"Delete Standard Materials");
            t.Start();
            // The whole id set goes in one call, so the deletion and anything it removes along
            // with it land in one undo step. An empty set still starts and commits the
            // transaction.
            doc.Delete(ids);
            t.Commit();
        }

        #region Startup and Shutdown event handlers

        /// <summary>
        /// Raised on Revit startup.
        /// </summary>
        public event System.EventHandler Startup;

        /// <summary>
        /// Raised on Revit shutdown.
        /// </summary>
        public event System.EventHandler Shutdown;
        #endregion

        #region Event handlers invokers
        /// <summary>
        /// This method is called by Revit at the start of session after the application instance has been created.
        /// </summary>
        [DebuggerNonUserCode()]
        [EditorBrowsable(EditorBrowsableState.Never)]
        private void OnStartup()
        {
        }
        /// <summary>
        /// This method is called by revit after the module instance has been constructed and just before the application is started.
        /// </summary>
        [DebuggerNonUserCode()]
        [EditorBrowsable(EditorBrowsableState.Never)]
        protected override void FinishInitialization()
        {
            base.FinishInitialization();

            // call private member function
            OnStartup();

            // call supplied handler
            this.InternalStartup();

            // Only raise the event if a handler is attached; raising it with no subscribers would
            // throw.
            if (Startup != null)
            {
                Startup(this, System.EventArgs.Empty);
            }
        }

        /// <summary>
        /// This method is called by Revit when revit Quits.
        /// </summary>
        [DebuggerNonUserCode()]
        [EditorBrowsable(EditorBrowsableState.Never)]
        protected override void OnShutdown()
        {
            if (Shutdown != null)
            {
                Shutdown(this, System.EventArgs.Empty);
            }
            // Handlers run before the base shutdown, while the module is still fully set up.
            base.OnShutdown();
        }
        #endregion

        /// <summary>
        /// Overrides base "PrimaryCookie" property.
        /// </summary>
        [DebuggerNonUserCode()]
        [EditorBrowsable(EditorBrowsableState.Never)]
        protected override string PrimaryCookie
        {
            get
            {
                return "ThisApplication";
            }
        }
    }
}
