/*
 * Watches the Revit selection by polling it on every Idling event and calls
 * OnSelectionChangedDelegate whenever the selected ids differ from those last seen.
 * addHandlerToIdleTask subscribes OnIdling, and removeHandlerFromIdleTask unsubscribes it.
 * HandleSelectionChange updates Selection and m_lastSelIds together, so the next poll compares
 * against the new state. While no delegate is assigned, polling returns at once and records
 * nothing.
 */
using System;
using System.Collections.Generic;

using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace PositionNumbers
{
    public class SelectionChangedWatcher
    {
        public delegate void OnSelectionChanged(object sender, EventArgs e);
        /// <summary>
        /// Until this is assigned, OnIdling neither compares nor stores any selection.
        /// </summary>
        public OnSelectionChanged OnSelectionChangedDelegate { get; set; }

        /// <summary>
        /// Idle Event Listener
        /// </summary>
        private EventHandler<Autodesk.Revit.UI.Events.IdlingEventArgs> m_idleEventHandler;

        /// <summary>
        /// List of the last selected element ids.
        /// </summary>
        private List<int> m_lastSelIds;

        /// <summary>
        /// Public getter.
        /// </summary>
        public List<ElementId> Selection { get; set; }

        public UIApplication UIApp { get; set; }

        /// <summary>
        /// The argument is not used; the subscription only happens in addHandlerToIdleTask.
        /// </summary>
        public SelectionChangedWatcher(Autodesk.Revit.UI.UIControlledApplication uiapp)
        {
        }

        public void addHandlerToIdleTask(Autodesk.Revit.UI.UIControlledApplication uiapp)
        {
            // The delegate is kept in a field so that removeHandlerFromIdleTask can unsubscribe
            // the same instance.
            m_idleEventHandler = new EventHandler<Autodesk.Revit.UI.Events.IdlingEventArgs>(OnIdling);
            uiapp.Idling += m_idleEventHandler;
        }

        public void removeHandlerFromIdleTask(Autodesk.Revit.UI.UIControlledApplication uiapp)
        {
            if (null != m_idleEventHandler)
            {
                uiapp.Idling -= m_idleEventHandler;
                m_idleEventHandler = null;
            }
        }
        private void OnIdling(object sender, Autodesk.Revit.UI.Events.IdlingEventArgs e)
        {
            if (null == OnSelectionChangedDelegate)
                return;

            // UIApp is refreshed from the event sender on every idle tick.
            UIApp = sender as UIApplication;
            if (null == UIApp.ActiveUIDocument) return;

            ICollection<Autodesk.Revit.DB.ElementId> selectedIds = UIApp.ActiveUIDocument.Selection.GetElementIds();

            // An empty selection is reported only if the previous one had elements, so a cleared
            // selection fires once, not on every idle tick.
            if (0 == selectedIds.Count)
            {
                // This condition avoids calling evenhandler after the selection is cleared already.
                if ((null != Selection) && (0 < Selection.Count))
                {
                    HandleSelectionChange(selectedIds);
                    return;
                }
            }
            else if (null == Selection)
            {
                // First non-empty selection after start: nothing has been stored yet, so it is
                // always reported.
                HandleSelectionChange(selectedIds);
                return;
            }
            else
            {
                // Comparing counts first also keeps SelectionHasChanged within the bounds of
                // m_lastSelIds.
                if (Selection.Count != selectedIds.Count)
                {
                    HandleSelectionChange(selectedIds);
                    return;
                }
                if (SelectionHasChanged(selectedIds))
                {
                    HandleSelectionChange(selectedIds);
                    return;
                }
            }
        }

        /// <summary>
        /// Compares ids position by position in enumeration order, so the same ids in a different
        /// order, e.g. [5,7] against a stored [7,5], count as a change.
        /// </summary>
        private bool SelectionHasChanged(ICollection<Autodesk.Revit.DB.ElementId> selectedIds)
        {
            int idx = 0;
            foreach (Autodesk.Revit.DB.ElementId openId in selectedIds)
            {
                if (m_lastSelIds[idx] != openId.IntegerValue)
                { return true; }
                idx++;
            }
            return false;
        }

        private void HandleSelectionChange(ICollection<Autodesk.Revit.DB.ElementId> selectedIds)
        {
            // New lists replace the old ones, so Selection and m_lastSelIds always describe the
            // same selection before the delegate is called.
            Selection = new List<Autodesk.Revit.DB.ElementId>();
            m_lastSelIds = new List<int>();
            foreach (Autodesk.Revit.DB.ElementId openId in selectedIds)
            {
                Selection.Add(openId);
                m_lastSelIds.Add(openId.IntegerValue);
            }
            OnSelectionChangedDelegate?.Invoke(this, new EventArgs());
        }
    }
}
