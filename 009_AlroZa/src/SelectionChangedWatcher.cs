using System;
using System.Collections.Generic;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;

namespace AlroZa
{
  /// <summary>
  /// Detects selection changes by polling on Revit's Idling event, because the API used here raises
  /// no selection-changed event.
  /// </summary>
  public class SelectionChangedWatcher
  {
    public delegate void OnSelectionChanged(object sender, EventArgs e);

    public OnSelectionChanged OnSelectionChangedDelegate { get; set; }

    //Selection-Liste id's
    public List<ElementId> Selection { get; set; }
    public UIApplication UIApp { get; set; }

    EventHandler<IdlingEventArgs> m_idleEventHandler;

    //Eine Liste der zuletzt ausgewählten Element-IDs
    List<int> m_lastSelIds;

    /// <summary>
    /// Ein rudimentärer SelectionChangedEvent, 
    /// von nutzen, wenn die Zwischenspeicherung der Auswahl noch direkter erfolgen soll, 
    /// als via ExternalEvent möglich
    /// </summary>
    public SelectionChangedWatcher(UIControlledApplication uiapp)
    {    
    }

    /// <summary>
    /// Calling this twice subscribes a second handler and overwrites the stored reference, so only
    /// the last one can be removed.
    /// </summary>
    public void addHandlerToIdleTask(UIControlledApplication uiapp)
    {
      this.m_idleEventHandler =
          new EventHandler<IdlingEventArgs>(this.OnIdling);
      uiapp.Idling += this.m_idleEventHandler;
    }

    public void removeHandlerFromIdleTask(UIControlledApplication uiapp)
    {
      if (this.m_idleEventHandler != null)
      {
        uiapp.Idling -= this.m_idleEventHandler;

        this.m_idleEventHandler = null;
      }
    }

    private void OnIdling(object sender, IdlingEventArgs e)
    {
      //wenn der Event nicht beobachtet wird, brauch auch nichts getan werden
      if (this.OnSelectionChangedDelegate == null) return;

      //Die Infos holen, um an die benötigten Strukturen zu kommen
      UIApp = sender as UIApplication;
      // No active document, such as when every view is closed, means there is nothing to compare.
      if (UIApp.ActiveUIDocument == null) return;
      //Die Selektion
      ICollection<ElementId> selIds = UIApp.ActiveUIDocument.Selection.GetElementIds();
      // An empty selection only counts as a change if the cached selection was not empty, so
      // repeated idle ticks with nothing selected raise nothing.
      if (selIds.Count == 0) //keine selektiertes Element, da bleibt nurn Event, wenn kurz vorher was da war
      {
        if (Selection != null && 0 < Selection.Count)
        {
          HandleSelectionChange(selIds);
        }
        return;
      }

      // Selection is null before the first change or after a reset, so any non-empty selection is
      // reported.
      if (Selection == null) //die Trigger-Klasse hat noch keine Informationslieferanten, entweder initial oder nach Zurücksetzen.
      {
        HandleSelectionChange(selIds);
      }
      else if (Selection.Count != selIds.Count) //keine erneute Typüberprüfung, nur ob das wievielte Element markiert ist.
      {
        HandleSelectionChange(selIds);
      }
      else
      {
        // Equal counts still need an element-by-element comparison.
        if (SelectionHasChanged(selIds))
        {
          HandleSelectionChange(selIds);
        }
      }
    }

    /// <summary>
    /// private Methode, die überprüft ob die aktuell übergebenen SelId's denen in der Cache-Liste entsprechen
    /// </summary>
    /// <param name="selectedIds"></param>
    /// <returns></returns>
    private bool SelectionHasChanged(ICollection<ElementId> selectedIds)
    {
      // Relies on equal counts, which the caller checks, and on GetElementIds returning a stable
      // order; a reordered but equal set counts as a change.
      int i = 0;
      foreach (ElementId eId in selectedIds)
      {
        if (m_lastSelIds[i] != eId.IntegerValue)
        {
          return true;
        }
        i++;
      }
      return false;
    }

    private void HandleSelectionChange(ICollection<ElementId> selectedIds)
    {
      // Fresh lists each time, so callers holding the old Selection list keep their own copy.
      Selection = new List<ElementId>();
      m_lastSelIds = new List<int>();
      foreach (ElementId eId in selectedIds)
      {
        Selection.Add(eId);
        m_lastSelIds.Add(eId.IntegerValue);
      }

      if (null != OnSelectionChangedDelegate)
      {
        OnSelectionChangedDelegate(this, new EventArgs());
      }
    }
  }
}
