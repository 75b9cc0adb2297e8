/*
 * A fixed-size dialog for editing a device's IP address and the path of its web service. AddRow
 * lays out each labelled text box, and the OK and Cancel buttons close the form through their
 * DialogResult when it is shown modally. IPAddress and MfpUrl read and write the text boxes
 * directly, so a caller sets them before showing the dialog and reads them after it returns OK.
 */
namespace Torvalix.BusinessObjects.Device
{
    using System;
    using System.Drawing;
    using System.Windows.Forms;

    /// <summary>
    /// The dialog of the IPAddressEditor: a device's IP address and the path of its web service.
    /// </summary>
    public class IPAddressEditorForm : Form
    {
        private TextBox _ipAddress = new TextBox();
        private TextBox _mfpUrl = new TextBox();

        public IPAddressEditorForm()
        {
            Text = "Device";
            FormBorderStyle = FormBorderStyle.FixedDialog;
            ClientSize = new Size(320, 110);
            // This default path shows until the caller sets MfpUrl.
            _mfpUrl.Text = "/MfpWebServices/MFPCoreWS.asmx";
            Button ok = new Button();
            ok.Text = "OK";
            ok.DialogResult = DialogResult.OK;
            Button cancel = new Button();
            cancel.Text = "Cancel";
            cancel.DialogResult = DialogResult.Cancel;
            // The rows sit 30 pixels apart, at tops 10 and 40. Both end above the buttons at 75.
            AddRow("IP address", _ipAddress, 10);
            AddRow("Web service", _mfpUrl, 40);
            ok.SetBounds(150, 75, 75, 25);
            cancel.SetBounds(235, 75, 75, 25);
            Controls.Add(ok);
            Controls.Add(cancel);
            // With these set, Enter acts as OK and Escape as Cancel.
            AcceptButton = ok;
            CancelButton = cancel;
        }

        private void AddRow(string text, TextBox box, int top)
        {
            Label label = new Label();
            label.Text = text;
            // The label runs from x=10 and is 90 wide. The box starts at 100 and, at 210 wide,
            // ends at 310, leaving a 10 pixel margin in the 320-wide client area. The 3 pixel drop
            // lines the label's text up with the box's.
            label.SetBounds(10, top + 3, 90, 20);
            box.SetBounds(100, top, 210, 20);
            Controls.Add(label);
            Controls.Add(box);
        }

        public string IPAddress
        {
            get { return _ipAddress.Text; }
            set { _ipAddress.Text = value; }
        }

        public string MfpUrl
        {
            get { return _mfpUrl.Text; }
            set { _mfpUrl.Text = value; }
        }
    }
}
