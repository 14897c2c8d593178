using System;
using System.IO;
using System.Windows.Forms;
using Autodesk.Revit.DB;

namespace TorraRia
{
    /// <summary>
    /// Loads the families (*.rfa) of the family folder that LoadFamilies reads from the registry
    /// ("fromPath", else the add-in folder), subfolders included, into the document as the dialog
    /// opens, one transaction for all; it lists each family loaded and shows the progress. Families
    /// that the document holds already are passed over.
    /// </summary>
    public class DialogShowStatus : Form
    {
        private readonly Document m_doc;
        internal readonly ProgressBar ProgressBar = new ProgressBar { Name = "ProgressBar", Dock = DockStyle.Top };
        internal readonly Label TextBox_InfoText = new Label { Name = "TextBox_InfoText", Dock = DockStyle.Top, AutoSize = true };
        internal readonly TextBox TextBox_logData = new TextBox { Name = "TextBox_logData", Dock = DockStyle.Fill, Multiline = true, ReadOnly = true, ScrollBars = ScrollBars.Vertical };
        private readonly Button m_button_close = new Button { Name = "m_button_close", Dock = DockStyle.Bottom };

        public DialogShowStatus(Document doc)
        {
            m_doc = doc;
            Text = Properties.Settings.Default.RibbonTabName_1 + " - " + LoadFamilies.m_family_folder;
            Width = 480;
            Height = 360;
            m_button_close.Text = Resources.VelvaTro.Close;
            m_button_close.Click += (s, e) => Close();
            Controls.Add(TextBox_logData);
            Controls.Add(TextBox_InfoText);
            Controls.Add(ProgressBar);
            Controls.Add(m_button_close);
            Shown += (s, e) => LoadAll();
        }

        /// <summary>
        /// Loads the folder's families; returns how many were loaded.
        /// </summary>
        internal int LoadAll()
        {
            string folder = LoadFamilies.m_family_folder;
            string[] files = Directory.Exists(folder) ? Directory.GetFiles(folder, "*.rfa", SearchOption.AllDirectories) : new string[0];
            ProgressBar.Maximum = files.Length;
            int loaded = 0;
            using (Transaction t = new Transaction(m_doc, "LoadFamilies"))
            {
                t.Start();
                for (int i = 0; i < files.Length; i++)
                {
                    Family family;
                    if (m_doc.LoadFamily(files[i], out family))
                    {
                        loaded++;
                        TextBox_logData.AppendText(family.Name + Environment.NewLine);
                    }
                    ProgressBar.Value = i + 1;
                    TextBox_InfoText.Text = string.Format(Resources.VelvaTro.MsgUpdate, i + 1, files.Length);
                    Refresh();
                }
                t.Commit();
            }
            return loaded;
        }
    }
}
