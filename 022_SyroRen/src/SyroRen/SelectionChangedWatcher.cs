/*
 * Polls the active Revit selection on each Idling event and calls OnSelectionChangedDelegate when
 * it differs from the last one seen. addHandlerToIdleTask subscribes and removeHandlerFromIdleTask
 * unsubscribes, and nothing is checked while the delegate is null. Selection and m_lastSelIds are
 * replaced together on each change.
 */
using System;
using System.Collections.Generic;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;

namespace SyroRen
{
    public class SelectionChangedWatcher
    {
        public delegate void OnSelectionChanged(object sender,EventArgs e);
        private EventHandler<IdlingEventArgs> m_idleEventHandler = null;
        public List<ElementId> Selection { get; set; }
        public UIApplication UIApp { get; set; } 
        public OnSelectionChanged OnSelectionChangedDelegate { get; set; }



        /// <summary>
        /// The constructor ignores its argument.
        /// </summary>
        public SelectionChangedWatcher(UIControlledApplication application)
        {
        }
        /// <summary>
        /// Integer ids of the last selection, in the same order as Selection.
        /// </summary>
        private List<int> m_lastSelIds = null;
        public void addHandlerToIdleTask(UIControlledApplication application)
        {
            m_idleEventHandler = new EventHandler<IdlingEventArgs>(OnIdling);
            application.Idling += m_idleEventHandler;
        }


        public void removeHandlerFromIdleTask(UIControlledApplication application)
        {
            // Removes the same stored delegate instance; calling again without a new add does
            // nothing.
            if (m_idleEventHandler != null)
            {
                application.Idling -= m_idleEventHandler;
                m_idleEventHandler = null;
            }

        }


        private void OnIdling(object sender, IdlingEventArgs e)
        {
            if (OnSelectionChangedDelegate == null)
                return;

            UIApplication ui_application = sender as UIApplication;
            this.UIApp = ui_application;

            if (ui_application.ActiveUIDocument == null)
                return;


            ICollection<ElementId> selected_element_ids = ui_application.ActiveUIDocument.Selection.GetElementIds();

            // An empty selection fires only if a non-empty one was recorded, so idle passes with
            // nothing selected stay silent.
            if (selected_element_ids.Count == 0)
            {
                if (this.Selection != null && 0 < this.Selection.Count)
                {
                    HandleSelectionChange(selected_element_ids);
                }
            }
            else
            {
                // Counts are compared before SelectionHasChanged, which indexes m_lastSelIds by
                // position and needs equal lengths.
                if (this.Selection == null)
                {
                    HandleSelectionChange(selected_element_ids);
                }
                else if (this.Selection.Count != selected_element_ids.Count)
                    HandleSelectionChange(selected_element_ids);
                else if (SelectionHasChanged(selected_element_ids))
                    HandleSelectionChange(selected_element_ids);
            }

        }

        private bool SelectionHasChanged(ICollection<ElementId> selectedIds)
        {
            int i = 0;
            foreach (ElementId element_id in selectedIds)
            {
                // The same ids in another order count as a change.
                if (this.m_lastSelIds[i] != element_id.IntegerValue)
                    return true;
                i++;
            }
            return false;
        }


        private void HandleSelectionChange(ICollection<ElementId> selectedIds)
        {
            this.Selection = new List<ElementId>();
            this.m_lastSelIds = new List<int>();
            foreach (ElementId element_id in selectedIds)
            {
                this.Selection.Add(element_id);
                m_lastSelIds.Add(element_id.IntegerValue);
            }

            // Selection and m_lastSelIds are updated before the callback, so it reads the new
            // selection.
            this.OnSelectionChangedDelegate?.Invoke(this, new System.EventArgs());
        }
    }
}
