/*
 * A WPF dialog that edits the split settings held in the static Data class. Each of five groups
 * has an excess length, a minimum length and an active check box, and one check box sets
 * FromStartPoint. The constructor replaces the XAML captions with localized resource strings,
 * Loaded copies the current Data values into the controls, and the split button checks every box,
 * writes all values back to Data and closes with DialogResult true. If the dialog is closed any
 * other way, Data keeps its earlier values.
 */
using System;
using System.Windows;
using System.Diagnostics;

namespace SplitMEPElements
{
    /// <summary>
    /// Interaction logic for SplitElementsForm.xaml
    /// </summary>
    public partial class SplitElementsForm : Window
    {
        public SplitElementsForm()
        {
            // This must run before Localize, because it creates the named controls that Localize
            // writes to.
            InitializeComponent();
            Localize();
        }

        /// <summary>
        /// Resource strings are looked up in VelvaTro.Culture, or in the thread's current UI
        /// culture when that is null. Some strings are shared: MinimumLength and Active appear in
        /// every group, and PipeExcessLength and ChannelExcessLength each appear twice.
        /// </summary>
        internal void Localize()
        {
            // Assignments run in order, so a failing lookup leaves the earlier controls localized
            // and the later ones with their XAML text, and the dialog still opens.
            try
            {
                groupBox_Luft.Header = SplitMEPElements.Resources.VelvaTro.VentilationDuct;
                label_LuftKanalSlaenge.Content = SplitMEPElements.Resources.VelvaTro.ChannelExcessLength;
                label_LuftKanalMlaenge.Content = SplitMEPElements.Resources.VelvaTro.MinimumLength;
                m_checkBox_LuftKanal.Content = SplitMEPElements.Resources.VelvaTro.Active;
                label_LuftRohrSlaenge.Content = SplitMEPElements.Resources.VelvaTro.PipeExcessLength;
                label_LuftRohrMlaenge.Content = SplitMEPElements.Resources.VelvaTro.MinimumLength;
                m_checkBox_LuftRohr.Content = SplitMEPElements.Resources.VelvaTro.Active;

                groupBox_Wasser.Header = SplitMEPElements.Resources.VelvaTro.PipeSystems;
                label_WasserRohrSlaenge.Content = SplitMEPElements.Resources.VelvaTro.PipeExcessLength;
                label_WasserRohrMlaenge.Content = SplitMEPElements.Resources.VelvaTro.MinimumLength;
                m_checkBox_WasserRohr.Content = SplitMEPElements.Resources.VelvaTro.Active;

                groupBox_elektro.Header = SplitMEPElements.Resources.VelvaTro.ElectricChannel;
                label_KabelKanalSlaenge.Content = SplitMEPElements.Resources.VelvaTro.ChannelExcessLength;
                label_KabelKanalMlaenge.Content = SplitMEPElements.Resources.VelvaTro.MinimumLength;
                m_checkBox_KabelKanal.Content = SplitMEPElements.Resources.VelvaTro.Active;
                label_KabelDurchfSlaenge.Content = SplitMEPElements.Resources.VelvaTro.PipeExcessLength;
                label_KabelDurchfMlaenge.Content = SplitMEPElements.Resources.VelvaTro.MinimumLength;
                m_checkBox_KabelDurchf.Content = SplitMEPElements.Resources.VelvaTro.Active;

                m_checkBox_fromStartPoint.Content = SplitMEPElements.Resources.VelvaTro.FromStartingPoint;

                Button_SplitElements.Content = SplitMEPElements.Resources.VelvaTro.DivideElements;
            }
            catch (Exception ex)
            {
                // The failure is only written to the Trace listeners and flushed at once; nothing
                // is shown to the user.
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.StackTrace);
                Trace.Flush();
            }
        }


        /// <summary>
        /// double.ToString here and double.TryParse/Parse in the click handler both use the current
        /// culture, so the values round-trip. For example, 1.5 is shown as "1,5" under a German
        /// culture and is parsed back as 1.5.
        /// </summary>
        private void SplitElementsForm_Loaded(object sender, RoutedEventArgs e)
        {
            m_textBox_LuftKanalSlaenge.Text = SplitMEPElements.Data.LuftKanalSlaenge.ToString();
            m_textBox_LuftKanalMinLaenge.Text = SplitMEPElements.Data.LuftKanalSlaengeMin.ToString();
            m_checkBox_LuftKanal.IsChecked = SplitMEPElements.Data.LuftKanalActive;
            m_textBox_LuftRohrSlaenge.Text = SplitMEPElements.Data.LuftRohrSlaenge.ToString();
            m_textBox_LuftRohrMinLaenge.Text = SplitMEPElements.Data.LuftRohrSlaengeMin.ToString();
            m_checkBox_LuftRohr.IsChecked = SplitMEPElements.Data.LuftRohrActive;

            m_textBox_WasserRohrSlaenge.Text = SplitMEPElements.Data.WasserRohrSlaenge.ToString();
            m_textBox_WasserRohrMinLaenge.Text = SplitMEPElements.Data.WasserRohrSlaengeMin.ToString();
            m_checkBox_WasserRohr.IsChecked = SplitMEPElements.Data.WasserRohrActive;

            m_textBox_KabelKanalSlaenge.Text = SplitMEPElements.Data.KabelKanalSlaenge.ToString();
            m_textBox_KabelKanalMinLaenge.Text = SplitMEPElements.Data.KabelKanalSlaengeMin.ToString();
            m_checkBox_KabelKanal.IsChecked = SplitMEPElements.Data.KabelKanalActive;
            m_textBox_KabelDurchfSlaenge.Text = SplitMEPElements.Data.KabelDurchfSlaenge.ToString();
            m_textBox_KabelDurchfMinLaenge.Text = SplitMEPElements.Data.KabelDurchfSlaengeMin.ToString();
            m_checkBox_KabelDurchf.IsChecked = SplitMEPElements.Data.KabelDurchfActive;

            m_checkBox_fromStartPoint.IsChecked = SplitMEPElements.Data.FromStartPoint;
        }

        private void Button_SplitElements_Click(object sender, RoutedEventArgs e)
        {
            // An empty box means 0. Any other text that is not a number in the current culture
            // keeps the dialog open with that box focused, and nothing is stored in Data.
            double parsed;
            // All ten boxes are checked before anything is assigned, so a bad value in the last
            // box cannot leave Data half updated. If several boxes are bad, the first one in this
            // array order gets the focus.
            foreach (var box in new[] { m_textBox_LuftKanalSlaenge, m_textBox_LuftKanalMinLaenge, m_textBox_LuftRohrSlaenge, m_textBox_LuftRohrMinLaenge, m_textBox_WasserRohrSlaenge, m_textBox_WasserRohrMinLaenge, m_textBox_KabelKanalSlaenge, m_textBox_KabelKanalMinLaenge, m_textBox_KabelDurchfSlaenge, m_textBox_KabelDurchfMinLaenge })
            {
                if (box.Text != string.Empty && !double.TryParse(box.Text, out parsed))
                {
                    box.Focus();
                    box.SelectAll();
                    return;
                }
            }
            // double.Parse cannot fail here, because every non-empty text already passed TryParse
            // with the same culture and number styles.
            Data.LuftKanalSlaenge = m_textBox_LuftKanalSlaenge.Text == string.Empty ? 0 : double.Parse(m_textBox_LuftKanalSlaenge.Text);
            Data.LuftKanalSlaengeMin = m_textBox_LuftKanalMinLaenge.Text == string.Empty ? 0 : double.Parse(m_textBox_LuftKanalMinLaenge.Text);
            // The check box state is copied as a plain bool.
            Data.LuftKanalActive = m_checkBox_LuftKanal.IsChecked.Value;

            Data.LuftRohrSlaenge = m_textBox_LuftRohrSlaenge.Text == string.Empty ? 0 : double.Parse(m_textBox_LuftRohrSlaenge.Text);
            Data.LuftRohrSlaengeMin = m_textBox_LuftRohrMinLaenge.Text == string.Empty ? 0 : double.Parse(m_textBox_LuftRohrMinLaenge.Text);
            Data.LuftRohrActive = m_checkBox_LuftRohr.IsChecked.Value;

            Data.WasserRohrSlaenge = m_textBox_WasserRohrSlaenge.Text == string.Empty ? 0 : double.Parse(m_textBox_WasserRohrSlaenge.Text);
            Data.WasserRohrSlaengeMin = m_textBox_WasserRohrMinLaenge.Text == string.Empty ? 0 : double.Parse(m_textBox_WasserRohrMinLaenge.Text);
            Data.WasserRohrActive = m_checkBox_WasserRohr.IsChecked.Value;

            Data.KabelKanalSlaenge = m_textBox_KabelKanalSlaenge.Text == string.Empty ? 0 : double.Parse(m_textBox_KabelKanalSlaenge.Text);
            Data.KabelKanalSlaengeMin = m_textBox_KabelKanalMinLaenge.Text == string.Empty ? 0 : double.Parse(m_textBox_KabelKanalMinLaenge.Text);
            Data.KabelKanalActive = m_checkBox_KabelKanal.IsChecked.Value;

            Data.KabelDurchfSlaenge = m_textBox_KabelDurchfSlaenge.Text == string.Empty ? 0 : double.Parse(m_textBox_KabelDurchfSlaenge.Text);
            Data.KabelDurchfSlaengeMin = m_textBox_KabelDurchfMinLaenge.Text == string.Empty ? 0 : double.Parse(m_textBox_KabelDurchfMinLaenge.Text);
            Data.KabelDurchfActive = m_checkBox_KabelDurchf.IsChecked.Value;

            // FromStartPoint has no group of its own and is stored after the five groups.
            Data.FromStartPoint = m_checkBox_fromStartPoint.IsChecked.Value;


            // Setting DialogResult requires that the window was opened with ShowDialog, because on
            // a modeless window it throws InvalidOperationException. It also makes ShowDialog
            // return true, which tells the caller that Data now holds the new values.
            DialogResult = true;
            Close();
        }
    }

}
