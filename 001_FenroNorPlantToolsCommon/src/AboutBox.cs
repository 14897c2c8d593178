using System;
using System.Drawing;
using System.Windows.Forms;
using FenroNor.PlantToolsCommon.Resources;

namespace FenroNor.PlantToolsCommon
{
    public partial class AboutBox : Form
    {
        public AboutBox(string title, string product, string version, string serialNumber, string description)
            : this(title, product, version, serialNumber, description, null, null, null, null) { }

        public AboutBox(string title, string product, string version, string serialNumber, string description,
            string expirationDate, string rentalPeriod)
            : this(title, product, version, serialNumber, description, expirationDate, rentalPeriod, null, null) { }


        public AboutBox(string title, string product, string version, string serialNumber, string description,
            string expirationDate, string rentalPeriod, string borrowPeriod, string supportedVersions = null)
        {
            InitializeComponent();

            m_logoPicBox.Image = Resources.PlantToolsCommon.RaldeRio_Logo;

            m_serialNumberLbl.AutoSize = true;
            Text = title;

            m_productNameLbl.Text = product;
            // The resource string is used as a format pattern with the version as argument {0}, so
            // the version only appears if that pattern holds the placeholder.
            m_versionLbl.Text = string.Format(Resources.PlantToolsCommon.Version, version);
            m_copyrightLbl.Text = Resources.PlantToolsCommon.Copyright;
            // Assigning the text raises TextChanged, which InitializeComponent has already wired,
            // so the box is resized to the serial number's lines right here; an empty or null
            // serial hides the box instead.
            if (!string.IsNullOrEmpty(serialNumber))
                m_serialNumberLbl.Text = serialNumber;
            else
                m_serialNumberLbl.Visible = false;
            m_descriptionTxtBox.Text = description;
            if (!string.IsNullOrEmpty(expirationDate))
                m_expirationDateLbl.Text = expirationDate;
            else
                m_expirationDateLbl.Visible = false;
            if (!string.IsNullOrEmpty(rentalPeriod))
                m_rentalPeriodLbl.Text = rentalPeriod;
            else
                m_rentalPeriodLbl.Visible = false;
            if (!string.IsNullOrEmpty(borrowPeriod))
                m_borrowedPeriodLbl.Text = borrowPeriod;
            else
                m_borrowedPeriodLbl.Visible = false;
            if (!string.IsNullOrEmpty(supportedVersions))
                _supportedVersionsLbl.Text = supportedVersions;
            else
                _supportedVersionsLbl.Visible = false;
        }

        private void OnSerialNumberLbl_TextChanged(object sender, EventArgs e)
        {
            // GetLineFromCharIndex at the end of the text gives the zero-based index of the last
            // line, so adding one yields the line count.
            int line = m_serialNumberLbl.GetLineFromCharIndex(m_serialNumberLbl.TextLength) + 1;
            int margin = m_serialNumberLbl.Height - m_serialNumberLbl.ClientSize.Height;
            // Height is the font height per line plus 3 pixels plus the non-client margin; for
            // example a 13-pixel font, two lines and zero margin give 13 * 2 + 3 + 0 = 29.
            m_serialNumberLbl.Height = m_serialNumberLbl.Font.Height * line + 3 + margin;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
