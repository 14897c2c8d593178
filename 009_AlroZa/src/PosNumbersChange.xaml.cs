using System;
using System.Globalization;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using log4net;
using VelvaTro_Utils;
using Forms = System.Windows.Forms;

namespace AlroZa
{
  /// <summary>
  /// Interaction logic for PosNumbersChange.xaml
  /// </summary>
  public partial class PosNumbersChange : UserControl
  {
    private static readonly ILog log = LogManager.GetLogger(typeof(PosNumbersChange));

    public PosNumbersChangeDlg FormsWindow { get; set; }

    public PosNumbersChange(PosNumbersChangeDlg form)
    {
      // Set UI language
      Thread.CurrentThread.CurrentUICulture = Data.Language;

      #region Init

      InitializeComponent();

      Localize();

      FormsWindow = form;

      ComboBox_oldNumbers.DisplayMemberPath = "Name";
      ComboBox_oldNumbers.SelectedValuePath = "ElId";
      setItemsSource();

      // close tooltip form
      try
      {
        // The tooltip form is closed while this dialog is open. Cancel reopens it when the tooltip
        // checkbox is checked.
        var request = new ExchangeRequest { ReqId = RequestId.CloseTooltipForm };
        MakeRequest(request);
      }
      catch (Exception ex)
      {
        log.Error("Error: ", ex);
      }

      #endregion // Init
    }
    
    #region

    private void button_cancel_Click(object sender, RoutedEventArgs e)
    {
      try
      {
        // The tooltip is recreated only when the checkbox is checked. The parent controls are
        // restored and the dialog closed even if this request fails.
        if (FormsWindow.PosNumbersForm.CheckBox_showTooltip.IsChecked == true)
        {
          var request = new ExchangeRequest { ReqId = RequestId.CreateTooltipForm };
          MakeRequest(request);
        }
      }
      catch (Exception ex)
      {
        log.Error("Error: ", ex);
      }

      FormsWindow.PosNumbersForm.restoreFormControls();

      FormsWindow.Close();
    }

    private void button_changeNumber_Click(object sender, RoutedEventArgs e)
    {
      try
      {
        if (TextBox_newNumber.Text != string.Empty)
        {
          if (ComboBox_oldNumbers.SelectedItem is App.SelectedElement elm)
          {          
            // Input is parsed with a '.' or, as typed in German, a ',' decimal point; other text
            // throws FormatException, which is caught and logged below. The format pads the integer
            // part to two digits and keeps at most three decimals: "5" becomes "05", "3.14159"
            // becomes "03.142".
            var newPos = string.Format(CultureInfo.InvariantCulture, "{0:00.###}", double.Parse(TextBox_newNumber.Text.Replace(',', '.'), CultureInfo.InvariantCulture));

            // The duplicate check uses the plant name held in the window title and the abbreviation
            // chosen in the main window as the dictionary keys, so it looks only at their numbers.
            if (!ManagePosNumbers.PosNumbersDict[FormsWindow.Text][FormsWindow.PosNumbersForm.ComboBox_selectAbbreviation.SelectedItem.ToString()].ContainsKey(newPos))
            {
              elm.NewPos = newPos;
              var transform = new ExchangeRequest.RefreshDialog(setItemsSource);
              var request = new ExchangeRequest { ReqId = RequestId.ChangePosNumber, Refresh = transform, DnValue = FormsWindow.PosNumbersForm.ComboBox_selectPlant.Text };
              MakeRequest(request);
              // The lists are cleared here. The list in this dialog is refilled by the
              // setItemsSource callback passed with the request.
              ComboBox_oldNumbers.ItemsSource = null;
              FormsWindow.PosNumbersForm.ComboBox_selectPlant.ItemsSource = null;
            }
            else
            {
              Util.InfoMsg("Fehleingabe", "Die Positionsnummer existiert bereits", Forms.MessageBoxButtons.OK);
            }
          }
        }
      }
      catch (Exception ex)
      {
        log.Error("Error: ", ex);
      }
    }
    #endregion

    #region Methods

    public void setItemsSource()
    {
      // The shared list is sorted in place, which also changes its order for every other user of
      // the list.
      App.SelectedPosElements.Sort((x, y) => x.Name.CompareTo(y.Name));

      TextBox_newNumber.Text = string.Empty;          
      ComboBox_oldNumbers.ItemsSource = App.SelectedPosElements;
      // The first element is preselected so that Change has a target without any extra user
      // action.
      ComboBox_oldNumbers.SelectedIndex = 0;
    }

    public void MakeRequest(ExchangeRequest request)
    {
      // Without a handler the request is dropped silently and nothing is raised.
      if (FormsWindow.Handler != null)
      {
        FormsWindow.Handler.Request.MakeXRequest(request);
        FormsWindow.ExEvent.Raise();
      }
    }

    #endregion

    #region Localization
    internal void Localize()
    {
      try
      {
        Label_oldNumber.Content = AlroZa.Resources.VelvaTro.oldNumber;
        Label_newNumber.Content = AlroZa.Resources.VelvaTro.newNumber;
        Button_cancel.Content = AlroZa.Resources.VelvaTro.buttonCancel;
        Button_changeNumber.Content = AlroZa.Resources.VelvaTro.change;
      }
      catch (Exception ex)
      {
        log.Error("Error: ", ex);
      }
    }
    #endregion
  }
}
