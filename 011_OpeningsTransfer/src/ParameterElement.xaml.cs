/*
 * Code-behind for a WPF user control whose constructor only builds the control from its XAML
 * markup.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;

using System.Data.SQLite;
using static OpeningsTransfer.Config;

namespace OpeningsTransfer
{
	/// <summary>
	/// Interaction logic for ParameterElement.xaml
	/// </summary>
	public partial class ParameterElement : UserControl
	{

        /// <summary>
        /// Elements named in the markup can be used only after InitializeComponent runs.
        /// </summary>
        public ParameterElement(string tableName)
		{   InitializeComponent();	}
	}	
}
