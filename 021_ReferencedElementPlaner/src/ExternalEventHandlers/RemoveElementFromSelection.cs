/*
 * Removes one fixed element from the active document's selection when run as a Revit external
 * event. Every other selected id is kept and the active view is redrawn. Any failure is shown as
 * an error box.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using VelvaTro.ApplicationsManager.Forms;
using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace Referenced_Element_Planer.ExternalEventHandlers
{
    internal class RemoveElementFromSelection : IExternalEventHandler
    {
        /// <summary>
        /// Set once by the constructor and never null-checked. A null element makes the Id access
        /// in Execute throw inside the try, so the user sees the deselection error.
        /// </summary>
        private Element Element { get; }

        public RemoveElementFromSelection(Element element)
        {
            Element = element;
        }

        public void Execute(UIApplication app)
        {
            try
            {
                // The kept ids are copied into a new list and written back in one SetElementIds
                // call. If the element was not selected, the selection comes back with the same
                // ids.
                List<ElementId> list = new List<ElementId>();
                foreach (ElementId selectedElementId in app.ActiveUIDocument.Selection.GetElementIds())
                {
                    if (!selectedElementId.Equals(Element.Id))
                    {
                        list.Add(selectedElementId);
                    }
                }
                app.ActiveUIDocument.Selection.SetElementIds(list);
                app.ActiveUIDocument.RefreshActiveView();
            }
            catch (Exception e)
            {
                MessageBox.Show(string.Format(Resources.VelvaTro.ErrorDeselectingElementInRevit, e.Message),
                    Resources.VelvaTro.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        public string GetName()
        {
            return "RemoveElementFromSelection";
        }
    }
}
