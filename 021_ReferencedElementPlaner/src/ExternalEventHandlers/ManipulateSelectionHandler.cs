/*
 * Keeps the Revit selection in step with a checkbox's checked state when raised as an external
 * event. Checking selects only the box's element, shows it, and zooms the matching open view back
 * out. Unchecking removes just that element from the current selection. Any failure appears in an
 * error message box and is not rethrown.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using VelvaTro.ApplicationsManager.Forms;
using Referenced_Element_Planer.ExtendedControls;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

namespace Referenced_Element_Planer.ExternalEventHandlers
{
    internal class ManipulateSelectionHandler : IExternalEventHandler
    {
        /// <summary>
        /// Set once by the constructor, which rejects null. Execute reads its Checked, Element and
        /// ElementType on every run.
        /// </summary>
        private SpecialCheckBox cb;

        public ManipulateSelectionHandler(SpecialCheckBox specialCheckBox)
        {
            cb = specialCheckBox ?? throw new ArgumentNullException("specialCheckBox");
        }

        public void Execute(UIApplication app)
        {
            if (cb.Checked)
            {
                try
                {
                    // Clearing the selection and then setting a one-item list leaves exactly the
                    // box's element selected, replacing whatever the user had picked.
                    app.ActiveUIDocument.Selection.SetElementIds(new List<ElementId>());
                    app.ActiveUIDocument.Selection.SetElementIds(new List<ElementId>() { cb.Element.Id });
                    app.ActiveUIDocument.ShowElements(cb.Element);

                    // ShowElements fits the view to the element. The open UIView whose ViewId
                    // equals the active view's id is then looked up so that fit can be loosened.
                    // If no open view matches, view is null and the zoom is skipped.
                    UIView view = app.ActiveUIDocument.GetOpenUIViews().Where(x =>
                    {
                        return x.ViewId.Equals(app.ActiveUIDocument.ActiveView.Id);
                    }).FirstOrDefault();

                    // PROJECT elements are zoomed out by a factor of 3 and all other types by 7.5,
                    // so non-project elements end up with a wider margin around them.
                    if (cb.ElementType == SCBElementType.PROJECT)
                        view?.ZoomOut(3);
                    else
                        view?.ZoomOut(7.5);
                }
                catch (Exception e)
                {
                    MessageBox.Show(string.Format(Resources.VelvaTro.ErrorSelectingElementInRevit, e.Message),
                        Resources.VelvaTro.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }
            else
            {
                try
                {
                    // Rebuilds the selection without the box's element. Every other selected id is
                    // kept, and if the element was not selected, the same ids are written back
                    // unchanged.
                    List<ElementId> list = new List<ElementId>();
                    foreach (ElementId selectedElementId in app.ActiveUIDocument.Selection.GetElementIds())
                    {
                        if (!selectedElementId.Equals(cb.Element.Id))
                        {
                            list.Add(selectedElementId);
                        }
                    }
                    app.ActiveUIDocument.Selection.SetElementIds(list);
                }
                catch (Exception e)
                {
                    MessageBox.Show(string.Format(Resources.VelvaTro.ErrorDeselectingElementInRevit, e.Message),
                        Resources.VelvaTro.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }
        }

        public string GetName()
        {
            return "ManipulateSelectionHandler";
        }
    }
}
