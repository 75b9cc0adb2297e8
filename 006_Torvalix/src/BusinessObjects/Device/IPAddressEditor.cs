/*
 * Lets a property grid edit a device address through a modal dialog. When the dialog is confirmed,
 * a device URL is built from the entered address and path, and a temporary OsaDevice is refreshed
 * from that URL. Its identity and configuration values are then copied onto the OsaDevice being
 * edited, and its network address becomes the new property value. A missing context, provider or
 * editor service, or a cancelled dialog, falls back to the base editor.
 */
namespace Torvalix.BusinessObjects.Device
{
    using System;
    using System.Drawing.Design;
    using System.Windows.Forms.Design;
    using System.ComponentModel;

    public class IPAddressEditor : System.Drawing.Design.UITypeEditor
    {
        public override System.Drawing.Design.UITypeEditorEditStyle GetEditStyle(System.ComponentModel.ITypeDescriptorContext context)
        {
            if (context != null)
            {
                return System.Drawing.Design.UITypeEditorEditStyle.Modal;
            }
            return base.GetEditStyle(context);
        }

        public override object EditValue(System.ComponentModel.ITypeDescriptorContext context, System.IServiceProvider provider, object value)
        {
            if ((context != null) && (provider != null))
            {
                System.Windows.Forms.Design.IWindowsFormsEditorService editorService = (System.Windows.Forms.Design.IWindowsFormsEditorService)provider.GetService(typeof(System.Windows.Forms.Design.IWindowsFormsEditorService));
                if (editorService != null)
                {
                    IPAddressEditorForm editorForm = new IPAddressEditorForm();
                    // The incoming value must be a string or null for this cast.
                    editorForm.IPAddress = (string)value;
                    if (editorService.ShowDialog(editorForm) == System.Windows.Forms.DialogResult.OK)
                    {
                        string deviceUrl = "http://" + editorForm.IPAddress + ((editorForm.MfpUrl.IndexOf("/") == 0) ? editorForm.MfpUrl : ("/" + editorForm.MfpUrl));
                        OsaDevice device = new OsaDevice(new OsaConfigurations(deviceUrl, string.Empty, 1440, false, false, string.Empty, string.Empty));
                        device.RefreshDeviceInfo();
                        ((OsaDevice)context.Instance).SerialNumber = device.SerialNumber;
                        ((OsaDevice)context.Instance).ModelName = device.ModelName;
                        ((OsaDevice)context.Instance).MACAddress = device.MACAddress;
                        ((OsaDevice)context.Instance).Location = device.Location;
                        ((OsaDevice)context.Instance).ConfigSettings = device.ConfigSettings;
                        return device.NetworkAddress;
                    }
                }
            }
            return base.EditValue(context, provider, value);
        }
    }
}
