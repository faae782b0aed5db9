using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace LanbeNo {
    /// <summary>
    /// Hidden form that receives Windows' device-change messages and tells the USB label interface
    /// when a drive arrives or leaves.
    /// </summary>
    internal class USBLabelDetectionForm : Form {
        private const int WM_DEVICECHANGE = 0x0219;
        private const int DBT_DEVICEARRIVAL = 0x8000;
        private const int DBT_DEVICEREMOVECOMPLETE = 0x8004;
        private const int DBT_DEVTYP_VOLUME = 0x0002;

        private readonly WeldaRioUSBLabelInterface _usbLabelInterface;

        public USBLabelDetectionForm(WeldaRioUSBLabelInterface usbLabelInterface) {
            _usbLabelInterface = usbLabelInterface;
            ShowInTaskbar = false;
        }

        protected override void WndProc(ref Message m) {
            base.WndProc(ref m);
            // The message's header names the device type after its size.
            if (m.Msg != WM_DEVICECHANGE || m.LParam == IntPtr.Zero || Marshal.ReadInt32(m.LParam, 4) != DBT_DEVTYP_VOLUME) {
                return;
            }
            if (m.WParam.ToInt32() == DBT_DEVICEARRIVAL) {
                _usbLabelInterface.OnDeviceConnected();
            } else if (m.WParam.ToInt32() == DBT_DEVICEREMOVECOMPLETE) {
                _usbLabelInterface.OnDeviceDisconnected();
            }
        }
    }
}
