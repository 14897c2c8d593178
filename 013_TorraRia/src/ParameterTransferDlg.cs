using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.UI;
using FamilyLoader;

namespace TorraRia
{
    /// <summary>
    /// Copies parameter values between the selected elements: lists the parameters that have a
    /// value on the first selected element (the source, read through GetDataValues as the dialog
    /// opens or on "ReadParameter") and copies the checked ones from the source to the elements
    /// selected when "updateParameter" is pressed (SetDataValues).
    /// </summary>
    public class ParameterTransferDlg : Form
    {
        private readonly ExternalEvent m_exEvent;
        private readonly RequestHandler m_handler;
        internal readonly CheckedListBox ListBox_parameter = new CheckedListBox { Name = "ListBox_parameter", Dock = DockStyle.Fill, CheckOnClick = true };
        internal readonly Button Button_read = new Button { Name = "Button_read", AutoSize = true };
        internal readonly Button Button_transfer = new Button { Name = "Button_transfer", AutoSize = true };
        internal readonly Button Button_close = new Button { Name = "Button_close", AutoSize = true };

        public ParameterTransferDlg(ExternalEvent exEvent, RequestHandler handler)
        {
            m_exEvent = exEvent;
            m_handler = handler;
            Text = Resources.VelvaTro.updateParameter;
            Button_read.Text = Resources.VelvaTro.ReadParameter;
            Button_transfer.Text = Resources.VelvaTro.updateParameter;
            Button_close.Text = Resources.VelvaTro.Close;
            Width = 360;
            Height = 420;
            FlowLayoutPanel buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, AutoSize = true, FlowDirection = FlowDirection.RightToLeft };
            buttons.Controls.AddRange(new Control[] { Button_close, Button_transfer, Button_read });
            Controls.Add(ListBox_parameter);
            Controls.Add(buttons);

            Load += (s, e) => MakeRequest(new ExchangeRequest { ReqId = RequestId.GetDataValues });
            Button_read.Click += (s, e) => MakeRequest(new ExchangeRequest { ReqId = RequestId.GetDataValues });
            Button_transfer.Click += (s, e) => MakeRequest(new ExchangeRequest
            {
                ReqId = RequestId.SetDataValues,
                ParameterNames = ListBox_parameter.CheckedItems.Cast<string>().ToList(),
                BoolValue = true
            });
            Button_close.Click += (s, e) => Close();
            FormClosed += (s, e) => m_exEvent.Dispose();
        }

        /// <summary>
        /// Lists the source element's parameters (all unchecked).
        /// </summary>
        public void SetSourceParameter(List<string> parameterNames)
        {
            ListBox_parameter.Items.Clear();
            ListBox_parameter.Items.AddRange(parameterNames.ToArray());
        }

        private void MakeRequest(ExchangeRequest request)
        {
            m_handler.Request.MakeXRequest(request);
            m_exEvent.Raise();
        }
    }
}
