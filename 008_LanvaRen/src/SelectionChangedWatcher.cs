/*
 * Polls Revit's selection on each Idling event and calls OnSelectionChangedDelegate only when the
 * selected element ids differ from the last snapshot. addHandlerToIdleTask and
 * removeHandlerFromIdleTask attach and detach OnIdling. HandleSelectionChange refreshes Selection
 * and the parallel list m_lastSelIds before it invokes the delegate.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;
using System;
using System.Collections.Generic;

namespace LanvaRen
{   // Listing: How to register an event handler for selection changes

    public class SelectionChangedWatcher
    {
        /// <summary>
        /// Kept so that removal detaches this subscription; a second removal finds null and does
        /// nothing.
        /// </summary>
        private EventHandler<IdlingEventArgs> m_idleEventHandler;
        /// <summary>
        /// Integer values of the ids in Selection, in the same order; SelectionHasChanged compares
        /// against them by index.
        /// </summary>
        private List<Int32> m_lastSelIds;
        public delegate void OnSelectionChanged(object sender, EventArgs e);
        public OnSelectionChanged OnSelectionChangedDelegate { get; set; }
        public List<ElementId> Selection { get; set; }
        public UIApplication UIApp { get; set; }
        public SelectionChangedWatcher(UIControlledApplication a)
        {
        }

        public void addHandlerToIdleTask(UIControlledApplication a)
        {
            m_idleEventHandler = new EventHandler<IdlingEventArgs>(OnIdling);
            a.Idling += (m_idleEventHandler);
        }

        public void removeHandlerFromIdleTask(UIControlledApplication a)
        {
            if (!(m_idleEventHandler is null))
            {
                a.Idling -= (m_idleEventHandler);
                m_idleEventHandler = null;
            }
        }

        private void OnIdling(object sender, IdlingEventArgs e)
        {
            if (this.OnSelectionChangedDelegate is null) return;

            // The Idling sender is taken as the UIApplication and stored in UIApp on every tick.
            UIApp = sender as UIApplication;
            if (UIApp.ActiveUIDocument is null) return;

            ICollection<ElementId> selectedIds = UIApp.ActiveUIDocument.Selection.GetElementIds();

            // fire event if element becomes deselected
            if (selectedIds.Count == 0)
            {
                // This fires only if the previous snapshot was non-empty. Afterwards Selection is
                // an empty list, not null, so the next selection is caught by the count check.
                if (!(this.Selection is null) && this.Selection.Count > 0)
                {
                    HandleSelectionChange(selectedIds);
                }
                return;
            }

            // fire event if first element becomes selected
            if (this.Selection is null)
            {
                HandleSelectionChange(selectedIds);
                return;
            }

            // fire event if a different amount of elements is selected
            if (this.Selection.Count != selectedIds.Count)
            {
                HandleSelectionChange(selectedIds);
                return;
            }

            // fire event if the amount of selected elements is the same but 
            // the selection has changed => compare
            if (SelectionHasChanged(selectedIds))
            {
                HandleSelectionChange(selectedIds);
            }
        }

        /// <summary>
        /// Only called when the counts match, so index i stays inside m_lastSelIds. Order matters:
        /// a previous [5, 7] against a current [7, 5], or [5, 9], counts as changed at index 0 or
        /// index 1.
        /// </summary>
        private bool SelectionHasChanged(ICollection<ElementId> selectedIds)
        {
            var i = 0;
            foreach (var id in selectedIds)
            {
                if (m_lastSelIds[i] != id.IntegerValue)
                {
                    return true;
                }
                i++;
            }
            return false;
        }

        private void HandleSelectionChange(ICollection<ElementId> selectedIds)
        {
            // Fresh lists each time, so the snapshot does not depend on the collection Revit
            // returned.
            Selection = new List<ElementId>();
            m_lastSelIds = new List<Int32>();

            foreach (var id in selectedIds)
            {
                Selection.Add(id);
                m_lastSelIds.Add(id.IntegerValue);
            }
            OnSelectionChangedDelegate?.Invoke(this, new EventArgs());
        }
    }
}
