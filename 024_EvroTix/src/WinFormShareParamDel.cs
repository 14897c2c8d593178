/*
 * Shows the parameter definitions bound in a document's ParameterBindings as a checked list sorted
 * by name, with their count below it. All and None tick or clear every entry. Delete takes the
 * ticked definitions and asks for a Yes in a task dialog. It then removes their bindings in one
 * transaction, reports the outcome and refills the list from the document. The list items are the
 * Definition objects themselves, displayed by Name, so the delete step reads them straight back
 * from CheckedItems.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace EvroTix
{
  /// <summary>
  /// Lists the project parameters of a document and deletes the checked ones after a confirmation.
  /// </summary>
  public class WinFormShareParamDel : System.Windows.Forms.Form
  {
    private readonly Document m_doc;
    /// <summary>
    /// CheckOnClick ticks an item with one click; DisplayMember shows each Definition by its Name.
    /// </summary>
    private readonly CheckedListBox m_listParameters = new CheckedListBox { Name = "listParameters", Dock = DockStyle.Fill, CheckOnClick = true, DisplayMember = "Name" };
    private readonly Label m_labelCount = new Label { Name = "labelCount", Dock = DockStyle.Bottom, Height = 20 };

    public WinFormShareParamDel(Document doc)
    {
      m_doc = doc;
      Text = Resources.VelvaTro.FormWindowTitle;
      Width = 420;
      Height = 460;
      StartPosition = FormStartPosition.CenterScreen;

      // RightToLeft places the first button added at the right edge, so the row reads All, None,
      // Delete, Close.
      FlowLayoutPanel buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, Height = 36, FlowDirection = FlowDirection.RightToLeft };
      buttons.Controls.Add(NewButton("btnClose", Resources.VelvaTro.btnClose, (s, e) => Close()));
      buttons.Controls.Add(NewButton("btnDelete", Resources.VelvaTro.btnDelete, (s, e) => DeleteCheckedParameters()));
      buttons.Controls.Add(NewButton("btnNone", Resources.VelvaTro.btnNone, (s, e) => CheckAll(false)));
      buttons.Controls.Add(NewButton("btnAll", Resources.VelvaTro.btnAll, (s, e) => CheckAll(true)));

      // The filled list is added first so it is docked last and gets only the space the title,
      // count and button bars leave; the buttons, added last, sit below the count.
      Controls.Add(m_listParameters);
      Controls.Add(new Label { Text = Resources.VelvaTro.LabelAvailableItems, Dock = DockStyle.Top, Height = 20 });
      Controls.Add(m_labelCount);
      Controls.Add(buttons);

      FillList();
    }

    private static Button NewButton(string name, string text, EventHandler click)
    {
      Button button = new Button { Name = name, Text = text, Width = 85 };
      button.Click += click;
      return button;
    }

    /// <summary>
    /// The list holds the definitions bound in the project, sorted by name.
    /// </summary>
    private void FillList()
    {
      List<Definition> definitions = new List<Definition>();
      DefinitionBindingMapIterator iterator = m_doc.ParameterBindings.ForwardIterator();
      while (iterator.MoveNext())
      {
        definitions.Add(iterator.Key);
      }

      // Clearing first keeps a refill after deleting from listing entries twice.
      m_listParameters.Items.Clear();
      m_listParameters.Items.AddRange(definitions.OrderBy(d => d.Name).ToArray());
      m_labelCount.Text = Resources.VelvaTro.LabelCount + m_listParameters.Items.Count;
    }

    private void CheckAll(bool check)
    {
      for (int i = 0; i < m_listParameters.Items.Count; i++)
      {
        m_listParameters.SetItemChecked(i, check);
      }
    }

    /// <summary>
    /// Nothing happens without a checked parameter or when the user does not confirm. All
    /// removals share one transaction.
    /// </summary>
    private void DeleteCheckedParameters()
    {
      // Copied to a list before the transaction, because the refill at the end replaces the items.
      List<Definition> chosen = m_listParameters.CheckedItems.Cast<Definition>().ToList();
      if (chosen.Count == 0)
        return;

      // Any answer but Yes, including closing the dialog, leaves the bindings untouched.
      if (TaskDialog.Show(Resources.VelvaTro.TskTitleDelete, Resources.VelvaTro.TskContentDelete + "\n" + Resources.VelvaTro.DeleteParametersConfirm,
                          TaskDialogCommonButtons.Yes | TaskDialogCommonButtons.No) != TaskDialogResult.Yes)
        return;

      try
      {
        int removed = 0;
        using (Transaction t = new Transaction(m_doc, Resources.VelvaTro.DeletingProjectParams))
        {
          t.Start();
          foreach (Definition definition in chosen)
          {
            // Remove reports whether a binding went away; only those count toward the success
            // message.
            if (m_doc.ParameterBindings.Remove(definition))
              removed++;
          }
          t.Commit();
        }

        if (removed > 0)
          TaskDialog.Show(Resources.VelvaTro.TskTitleallDeleted, Resources.VelvaTro.TskContentAllDeleted);
        else
          TaskDialog.Show(Resources.VelvaTro.TskTitleDelete, Resources.VelvaTro.TskContentNoneDeleted);
      }
      catch (Exception ex)
      {
        Trace.WriteLine(ex.Message);
        Trace.WriteLine(ex.StackTrace);
        Trace.Flush();
        TaskDialog.Show(Resources.VelvaTro.TskTitleError, Resources.VelvaTro.TskContentError);
      }

      // Reached after success or error, so the list and count show what the document holds now,
      // with no ticks left.
      FillList();
    }
  }
}
