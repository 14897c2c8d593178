/*
 * Implements a Windows Forms calculator that relates a duct's air flow, air speed and
 * cross-section area to its rectangular width and height or its round diameter. The radBHD and
 * radVLS radio buttons switch between two modes by enabling either btnBH or btnVL, and the
 * checkbox and radio handlers test which of those two buttons is enabled to decide which text
 * boxes are editable. btnBH_Click turns flow in m³/h and speed in m/s into an area with
 * AreaRechner and then into sizes in millimetres with LaenBrei. btnVL_Click turns entered sizes
 * into an area and then, through VolstromRechner, derives speed or flow depending on radVL. Many
 * handlers assign Checked on other controls, which fires further handlers, so the order of
 * assignments inside them matters.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Globalization;
using Transitions.Resources;

namespace Transitions
{
	using VelvaTro = Transitions.Resources.VelvaTro;
	/// <summary>
	/// Description of UI.
	/// </summary>
	public class Schieber : System.Windows.Forms.Form
	{
		#region WindowsDesignerStuff
		/// <summary>
		/// Designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components;

		/// <summary>
		/// Groupbox for technical data input.
		/// </summary>
		private System.Windows.Forms.GroupBox grBoxTech;

		/// <summary>
		/// Background worker.
		/// </summary>
		private System.ComponentModel.BackgroundWorker backgroundWorker1;

		/// <summary>
		/// Groupbox for dimensions input.
		/// </summary>
		private System.Windows.Forms.GroupBox grBoxDi;

		/// <summary>
		/// Textfield to input diameter value.
		/// </summary>
		private System.Windows.Forms.TextBox boxDurchmesser;

		/// <summary>
		/// Textfield to input length value.
		/// </summary>
		private System.Windows.Forms.TextBox boxLaenge;

		/// <summary>
		/// Textfield to input width value.
		/// </summary>
		private System.Windows.Forms.TextBox boxBreite;

		/// <summary>
		/// Checkbox to check diameter value.
		/// </summary>
		private System.Windows.Forms.CheckBox Durchmesser;

		/// <summary>
		/// Checkbox to check length value.
		/// </summary>
		private System.Windows.Forms.CheckBox Laenge;

		/// <summary>
		/// Checkbox to check width value.
		/// </summary>
		private System.Windows.Forms.CheckBox Breite;

		/// <summary>
		/// Button to close the window.
		/// </summary>
		private System.Windows.Forms.Button button1;

		/// <summary>
		/// Button to calculate: Volumenstomrate & diameter or
		/// Volumenstrom & speed.
		/// </summary>
		private System.Windows.Forms.Button btnVL;

		/// <summary>
		/// Button to calculate the area.
		/// </summary>
		private System.Windows.Forms.Button btnBH;

		/// <summary>
		/// Caption for boxFlaeche; its text comes from VelvaTro.LabelArea in SetControlsTexts.
		/// </summary>
		private System.Windows.Forms.Label lblArea;

		/// <summary>
		/// Textfield which shows the current area.
		/// </summary>
		private System.Windows.Forms.TextBox boxFlaeche;

		/// <summary>
		/// Label "Speed".
		/// </summary>
		private System.Windows.Forms.Label lblSpee;

		/// <summary>
		/// Label "Volumenstrom [L/s]".
		/// </summary>
		private System.Windows.Forms.Label lblVL2;

		/// <summary>
		/// Label "Volumenstrom [m3/h]".
		/// </summary>
		private System.Windows.Forms.Label lblVL;

		/// <summary>
		/// Textfield to input velocity value.
		/// </summary>
		private System.Windows.Forms.TextBox boxVL;

		/// <summary>
		/// Textfield to input speed value.
		/// </summary>
		private System.Windows.Forms.TextBox boxSpeed;

		/// <summary>
		/// Textfield which shows the current velocity in L/s.
		/// </summary>
		private System.Windows.Forms.TextBox boxVLL;

		/// <summary>
		/// Button to clear all Fields.
		/// </summary>
		private System.Windows.Forms.Button btnClear;

		/// <summary>
		/// Radiobutton in case that you input speed value.
		/// </summary>
		private System.Windows.Forms.RadioButton radgesch;

		/// <summary>
		/// Radiobutton in case that you input velocity value.
		/// </summary>
		private System.Windows.Forms.RadioButton radVL;

		/// <summary>
		/// Radiobutton in case that you want a Rectangular/Round door calculation.
		/// </summary>
		private System.Windows.Forms.RadioButton radBHD;

		/// <summary>
		/// Radiobutton in case that you want calculate area with velocity and speed.
		/// </summary>
		private System.Windows.Forms.RadioButton radVLS;

		/// <summary>
		/// Initialize the WindowsDesiner stuff.
		/// </summary>
		public Schieber()
		{
			// The designer sets the starting state: radBHD checked, btnBH enabled, btnVL disabled,
			// radVL checked but hidden along with radgesch, and the width, height and diameter
			// boxes read-only. Checked is assigned there before the CheckedChanged handlers are
			// attached, so none of them runs for these initial values.
			InitializeComponent();
			// Must follow InitializeComponent, because it writes the VelvaTro resource strings
			// into controls that InitializeComponent creates, replacing the German captions set
			// there.
			SetControlsTexts();
		}
	

////////////////////////////////////////////////////////////////////////////////////////////////
		///<summary>
		///Checkboxen für die Lüftungsschieber 
		/// </summary>
////////////////////////////////////////////////////////////////////////////////////////////////
		void Breite_CheckedChanged(object sender, EventArgs e)
		{
		    // btnBH.Enabled and btnVL.Enabled act as the mode flag. radBHD_CheckedChanged enables
		    // one and disables the other, so this handler takes the branch of the current mode.
		    if (btnBH.Enabled == true)
		    {
		        Laenge.Enabled = true;
		        Breite.Enabled = true;

		        // Defaults for dimension mode: height is locked and width is editable. The
		        // branches below then narrow this according to which checkboxes are ticked.
		        boxLaenge.ReadOnly = true;
		        boxBreite.ReadOnly = false;


		        // With neither side ticked, both boxes stay locked and btnBH_Click computes a
		        // square. Ticking width disables the height checkbox, so in this mode the user can
		        // tick at most one of the two.
		        if (Breite.Checked == false && Laenge.Checked == false)
		        {
		        	// Boxenabfrage
		            boxLaenge.ReadOnly = true;
		            boxBreite.ReadOnly = true;
		        }
		        else if (Breite.Checked == true)
		        {
		        	// Boxenabfrage
		            Durchmesser.Enabled = false;
		            boxDurchmesser.ReadOnly = true;
		            Laenge.Enabled = false;
		            boxLaenge.ReadOnly = true;
		        }
		        else if (Breite.Checked == false)
		        {
		        	// Boxenabfrage
		            Durchmesser.Enabled = false;
		            // Reached only when width is unticked and height is still ticked, because the
		            // both-unticked case is taken above. The height checkbox and box are made
		            // usable again.
		            boxDurchmesser.ReadOnly = true;
		            Laenge.Enabled = true;
		            boxLaenge.ReadOnly = false;
		        }
		    }
		    else if (btnVL.Enabled == true)
		    {
			    // In flow mode the width and height checkboxes mirror the opposite of the diameter
			    // checkbox. Assigning Checked raises CheckedChanged again only when the value
			    // changes, so the nested calls stop once both boxes already match.
			    if (Durchmesser.Checked == true)
			    {
			        Breite.Checked = false;
			        Laenge.Checked = false;
			        boxBreite.ReadOnly = true;
			        boxLaenge.ReadOnly = true;
			        Durchmesser.Enabled = true;
			        boxDurchmesser.ReadOnly = false;
			    }
			    else if (Durchmesser.Checked == false)
			    {
			        Breite.Checked = true;
			        Laenge.Checked = true;
			        boxBreite.ReadOnly = false;
			        boxLaenge.ReadOnly = false;
			        Durchmesser.Enabled = true;
			        boxDurchmesser.ReadOnly = true;
			    }
			}
		}

		///<summary>
		///Checkboxen für die Lüftungsschieber 
		/// </summary>
		//
		void Laenge_CheckedChanged(object sender, EventArgs e)
		{
		    // Same mode test as Breite_CheckedChanged. In dimension mode, ticking height locks the
		    // width checkbox and box, the mirror image of what the width handler does.
		    if (btnBH.Enabled == true)
		    {
		        Laenge.Enabled = true;
		        Breite.Enabled = true;
		        #region Laenge.Checked
		        if (Breite.Checked == false && Laenge.Checked == false)
		        {
		        	// Boxenabfrage
		            boxLaenge.ReadOnly = true;
		            boxBreite.ReadOnly = true;
		        }
		        else if (Laenge.Checked == true && Breite.Checked == false)
		        {
		        	// Boxenabfrage
		            Durchmesser.Enabled = false;
		            boxDurchmesser.ReadOnly = true;
		            boxLaenge.ReadOnly = false;
		            boxBreite.ReadOnly = true;
		            // Disabling the width checkbox keeps width and height from both being ticked,
		            // so btnBH_Click sees at most one fixed side.
		            Breite.Enabled = false;
		        }
		        else if (Laenge.Checked == false && Breite.Checked == true)
		        {
		        	// Boxenabfrage
		            Durchmesser.Enabled = false;
		            boxDurchmesser.ReadOnly = true;
		            boxBreite.ReadOnly = false;
		            boxLaenge.ReadOnly = true;
		            // Width stays the editable fixed side, and the height checkbox is locked so it
		            // cannot be ticked alongside it.
		            Laenge.Enabled = false;
		            Breite.Enabled = true;
		        }
		        #endregion
		    }
		    else if (btnVL.Enabled == true)
		    {
		        #region Laenge.Checked
		        if (Durchmesser.Checked == true)
		        {
		            Breite.Checked = false;
		            Laenge.Checked = false;
		            boxBreite.ReadOnly = true;
		            boxLaenge.ReadOnly = true;
		            Durchmesser.Enabled = true;
		            boxDurchmesser.ReadOnly = false;
		        }
		        else if (Durchmesser.Checked == false)
		        {
		            Breite.Checked = true;
		            Laenge.Checked = true;
		            boxBreite.ReadOnly = false;
		            boxLaenge.ReadOnly = false;
		            Durchmesser.Enabled = true;
		            boxDurchmesser.ReadOnly = true;
		        }

		        // Unlike the width handler, this one also resyncs the flow and speed boxes with
		        // radVL, in the same way as radVL_CheckedChanged: the ticked quantity is the input
		        // and the other is computed.
		        if (radVL.Checked == true)
		        {
		            boxSpeed.ReadOnly = true;
		            boxVL.ReadOnly = false;
		        }
		        else if (radgesch.Checked == true)
		        {
		            boxSpeed.ReadOnly = false;
		            boxVL.ReadOnly = true;
		        }
		        #endregion
		    }
		}

		///<summary>
		///Checkboxen für die Lüftungsschieber 
		/// </summary>
		//
		void Durchmesser_CheckedChanged(object sender, EventArgs e)
		{
		    // In dimension mode radBHD_CheckedChanged disables this checkbox, so this branch runs
		    // when code assigns Durchmesser.Checked while btnBH is enabled. Both outcomes leave
		    // boxFlaeche read-only, because btnBH_Click writes the area itself.
		    if (btnBH.Enabled == true)
		    {
		        Breite.Enabled = true;
		        Laenge.Enabled = true;
		        boxLaenge.ReadOnly = false;
		        boxBreite.ReadOnly = false;
		        boxFlaeche.ReadOnly = false;

		        if (Durchmesser.Checked == true)
		        {
		            boxDurchmesser.ReadOnly = false;
		            Breite.Enabled = false;
		            Laenge.Enabled = false;
		            boxLaenge.ReadOnly = true;
		            boxBreite.ReadOnly = true;
		            boxFlaeche.ReadOnly = true;
		        }
		        else if (Durchmesser.Checked == false)
		        {
		            boxDurchmesser.ReadOnly = false;
		            Breite.Enabled = true;
		            Laenge.Enabled = true;
		            boxLaenge.ReadOnly = false;
		            boxBreite.ReadOnly = false;
		            boxFlaeche.ReadOnly = true;
		        }
		    }
		    else if (btnVL.Enabled == true)
		    {
		        Durchmesser.Enabled = true;

		        // Ticking diameter in flow mode makes the diameter the only editable dimension.
		        // Width and height are cleared and locked, so btnVL_Click takes its round-duct
		        // branch.
		        if (Durchmesser.Checked == true)
		        {
		            boxDurchmesser.ReadOnly = false;
		            Breite.Enabled = false;
		            Laenge.Enabled = false;
		            Breite.Checked = false;
		            Laenge.Checked = false;
		            boxLaenge.ReadOnly = true;
		            boxBreite.ReadOnly = true;
		        }
		        else if (Durchmesser.Checked == false)
		        {
		            // Unticking returns to a rectangular duct. Width and height are ticked and
		            // editable, but their checkboxes stay disabled, so the shape is switched only
		            // through this checkbox.
		            boxDurchmesser.ReadOnly = true;
		            Durchmesser.Enabled = true;
		            Breite.Enabled = false;
		            Laenge.Enabled = false;
		            Breite.Checked = true;
		            Laenge.Checked = true;
		            boxLaenge.ReadOnly = false;
		            boxBreite.ReadOnly = false;
		        }
		    }
		}

		///<summary>
		///Buttons für die Lüftungsschieber 
		/// </summary>
		//
		void btnBH_Click(object sender, EventArgs e)
		{
            if (CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator == ",")
            {
                // Flow and speed are both required, because the area is derived from them. An
                // empty box or the wrong separator stops the calculation with a message.
                if (boxSpeed.Text == "" || boxVL.Text == "" || boxSpeed.Text.Contains(".") || boxVL.Text.Contains("."))
                {
                    System.Windows.Forms.MessageBox.Show(VelvaTro.ErrorTypingNumberFormatDeKeyboard,
                    VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
                }
                else
                {
				    #region //Berechnen von B/H oder D für Lüftungsschieber
				    float Area = 0;
				    float VLL = 0;
				    // n drops to 0 when the fixed side holds the wrong separator. That skips the
				    // dimension step, while the area and L/s results already written stay in
				    // place.
				    int n = 1;
				    try
				    {
				      Area = AreaRechner((float)Convert.ToDouble(boxVL.Text), (float)Convert.ToDouble(boxSpeed.Text));
				      boxFlaeche.Text = String.Format("{0:0.000}", Area);
				      // Converts m³/h to L/s by multiplying by 1000 and dividing by 3600, so 3600
				      // m³/h becomes 1000 L/s.
				      VLL = (((float)Convert.ToDouble(boxVL.Text) * 1000) / 3600);
				      boxVLL.Text = String.Format("{0:0}", VLL);
				    }
				    catch (Exception)
				    {
				      System.Windows.Forms.MessageBox.Show(VelvaTro.ErrorCorrectSymbolDeKeyboard,
				      VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
				      return;
				    }
				    // Height is tested before width, so height wins if both were ticked. Neither
				    // ticked falls through to a square duct.
				    if (Laenge.Checked == true)
				    {
				      if (boxLaenge.Text.Contains("."))
				      {
				        System.Windows.Forms.MessageBox.Show(VelvaTro.ErrorPointCommaDeKeyboard,
				        VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
				        n = 0;
				      }
				      if (n == 1)
				      {
				        try
				        {
				          double l = Convert.ToDouble(boxLaenge.Text);
				          // The typed height is in millimetres, so it is passed in metres and the
				          // width comes back in metres. With 0.5 m² and 500 mm, 0.5 / 0.5 = 1 m,
				          // shown as 1000.
				          double b = LaenBrei(Area, "l", l / 1000, 0);
				          b = b * 1000;
				          boxBreite.Text = String.Format("{0:0}", b);
				          // Diameter of the round duct with the same area, d = √(4A/π). 0.5 m²
				          // gives about 0.798 m, shown as 798 mm.
				          double d = Math.Sqrt(Area * 4 / Math.PI);
				          d = d * 1000;
				          boxDurchmesser.Text = String.Format("{0:0}", d);
				        }
				        catch (Exception)
				        {
				          System.Windows.Forms.MessageBox.Show(VelvaTro.ErrorCheckHeightDeKeyboard,
				          VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
				        }
				      }
				    }
				    else if (Breite.Checked == true)
				    {
				      if (boxBreite.Text.Contains("."))
				      {
				        System.Windows.Forms.MessageBox.Show(VelvaTro.ErrorPointCommaDeKeyboard,
				        VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
				        n = 0;
				      }
				      if (n == 1)
				      {
				        try
				        {
				          double b = Convert.ToDouble(boxBreite.Text);
				          // Same as the height case with the roles swapped: 0.5 m² and a 400 mm
				          // width give 0.5 / 0.4 = 1.25 m, shown as 1250.
				          double l = LaenBrei(Area, "b", 0, b / 1000);
				          l = l * 1000;
				          boxLaenge.Text = String.Format("{0:0}", l);
				          double d = Math.Sqrt(Area * 4 / Math.PI);
				          d = d * 1000;
				          boxDurchmesser.Text = String.Format("{0:0}", d);
				        }
				        catch (Exception)
				        {
				          System.Windows.Forms.MessageBox.Show(VelvaTro.ErrorCheckWidthDeKeyboard,
				          VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
				        }
				      }
				    }
				    else
				    {
				      // Any case string other than "l" or "b" makes LaenBrei return √A, so width
				      // and height get the same square side. 0.5 m² gives about 0.707 m, shown as
				      // 707 in both boxes.
				      double l = LaenBrei(Area, "N", 0, 0);
				      l = l * 1000;
				      boxBreite.Text = String.Format("{0:0}", l);
				      boxLaenge.Text = String.Format("{0:0}", l);
				      double d = Math.Sqrt(Area * 4 / Math.PI);
				      d = d * 1000;
				      boxDurchmesser.Text = String.Format("{0:0}", d);
				    }
				    #endregion
                }
            }

            // This block and the decimal-comma block above test opposite conditions, so exactly one runs
            // per click. Here the comma is the rejected separator.
            if (CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator != ",")
            {
                if (boxSpeed.Text == "" || boxVL.Text == "" || boxSpeed.Text.Contains(",") || boxVL.Text.Contains(","))
                {
                    System.Windows.Forms.MessageBox.Show(VelvaTro.ErrorTypingNumberFormatEnKeyboard,
                    VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
                }
                else
                {
				    #region //Berechnen von B/H oder D für Lüftungsschieber
				    // From here the block repeats the decimal-comma one. It differs only in the
				    // refused separator and in using the En message resources.
				    float Area = 0;
				    float VLL = 0;
				    int n = 1;
				    try
				    {
				      Area = AreaRechner((float)Convert.ToDouble(boxVL.Text), (float)Convert.ToDouble(boxSpeed.Text));
				      boxFlaeche.Text = String.Format("{0:0.000}", Area);
				      // Converts m³/h to L/s, the same as in the decimal-comma block.
				      VLL = (((float)Convert.ToDouble(boxVL.Text) * 1000) / 3600);
				      boxVLL.Text = String.Format("{0:0}", VLL);
				    }
				    catch (Exception)
				    {
				      System.Windows.Forms.MessageBox.Show(VelvaTro.ErrorCorrectSymbolEnKeyboard,
				      VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
				      return;
				    }
				    if (Laenge.Checked == true)
				    {
				      if (boxLaenge.Text.Contains(","))
				      {
				        System.Windows.Forms.MessageBox.Show(VelvaTro.ErrorPointCommaEnKeyboard,
				        VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
				        n = 0;
				      }
				      if (n == 1)
				      {
				        try
				        {
				          double l = Convert.ToDouble(boxLaenge.Text);
				          // Same mm-to-metre round trip as in the decimal-comma block.
				          double b = LaenBrei(Area, "l", l / 1000, 0);
				          b = b * 1000;
				          boxBreite.Text = String.Format("{0:0}", b);
				          double d = Math.Sqrt(Area * 4 / Math.PI);
				          d = d * 1000;
				          boxDurchmesser.Text = String.Format("{0:0}", d);
				        }
				        catch (Exception)
				        {
				          System.Windows.Forms.MessageBox.Show(VelvaTro.ErrorCheckHeightEnKeyboard,
				          VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
				        }
				      }
				    }
				    else if (Breite.Checked == true)
				    {
				      if (boxBreite.Text.Contains(","))
				      {
				        System.Windows.Forms.MessageBox.Show(VelvaTro.ErrorPointCommaEnKeyboard,
				        VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
				        n = 0;
				      }
				      if (n == 1)
				      {
				        try
				        {
				          double b = Convert.ToDouble(boxBreite.Text);
				          double l = LaenBrei(Area, "b", 0, b / 1000);
				          l = l * 1000;
				          boxLaenge.Text = String.Format("{0:0}", l);
				          double d = Math.Sqrt(Area * 4 / Math.PI);
				          d = d * 1000;
				          boxDurchmesser.Text = String.Format("{0:0}", d);
				        }
				        catch (Exception)
				        {
				          System.Windows.Forms.MessageBox.Show(VelvaTro.ErrorCheckWidthEnKeyboard,
				          VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
				        }
				      }
				    }
				    else
				    {
				      double l = LaenBrei(Area, "N", 0, 0);
				      l = l * 1000;
				      boxBreite.Text = String.Format("{0:0}", l);
				      boxLaenge.Text = String.Format("{0:0}", l);
				      double d = Math.Sqrt(Area * 4 / Math.PI);
				      d = d * 1000;
				      boxDurchmesser.Text = String.Format("{0:0}", d);
				    }
				    #endregion
                }
            }
		}

		///<summary>
		///Buttons für die Lüftungsschieber 
		/// </summary>
		//
		void btnVL_Click(object sender, EventArgs e)
		{
		    // As in btnBH_Click, the culture's decimal separator picks one of two mirrored blocks;
		    // this one refuses ".".
		    if (CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator == ",")
		    {
		        int n = 1;
		        #region if ((Durchmesser.Checked == true || Breite.Checked == true) & n == 1)
		        // Diameter unticked means a rectangular duct, whose area is built from width and
		        // height. Diameter ticked means a round duct, whose area is built from the
		        // diameter.
		        if (Durchmesser.Checked == false)
		        {
		            if (radVL.Checked == true)
		            {
		                // Only the fields that feed the calculation are checked: the two sides,
		                // plus flow when radVL is ticked and speed otherwise.
		                if (boxLaenge.Text.Contains(".") || boxBreite.Text.Contains(".") || boxVL.Text.Contains("."))
		                {
                            System.Windows.Forms.MessageBox.Show(VelvaTro.ErrorPointCommaDeKeyboard,
                            VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
		                    n = 0;
		                }
		            }
		            else if (boxLaenge.Text.Contains(".") || boxBreite.Text.Contains(".") || boxSpeed.Text.Contains("."))
		            {
                        System.Windows.Forms.MessageBox.Show(VelvaTro.ErrorPointCommaDeKeyboard,
                        VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
		                n = 0;
		            }
		            if (n == 1)
		            {
		                try
		                {
		                    // Millimetres become metres before multiplying. 500 × 400 mm gives 0.5
		                    // × 0.4 = 0.2 m², and the equal-area diameter √(0.8/π) ≈ 0.505 m is
		                    // shown as 505.
		                    float l = (float)Convert.ToDouble(boxLaenge.Text);
		                    float b = (float)Convert.ToDouble(boxBreite.Text);
		                    float area = (l / 1000) * (b / 1000);
		                    float d = (float)Math.Sqrt(area * 4 / Math.PI) * 1000;
		                    boxFlaeche.Text = String.Format("{0:0.000}", area);
		                    boxDurchmesser.Text = String.Format("{0:0}", d);
		                    // radVL checked means flow was entered and speed is derived. The 1 passed
		                    // as the speed is only a placeholder.
		                    if (radVL.Checked == true)
		                    {
		                        float Speed = VolstromRechner(area, 1, (float)Convert.ToDouble(boxVL.Text));
		                        // Continuing the example, 1440 m³/h over 0.2 m² gives 1440 / 3600
		                        // / 0.2 = 2 m/s, shown to one decimal as 2.0. The L/s box shows
		                        // 1440 × 1000 / 3600 = 400.
		                        boxSpeed.Text = String.Format("{0:0.0}", Speed);
		                        boxVLL.Text = String.Format("{0:0}", (((float)Convert.ToDouble(boxVL.Text) * 1000) / 3600));
		                    }
		                    else if (radVL.Checked == false)
		                    {
		                        // With radVL unchecked, passing a real speed makes
		                        // VolstromRechner compute flow from speed × area. The result is in
		                        // m³/h, despite the variable name.
		                        float Speed = VolstromRechner(area, (float)Convert.ToDouble(boxSpeed.Text), 1);
		                        boxVL.Text = String.Format("{0:0}", Speed);
		                        // Converts the computed m³/h to L/s. For example, 2 m/s over 0.2
		                        // m² gives 1440 m³/h, shown as 400 L/s.
		                        boxVLL.Text = String.Format("{0:0}", ((Speed * 1000) / 3600));
		                    }
		                }
		                catch (Exception)
		                {
		                    System.Windows.Forms.MessageBox.Show(VelvaTro.ErrorCorrectSymbolDeKeyboard,
		                    VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
		                }
		            }
		        }
		        else if (Durchmesser.Checked == true)
		        {
		            if (radVL.Checked == true)
		            {
		                // Round duct: only the diameter and the active input, flow or speed, are
		                // checked for the refused separator.
		                if (boxDurchmesser.Text.Contains(".") || boxVL.Text.Contains("."))
		                {
                            System.Windows.Forms.MessageBox.Show(VelvaTro.ErrorPointCommaDeKeyboard,
                            VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
		                    n = 0;
		                }
		            }
		            else if (boxDurchmesser.Text.Contains(".") || boxSpeed.Text.Contains("."))
		            {
                        System.Windows.Forms.MessageBox.Show(VelvaTro.ErrorPointCommaDeKeyboard,
                        VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
		                n = 0;
		            }
		            if (n == 1)
		            {
		                try
		                {
		                    // Half the diameter, converted from millimetres to metres, gives the
		                    // radius. 500 mm becomes 0.25 m, and A = π × 0.25² ≈ 0.196 m².
		                    float d = (float)Convert.ToDouble(boxDurchmesser.Text) / 2;
		                    d = d / 1000;
		                    float Area = (float)Math.PI * (float)Math.Pow(d, 2);
		                    boxFlaeche.Text = String.Format("{0:0.000}", Area);
		                    // Width and height get the side of a square with the same area: √0.196
		                    // ≈ 0.443 m, shown as 443 in both boxes.
		                    boxLaenge.Text = String.Format("{0:0}", ((float)Math.Sqrt(Area) * 1000));
		                    boxBreite.Text = String.Format("{0:0}", ((float)Math.Sqrt(Area) * 1000));

		                    if (radVL.Checked == true)
		                    {
		                        float Speed = VolstromRechner(Area, 1, (float)Convert.ToDouble(boxVL.Text));
		                        // In the round branch the speed is rounded to a whole number,
		                        // while the rectangular branch shows one decimal place.
		                        boxSpeed.Text = String.Format("{0:0}", Speed);
		                        boxVLL.Text = String.Format("{0:0}", (((float)Convert.ToDouble(boxVL.Text) * 1000) / 3600));
		                    }
		                    else if (radVL.Checked == false)
		                    {
		                        float Speed = VolstromRechner(Area, (float)Convert.ToDouble(boxSpeed.Text), 1);
		                        boxVL.Text = String.Format("{0:0}", Speed);
		                        boxVLL.Text = String.Format("{0:0}", ((Speed * 1000) / 3600));
		                    }
		                }
		                catch (Exception)
		                {
		                    System.Windows.Forms.MessageBox.Show(VelvaTro.ErrorActiveField,
		                    VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
		                }
		            }
		        }
		        #endregion
		    }
        
            // This block and the decimal-comma block above are complementary; here a comma is refused
            // because the culture parses "." as the decimal point.
            if (CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator != ",")
            {
                // n works as in the decimal-comma block: a refused separator sets it to 0, so the
                // try block is skipped.
                int n = 1;
                #region if ((Durchmesser.Checked == true || Breite.Checked == true) & n == 1)
                if (Durchmesser.Checked == false)
                {
                    if (radVL.Checked == true)
                    {
                        if (boxLaenge.Text.Contains(",") || boxBreite.Text.Contains(",") || boxVL.Text.Contains(","))
                        {
                            System.Windows.Forms.MessageBox.Show(VelvaTro.ErrorPointCommaEnKeyboard,
                            VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
                            n = 0;
                        }
                    }
                    else if (boxLaenge.Text.Contains(",") || boxBreite.Text.Contains(",") || boxSpeed.Text.Contains(","))
                    {
                        System.Windows.Forms.MessageBox.Show(VelvaTro.ErrorPointCommaEnKeyboard,
                        VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
                        n = 0;
                    }
                    if (n == 1)
                    {
                        try
                        {
                            float l = (float)Convert.ToDouble(boxLaenge.Text);
                            float b = (float)Convert.ToDouble(boxBreite.Text);
                            float area = (l / 1000) * (b / 1000);
                            float d = (float)Math.Sqrt(area * 4 / Math.PI) * 1000;
                            boxFlaeche.Text = String.Format("{0:0.000}", area);
                            boxDurchmesser.Text = String.Format("{0:0}", d);
                            if (radVL.Checked == true)
                            {
                                float Speed = VolstromRechner(area, 1, (float)Convert.ToDouble(boxVL.Text));
                                boxSpeed.Text = String.Format("{0:0.0}", Speed);
                                boxVLL.Text = String.Format("{0:0}", (((float)Convert.ToDouble(boxVL.Text) * 1000) / 3600));
                            }
                            else if (radVL.Checked == false)
                            {
                                float Speed = VolstromRechner(area, (float)Convert.ToDouble(boxSpeed.Text), 1);
                                boxVL.Text = String.Format("{0:0}", Speed);
                                boxVLL.Text = String.Format("{0:0}", ((Speed * 1000) / 3600));
                            }
                        }
                        catch (Exception)
                        {
                            // This block reports rectangular parse failures with ErrorActiveField,
                            // while the decimal-comma block uses ErrorCorrectSymbolDeKeyboard.
                            System.Windows.Forms.MessageBox.Show(VelvaTro.ErrorActiveField,
                            VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
                        }
                    }
                }
                else if (Durchmesser.Checked == true)
                {
                    if (radVL.Checked == true)
                    {
                        if (boxDurchmesser.Text.Contains(",") || boxVL.Text.Contains(","))
                        {
                            System.Windows.Forms.MessageBox.Show(VelvaTro.ErrorPointCommaEnKeyboard,
                            VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
                            n = 0;
                        }
                    }
                    else if (boxDurchmesser.Text.Contains(",") || boxSpeed.Text.Contains(","))
                    {
                        System.Windows.Forms.MessageBox.Show(VelvaTro.ErrorPointCommaEnKeyboard,
                        VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
                        n = 0;
                    }
                    if (n == 1)
                    {
                        try
                        {
                            float d = (float)Convert.ToDouble(boxDurchmesser.Text) / 2;
                            d = d / 1000;
                            float Area = (float)Math.PI * (float)Math.Pow(d, 2);
                            boxFlaeche.Text = String.Format("{0:0.000}", Area);
                            boxLaenge.Text = String.Format("{0:0}", ((float)Math.Sqrt(Area) * 1000));
                            boxBreite.Text = String.Format("{0:0}", ((float)Math.Sqrt(Area) * 1000));

                            if (radVL.Checked == true)
                            {
                                float Speed = VolstromRechner(Area, 1, (float)Convert.ToDouble(boxVL.Text));
                                // Whole-number speed formatting, matching the round branch of the
                                // decimal-comma block.
                                boxSpeed.Text = String.Format("{0:0}", Speed);
                                boxVLL.Text = String.Format("{0:0}", (((float)Convert.ToDouble(boxVL.Text) * 1000) / 3600));
                            }
                            else if (radVL.Checked == false)
                            {
                                float Speed = VolstromRechner(Area, (float)Convert.ToDouble(boxSpeed.Text), 1);
                                boxVL.Text = String.Format("{0:0}", Speed);
                                boxVLL.Text = String.Format("{0:0}", ((Speed * 1000) / 3600));
                            }
                        }
                        catch (Exception)
                        {
                            System.Windows.Forms.MessageBox.Show(VelvaTro.ErrorActiveField,
                            VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
                        }
                    }
                }
                #endregion
            }
		}

		///<summary>
		///Radiobuttons für die Lüftungsschieber 
		/// </summary>
		//
		void radVLS_CheckedChanged(object sender, EventArgs e)
		{
		    // The test reads radBHD rather than this button's own state. radBHD and radVLS share
		    // the form as parent, so switching changes both and both handlers run. Flow mode shows
		    // radVL and radgesch and re-ticks radVL as the input, which fires radVL_CheckedChanged
		    // when its value changes.
		    if (radBHD.Checked == false)
		    {
		        btnVL.Enabled = true;
		        boxDurchmesser.ReadOnly = true;
		        Durchmesser.Enabled = true;
		        radVL.Visible = true;
		        radVL.Checked = true;
		        radgesch.Visible = true;
		        radgesch.Checked = false;
		    }
		    else if (radBHD.Checked == true)
		    {
		        // In dimension mode flow and speed are both inputs, so both boxes are editable.
		        // The radVL/radgesch choice is hidden because btnBH_Click does not read it.
		        boxVL.ReadOnly = false;
		        boxSpeed.ReadOnly = false;
		        btnVL.Enabled = false;
		        btnBH.Enabled = true;
		        boxDurchmesser.ReadOnly = true;
		        Durchmesser.Enabled = false;
		        Durchmesser.Checked = false;
		        radVL.Visible = false;
		        radgesch.Visible = false;
		    }
		}

		///<summary>
		///Radiobuttons für die Lüftungsschieber 
		/// </summary>
		//
		void radBHD_CheckedChanged(object sender, EventArgs e)
		{
		    // btnBH and btnVL are switched first, so the checkbox handlers fired by the Checked
		    // assignments below already see the new mode.
		    if (radBHD.Checked == true)
		    {
		        btnBH.Enabled = true;
		        btnVL.Enabled = false;
		        boxDurchmesser.ReadOnly = true;
		        Durchmesser.Enabled = false;
		        Durchmesser.Checked = false;
		        // The later assignments here override the earlier ones and whatever the fired
		        // handlers set. The result is both side checkboxes enabled and unticked with their
		        // boxes read-only, which btnBH_Click treats as the square case until one side is
		        // ticked.
		        Laenge.Enabled = true;
		        Breite.Enabled = true;
		        boxLaenge.ReadOnly = false;
		        boxBreite.ReadOnly = false;
		        Breite.Checked = false;
		        Laenge.Checked = false;
		        Breite.Enabled = true;
		        Laenge.Enabled = true;
		        boxBreite.ReadOnly = true;
		        boxLaenge.ReadOnly = true;
		    }
		    else if (radBHD.Checked == false)
		    {
		        // Ticking width and height fires their handlers in flow mode whenever a value
		        // changes, and those handlers make both boxes editable. The side checkboxes stay
		        // disabled, leaving the diameter checkbox as the only shape switch.
		        btnBH.Enabled = false;
		        btnVL.Enabled = true;
		        Breite.Enabled = false;
		        Laenge.Enabled = false;
		        Breite.Checked = true;
		        Laenge.Checked = true;
		        boxDurchmesser.ReadOnly = true;
		        Durchmesser.Enabled = true;
		        Durchmesser.Checked = false;
		    }
		}

		///<summary>
		///Radiobuttons für die Lüftungsschieber 
		/// </summary>
		//
		void radVL_CheckedChanged(object sender, EventArgs e)
		{
		    // radgesch has no handler of its own. Unticking radVL when radgesch is chosen raises
		    // this event too, so the second test covers speed as the input.
		    if (radVL.Checked == true)
		    {
		        boxVL.ReadOnly = false;
		        boxSpeed.ReadOnly = true;
		    }

		    if (radVL.Checked == false)
		    {
		        boxVL.ReadOnly = true;
		        boxSpeed.ReadOnly = false;
		    }
		}

		///<summary>
		///Destroy all textboxes values
		/// </summary>
		//
		void btnClear_Click(object sender, EventArgs e)
		{
		    // Only the text boxes are emptied. The mode, the radio buttons, the checkboxes and the
		    // editable state of each box stay as they are.
		    boxVL.Text = "";
		    boxVLL.Text = "";
		    boxSpeed.Text = "";
		    boxFlaeche.Text = "";
		    boxLaenge.Text = "";
		    boxBreite.Text = "";
		    boxDurchmesser.Text = "";
		}

		///<summary>
		///Close the windows
		/// </summary>
		void button1_Click(object sender, EventArgs e)
		{
		    Close();
		}

		///<summary>
		///Area calculator
		/// </summary>
		float AreaRechner(float vlStrom, float gesch)
		{
		    // Area in m² from flow in m³/h and speed in m/s; dividing by 3600 turns m³/h into
		    // m³/s. For example, 7200 m³/h at 4 m/s gives 7200 / 3600 / 4 = 0.5. Float division by
		    // a zero speed gives infinity rather than throwing.
		    return vlStrom / 3600 / gesch;
		}

		///<summary>
		///Auswahl für Seite und Länge
		/// </summary>
		double LaenBrei(double fläche, string Case, double Laenge, double Breite)
		{
		    double l;
		    // "l" treats the given value as a known height and returns the other side, and "b"
		    // does the same for a known width. Any other string returns the side of a square. All
		    // values are in metres and m²: area 0.2 with "l" and 0.5 gives 0.4, and with "N" gives
		    // √0.2 ≈ 0.447.
		    switch (Case)
		    {
		        case "l":
		            l = fläche / Laenge; break;
		        case "b":
		            l = fläche / Breite; break;
		        default:
		            l = Math.Sqrt(fläche); break;
		    }
		    return l;
		}

		///<summary>
		///Volumenstromrate iss calculates.
		/// </summary>
		//
		float VolstromRechner(float fläche, float speed, float volumenstrom)
		{
		    float Volumenstrom;
		    // The branch follows radVL: with flow as the input the speed is derived, otherwise
		    // the flow is derived from the speed.
		    if (radVL.Checked == true)
		    {
		        // Flow in m³/h to speed in m/s: 720 m³/h through 0.1 m² gives 720 / 3600 / 0.1 =
		        // 2. The speed argument is not used on this path.
		        Volumenstrom = (volumenstrom / 3600) / fläche;
		    }
		    else
		    {
		        // Speed to flow: 2 m/s through 0.1 m² gives 0.1 × 2 × 3600 = 720 m³/h. The
		        // volumenstrom argument is not used on this path.
		        Volumenstrom = fläche * (speed) * 3600;
		    }
		    return Volumenstrom;
		}
		#endregion

		/// <summary>
		/// Attached to Load in InitializeComponent and empty, so loading adds nothing to the state
		/// the constructor sets up.
		/// </summary>
		void Schieber_Load(object sender, EventArgs e)
		{
			
		}
		private void SetControlsTexts()
		{
			// Each caption is read from the VelvaTro resource class and replaces a fixed German
			// text from InitializeComponent. The checkbox Breite gets LabelWidth, and Laenge gets
			// LabelHeight.
			button1.Text = VelvaTro.Close;
			btnClear.Text = VelvaTro.Clear;
			btnBH.Text = VelvaTro.CalcWHD;
			btnVL.Text = VelvaTro.CalcFV;

			this.Text = VelvaTro.FormName;
			grBoxTech.Text = VelvaTro.TechnicalData;
			grBoxDi.Text = VelvaTro.Dimensionen;

			lblArea.Text = VelvaTro.LabelArea;
			lblSpee.Text = VelvaTro.LabelSpeed;
			lblVL.Text = VelvaTro.LabelFlow1;
			lblVL2.Text = VelvaTro.LabelFlow2;

			Breite.Text = VelvaTro.LabelWidth;
			Laenge.Text = VelvaTro.LabelHeight;
			Durchmesser.Text = VelvaTro.LabelDiameter;
		}
	
		/// <summary>
		/// Clean up container.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			// Releases the components container only on explicit disposal; base.Dispose then lets
			// the Form dispose its child controls.
			if (disposing)
			{
				if (components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose(disposing);
		}
		
		/// <summary>
		/// Designer do not touch.
		/// </summary>
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Schieber));
			this.grBoxTech = new System.Windows.Forms.GroupBox();
			this.radgesch = new System.Windows.Forms.RadioButton();
			this.radVL = new System.Windows.Forms.RadioButton();
			this.lblArea = new System.Windows.Forms.Label();
			this.boxFlaeche = new System.Windows.Forms.TextBox();
			this.lblSpee = new System.Windows.Forms.Label();
			this.lblVL2 = new System.Windows.Forms.Label();
			this.lblVL = new System.Windows.Forms.Label();
			this.boxVL = new System.Windows.Forms.TextBox();
			this.boxSpeed = new System.Windows.Forms.TextBox();
			this.boxVLL = new System.Windows.Forms.TextBox();
			this.backgroundWorker1 = new System.ComponentModel.BackgroundWorker();
			this.grBoxDi = new System.Windows.Forms.GroupBox();
			this.boxDurchmesser = new System.Windows.Forms.TextBox();
			this.boxLaenge = new System.Windows.Forms.TextBox();
			this.boxBreite = new System.Windows.Forms.TextBox();
			this.Durchmesser = new System.Windows.Forms.CheckBox();
			this.Laenge = new System.Windows.Forms.CheckBox();
			this.Breite = new System.Windows.Forms.CheckBox();
			this.button1 = new System.Windows.Forms.Button();
			this.btnVL = new System.Windows.Forms.Button();
			this.btnBH = new System.Windows.Forms.Button();
			this.btnClear = new System.Windows.Forms.Button();
			this.radBHD = new System.Windows.Forms.RadioButton();
			this.radVLS = new System.Windows.Forms.RadioButton();
			this.grBoxTech.SuspendLayout();
			this.grBoxDi.SuspendLayout();
			this.SuspendLayout();
			// 
			// grBoxTech
			// 
			this.grBoxTech.Controls.Add(this.radgesch);
			this.grBoxTech.Controls.Add(this.radVL);
			this.grBoxTech.Controls.Add(this.lblArea);
			this.grBoxTech.Controls.Add(this.boxFlaeche);
			this.grBoxTech.Controls.Add(this.lblSpee);
			this.grBoxTech.Controls.Add(this.lblVL2);
			this.grBoxTech.Controls.Add(this.lblVL);
			this.grBoxTech.Controls.Add(this.boxVL);
			this.grBoxTech.Controls.Add(this.boxSpeed);
			this.grBoxTech.Controls.Add(this.boxVLL);
			this.grBoxTech.Location = new System.Drawing.Point(21, 5);
			this.grBoxTech.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
			this.grBoxTech.Name = "grBoxTech";
			this.grBoxTech.Padding = new System.Windows.Forms.Padding(4, 5, 4, 5);
			this.grBoxTech.Size = new System.Drawing.Size(442, 271);
			this.grBoxTech.TabIndex = 0;
			this.grBoxTech.TabStop = false;
			this.grBoxTech.Text = "Technische Daten";
			// 
			// radgesch
			// 
			this.radgesch.AutoSize = true;
			this.radgesch.Location = new System.Drawing.Point(6, 157);
			this.radgesch.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
			this.radgesch.Name = "radgesch";
			this.radgesch.Size = new System.Drawing.Size(21, 20);
			this.radgesch.TabIndex = 7;
			this.radgesch.TabStop = true;
			this.radgesch.UseVisualStyleBackColor = true;
			this.radgesch.Visible = false;
			// 
			// radVL
			// 
			this.radVL.AutoSize = true;
			this.radVL.Checked = true;
			this.radVL.Location = new System.Drawing.Point(6, 40);
			this.radVL.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
			this.radVL.Name = "radVL";
			this.radVL.Size = new System.Drawing.Size(21, 20);
			this.radVL.TabIndex = 6;
			this.radVL.TabStop = true;
			this.radVL.UseVisualStyleBackColor = true;
			this.radVL.Visible = false;
			this.radVL.CheckedChanged += new System.EventHandler(this.radVL_CheckedChanged);
			// 
			// lblArea
			// 
			this.lblArea.AutoSize = true;
			this.lblArea.Location = new System.Drawing.Point(26, 215);
			this.lblArea.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
			this.lblArea.Name = "lblArea";
			this.lblArea.Size = new System.Drawing.Size(95, 20);
			this.lblArea.TabIndex = 1;
			this.lblArea.Text = "Fläche  [m²]:";
			// 
			// boxFlaeche
			// 
			this.boxFlaeche.Location = new System.Drawing.Point(212, 211);
			this.boxFlaeche.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
			this.boxFlaeche.Name = "boxFlaeche";
			this.boxFlaeche.ReadOnly = true;
			this.boxFlaeche.Size = new System.Drawing.Size(194, 26);
			this.boxFlaeche.TabIndex = 3;
			// 
			// lblSpee
			// 
			this.lblSpee.AutoSize = true;
			this.lblSpee.Location = new System.Drawing.Point(26, 157);
			this.lblSpee.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
			this.lblSpee.Name = "lblSpee";
			this.lblSpee.Size = new System.Drawing.Size(162, 20);
			this.lblSpee.TabIndex = 5;
			this.lblSpee.Text = "Geschwindigkeit [m/s]";
			// 
			// lblVL2
			// 
			this.lblVL2.AutoSize = true;
			this.lblVL2.Location = new System.Drawing.Point(26, 98);
			this.lblVL2.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
			this.lblVL2.Name = "lblVL2";
			this.lblVL2.Size = new System.Drawing.Size(145, 20);
			this.lblVL2.TabIndex = 4;
			this.lblVL2.Text = "Volumenstrom [L/s]";
			// 
			// lblVL
			// 
			this.lblVL.AutoSize = true;
			this.lblVL.Location = new System.Drawing.Point(26, 40);
			this.lblVL.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
			this.lblVL.Name = "lblVL";
			this.lblVL.Size = new System.Drawing.Size(155, 20);
			this.lblVL.TabIndex = 3;
			this.lblVL.Text = "Volumenstrom [m³/h]";
			// 
			// boxVL
			// 
			this.boxVL.Location = new System.Drawing.Point(212, 35);
			this.boxVL.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
			this.boxVL.Name = "boxVL";
			this.boxVL.Size = new System.Drawing.Size(194, 26);
			this.boxVL.TabIndex = 0;
			// 
			// boxSpeed
			// 
			this.boxSpeed.Location = new System.Drawing.Point(212, 152);
			this.boxSpeed.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
			this.boxSpeed.Name = "boxSpeed";
			this.boxSpeed.Size = new System.Drawing.Size(194, 26);
			this.boxSpeed.TabIndex = 2;
			// 
			// boxVLL
			// 
			this.boxVLL.Location = new System.Drawing.Point(212, 94);
			this.boxVLL.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
			this.boxVLL.Name = "boxVLL";
			this.boxVLL.ReadOnly = true;
			this.boxVLL.Size = new System.Drawing.Size(194, 26);
			this.boxVLL.TabIndex = 1;
			// 
			// grBoxDi
			// 
			this.grBoxDi.Controls.Add(this.boxDurchmesser);
			this.grBoxDi.Controls.Add(this.boxLaenge);
			this.grBoxDi.Controls.Add(this.boxBreite);
			this.grBoxDi.Controls.Add(this.Durchmesser);
			this.grBoxDi.Controls.Add(this.Laenge);
			this.grBoxDi.Controls.Add(this.Breite);
			this.grBoxDi.Location = new System.Drawing.Point(21, 411);
			this.grBoxDi.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
			this.grBoxDi.Name = "grBoxDi";
			this.grBoxDi.Padding = new System.Windows.Forms.Padding(4, 5, 4, 5);
			this.grBoxDi.Size = new System.Drawing.Size(442, 186);
			this.grBoxDi.TabIndex = 1;
			this.grBoxDi.TabStop = false;
			this.grBoxDi.Text = "Kanalabmessungen";
			// 
			// boxDurchmesser
			// 
			this.boxDurchmesser.Location = new System.Drawing.Point(212, 138);
			this.boxDurchmesser.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
			this.boxDurchmesser.Name = "boxDurchmesser";
			this.boxDurchmesser.ReadOnly = true;
			this.boxDurchmesser.Size = new System.Drawing.Size(194, 26);
			this.boxDurchmesser.TabIndex = 6;
			// 
			// boxLaenge
			// 
			this.boxLaenge.Location = new System.Drawing.Point(212, 88);
			this.boxLaenge.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
			this.boxLaenge.Name = "boxLaenge";
			this.boxLaenge.ReadOnly = true;
			this.boxLaenge.Size = new System.Drawing.Size(194, 26);
			this.boxLaenge.TabIndex = 5;
			// 
			// boxBreite
			// 
			this.boxBreite.Location = new System.Drawing.Point(212, 37);
			this.boxBreite.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
			this.boxBreite.Name = "boxBreite";
			this.boxBreite.ReadOnly = true;
			this.boxBreite.Size = new System.Drawing.Size(194, 26);
			this.boxBreite.TabIndex = 4;
			// 
			// Durchmesser
			// 
			this.Durchmesser.AutoSize = true;
			this.Durchmesser.Location = new System.Drawing.Point(30, 140);
			this.Durchmesser.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
			this.Durchmesser.Name = "Durchmesser";
			this.Durchmesser.Size = new System.Drawing.Size(168, 24);
			this.Durchmesser.TabIndex = 2;
			this.Durchmesser.Text = "Durchmesser [mm]";
			this.Durchmesser.UseVisualStyleBackColor = true;
			this.Durchmesser.CheckedChanged += new System.EventHandler(this.Durchmesser_CheckedChanged);
			// 
			// Laenge
			// 
			this.Laenge.AutoSize = true;
			this.Laenge.Location = new System.Drawing.Point(30, 91);
			this.Laenge.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
			this.Laenge.Name = "Laenge";
			this.Laenge.Size = new System.Drawing.Size(112, 24);
			this.Laenge.TabIndex = 1;
			this.Laenge.Text = "Höhe [mm]";
			this.Laenge.UseVisualStyleBackColor = true;
			this.Laenge.CheckedChanged += new System.EventHandler(this.Laenge_CheckedChanged);
			// 
			// Breite
			// 
			this.Breite.AutoSize = true;
			this.Breite.Location = new System.Drawing.Point(30, 42);
			this.Breite.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
			this.Breite.Name = "Breite";
			this.Breite.Size = new System.Drawing.Size(115, 24);
			this.Breite.TabIndex = 0;
			this.Breite.Text = "Breite [mm]";
			this.Breite.UseVisualStyleBackColor = true;
			this.Breite.CheckedChanged += new System.EventHandler(this.Breite_CheckedChanged);
			// 
			// button1
			// 
			this.button1.Location = new System.Drawing.Point(86, 612);
			this.button1.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
			this.button1.Name = "button1";
			this.button1.Size = new System.Drawing.Size(135, 35);
			this.button1.TabIndex = 2;
			this.button1.Text = "Beenden";
			this.button1.UseVisualStyleBackColor = true;
			this.button1.Click += new System.EventHandler(this.button1_Click);
			// 
			// btnVL
			// 
			this.btnVL.Enabled = false;
			this.btnVL.Location = new System.Drawing.Point(86, 351);
			this.btnVL.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
			this.btnVL.Name = "btnVL";
			this.btnVL.Size = new System.Drawing.Size(312, 35);
			this.btnVL.TabIndex = 6;
			this.btnVL.Text = "Rechne: ( VL, m² ) oder ( m/s, m² )";
			this.btnVL.UseVisualStyleBackColor = true;
			this.btnVL.Click += new System.EventHandler(this.btnVL_Click);
			// 
			// btnBH
			// 
			this.btnBH.Location = new System.Drawing.Point(86, 306);
			this.btnBH.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
			this.btnBH.Name = "btnBH";
			this.btnBH.Size = new System.Drawing.Size(312, 35);
			this.btnBH.TabIndex = 7;
			this.btnBH.Text = "Rechne: B/H und D";
			this.btnBH.UseVisualStyleBackColor = true;
			this.btnBH.Click += new System.EventHandler(this.btnBH_Click);
			// 
			// btnClear
			// 
			this.btnClear.Location = new System.Drawing.Point(262, 612);
			this.btnClear.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
			this.btnClear.Name = "btnClear";
			this.btnClear.Size = new System.Drawing.Size(135, 35);
			this.btnClear.TabIndex = 8;
			this.btnClear.Text = "Alle löschen";
			this.btnClear.UseVisualStyleBackColor = true;
			this.btnClear.Click += new System.EventHandler(this.btnClear_Click);
			// 
			// radBHD
			// 
			this.radBHD.AutoSize = true;
			this.radBHD.Checked = true;
			this.radBHD.Location = new System.Drawing.Point(51, 311);
			this.radBHD.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
			this.radBHD.Name = "radBHD";
			this.radBHD.Size = new System.Drawing.Size(21, 20);
			this.radBHD.TabIndex = 6;
			this.radBHD.TabStop = true;
			this.radBHD.UseVisualStyleBackColor = true;
			this.radBHD.CheckedChanged += new System.EventHandler(this.radBHD_CheckedChanged);
			// 
			// radVLS
			// 
			this.radVLS.AutoSize = true;
			this.radVLS.Location = new System.Drawing.Point(51, 358);
			this.radVLS.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
			this.radVLS.Name = "radVLS";
			this.radVLS.Size = new System.Drawing.Size(21, 20);
			this.radVLS.TabIndex = 9;
			this.radVLS.UseVisualStyleBackColor = true;
			this.radVLS.CheckedChanged += new System.EventHandler(this.radVLS_CheckedChanged);
			// 
			// Schieber
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(9F, 20F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(488, 665);
			this.Controls.Add(this.radVLS);
			this.Controls.Add(this.radBHD);
			this.Controls.Add(this.btnClear);
			this.Controls.Add(this.btnBH);
			this.Controls.Add(this.btnVL);
			this.Controls.Add(this.button1);
			this.Controls.Add(this.grBoxDi);
			this.Controls.Add(this.grBoxTech);
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.Margin = new System.Windows.Forms.Padding(4, 5, 4, 5);
			this.Name = "Schieber";
			this.Load += new System.EventHandler(this.Schieber_Load);
			this.grBoxTech.ResumeLayout(false);
			this.grBoxTech.PerformLayout();
			this.grBoxDi.ResumeLayout(false);
			this.grBoxDi.PerformLayout();
			this.ResumeLayout(false);
			this.PerformLayout();

		}
	}
}
