using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;
using System;
using System.Collections.Generic;
using System.Linq;

namespace OpeningsTransfer
{
    /// <summary>
    /// Watches the active document's selection from the Idling event and invokes
    /// OnSelectionChangedDelegate only when the selected ids differ from the last ones stored.
    /// </summary>
    public class SelectionChangedWatcher
    {
        public delegate void OnSelectionChanged(object sender, EventArgs e);
        public OnSelectionChanged OnSelectionChangedDelegate { get; set; }
        /// <summary>
        /// Our event handler that will call the OnSelectionChanged delegate when the selection has changed and 
        /// Revit is in an Idle state
        /// </summary>
        private EventHandler<IdlingEventArgs> m_idleEventHandler;
        public List<ElementId> Selection { get; set; }
        public UIApplication UIApp { get; set; }
        private List<int> m_lastSelIds;

        /// <summary>
        /// Our Constructor
        /// </summary>
        /// <param name="a"></param>
        public SelectionChangedWatcher(UIControlledApplication a)
        {

        }

        /// <summary>
        /// Handler to add into Revit Idle task to check for Document changes
        /// </summary>
        /// <param name="a"></param>
        public void addHandlerToIdleTask(UIControlledApplication a)
        {
            // The handler instance is kept in a field so removeHandlerFromIdleTask can unsubscribe
            // this same delegate.
            m_idleEventHandler = new EventHandler<IdlingEventArgs>(OnIdling);
            a.Idling += m_idleEventHandler;
        }
        /// <summary>
        /// Handler to remove from Event task to not leak any reference
        /// </summary>
        /// <param name="a"></param>
        public void removeHandlerFromIdleTask(UIControlledApplication a)
        {
            // Calling this twice, or before addHandlerToIdleTask, does nothing.
            if (m_idleEventHandler != null)
            {
                a.Idling -= m_idleEventHandler;
                m_idleEventHandler = null;
            }
        }
        /// <summary>
        /// Event Handler to check for Revit Db changes, when an idle event is fired
        /// We check if the Selection Chages since the previous selection, since the only changes in Revit DB
        /// 
        /// Selection (That's all we need for this specific add-on)
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnIdling(object sender, IdlingEventArgs e)
        {
            // With no subscriber the selection is not read, so Selection keeps its old value until
            // a delegate is set.
            if (OnSelectionChangedDelegate == null)
                return;
            UIApp = sender as UIApplication;

            // No document is open, so there is no selection to compare.
            if (null == UIApp.ActiveUIDocument) return;

            // Check for current selection is different from the one obtained previously
            ICollection<ElementId> selectedIds = UIApp.ActiveUIDocument.Selection.GetElementIds();


            // An empty selection is reported only when the stored one had items, so two empty
            // reads in a row, or an empty first read, raise nothing.
            if (selectedIds.Count == 0)
            {
                if (Selection != null && 0 < Selection.Count)
                {
                    HandleSelectionChange(selectedIds);
                    return;
                }
            }
            else
            {
                // First time selection 
                if (Selection == null)
                {
                    HandleSelectionChange(selectedIds);
                    return;
                }

                // If new selection is different than the one obtained previously
                if (Selection.Count != selectedIds.Count)
                {
                    // Differing counts already prove a change, so SelectionHasChanged only runs on
                    // equal-sized lists and m_lastSelIds[counter] stays in range.
                    HandleSelectionChange(selectedIds);
                    return;
                }
                // Same size,but different Ids values
                if (SelectionHasChanged(selectedIds))
                {
                    HandleSelectionChange(selectedIds);
                    return;
                }
            }
        }
        /// <summary>
        /// Just Check for Selection changes only if Same size
        /// </summary>
        /// <param name="selectedIds"></param>
        /// <returns></returns>
        private bool SelectionHasChanged(ICollection<ElementId> selectedIds)
        {
            // Compares position by position in enumeration order. For example, stored [5, 9]
            // against current [5, 7] returns true at index 1.
            int counter = 0;
            foreach (ElementId id in selectedIds)
            {
                if (m_lastSelIds[counter] != id.IntegerValue)
                    return true;
                counter++;
            }
            return false;
        }
        /// <summary>
        /// Convert Selection ElementIds to list to store it
        /// and we pass the new selection to the delegate to invoke the objects created in the user control add-on
        /// </summary>
        /// <param name="selectedIds"></param>
        private void HandleSelectionChange(ICollection<ElementId> selectedIds)
        {
            // New lists replace the stored ones before the delegate runs, so the callback already
            // sees the new Selection.
            Selection = new List<ElementId>();
            m_lastSelIds = new List<int>();
            foreach (ElementId id in selectedIds)
            {
                Selection.Add(id);
                m_lastSelIds.Add(id.IntegerValue);
            }
            OnSelectionChangedDelegate?.Invoke(this, new EventArgs());
        }
    }
}
