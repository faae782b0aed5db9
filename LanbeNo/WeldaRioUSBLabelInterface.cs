/*
 * Finds removable drives that carry a label and reports each as a connected label device, built
 * from the .pdf, .psi and .rxn files in its root folder. The constructor hands itself to a hidden
 * USBLabelDetectionForm. OnDeviceConnected and OnDeviceDisconnected turn into the public
 * connection events. GetDeviceStatus uses IsWeldaRioLabel and GetDataFiles to pick drives and
 * records each label's .psi file by serial number. DecryptBlock keeps a running XOR seed in fields
 * between calls, so blocks must be decrypted in order.
 */
using System;
using System.Collections.Generic;
using System.IO;
using ZenleZa;

namespace LanbeNo {
    public partial class WeldaRioUSBLabelInterface : IWeldaRioDeviceInterface {
        /// <summary>
        /// Maps a label serial number, the .psi file name without extension, to that .psi file;
        /// filled by GetDeviceStatus.
        /// </summary>
        private readonly Dictionary<string, FileInfo> _labelFileMap;

        public WeldaRioUSBLabelInterface() {
            _labelFileMap = new Dictionary<string, FileInfo>();
            var formDetectionForm = new USBLabelDetectionForm(this);
            formDetectionForm.Visible = false;
            // Reading Handle makes the hidden form create its window handle, although the form is
            // never shown.
            IntPtr handle = formDetectionForm.Handle;
        }

        #region IWeldaRioDeviceInterface Members

        public virtual event EventHandler<DeviceConnectionEventArgs> DeviceConnected;

        protected virtual void RaiseDeviceConnected(object sender, DeviceConnectionEventArgs e) {
            // Copying the delegate to a local first means an unsubscribe between the null check
            // and the call cannot leave a null to invoke.
            EventHandler<DeviceConnectionEventArgs> handler = DeviceConnected;
            if (handler != null) {
                handler(sender, e);
            }
        }

        public virtual event EventHandler<DeviceConnectionEventArgs> DeviceDisconnected;

        protected virtual void RaiseDeviceDisconnected(object sender, DeviceConnectionEventArgs e) {
            EventHandler<DeviceConnectionEventArgs> handler = DeviceDisconnected;
            if (handler != null) {
                handler(sender, e);
            }
        }

        public virtual event EventHandler<UpdateStatusEventArgs> UpdateStatus;

        protected virtual void RaiseUpdateStatus(object sender, UpdateStatusEventArgs e) {
            EventHandler<UpdateStatusEventArgs> handler = UpdateStatus;
            if (handler != null) {
                handler(sender, e);
            }
        }

        public void OnDeviceConnected() {
            RaiseDeviceConnected(this, new DeviceConnectionEventArgs(DeviceType.Label));
        }

        public void OnDeviceDisconnected() {
            RaiseDeviceDisconnected(this, new DeviceConnectionEventArgs(DeviceType.Label));
        }

        /// <summary>
        /// Appends to the caller's list without clearing it and returns 0 in every case; drives
        /// that fail either check are skipped silently.
        /// </summary>
        public virtual uint GetDeviceStatus(List<ConnectedDeviceInfo> deviceInfoList) {
            FileInfo psiFile = null;
            FileInfo rxnFile = null;
            FileInfo pdfFile = null;
            DriveInfo[] drives = DriveInfo.GetDrives();
            for (int i = 0; i < drives.Length; ++i) {
                DriveInfo drive = drives[i];
                if (IsWeldaRioLabel(drive)) {
                    if (GetDataFiles(drive.RootDirectory.FullName, ref pdfFile, ref psiFile, ref rxnFile)) {
                        ConnectedDeviceInfo info = new ConnectedDeviceInfo();

                        VersionNumber firmwareVersion = ReadFirmwareVersion(rxnFile);

                        info.DeviceType = DeviceType.Label;
                        info.DeviceVersion = firmwareVersion;
                        // The block count is the .psi length divided by RAWBLOCKSIZE with integer
                        // division, so a partial block is dropped; for a block size of 256, a
                        // 1000-byte file gives 3.
                        info.LabelInformation = new[] {
                            new LabelInformation(Path.GetFileNameWithoutExtension(psiFile.Name), null, (int)(psiFile.Length / RawLabel.RAWBLOCKSIZE))
                        };
                        deviceInfoList.Add(info);

                        // A later drive with the same serial overwrites the earlier entry.
                        _labelFileMap[info.LabelInformation[0].SerialNumber] = psiFile;
                    }
                }
            }
            return 0;
        }

        #endregion

        #region Internal Methods

        public static bool IsWeldaRioLabel(DriveInfo drive) {
            // IsReady is tested first, so VolumeLabel is never read on a drive that is not ready,
            // where reading it throws.
            return (drive.IsReady && (drive.VolumeLabel == "WELDARIO" || drive.VolumeLabel == "USB_LABEL") &&
                    drive.DriveType == DriveType.Removable);
        }

        /// <summary>
        /// Looks only at the top level of the root folder and needs exactly one file of each type;
        /// none or several of any type gives false. Refs set before a failing check stay set.
        /// </summary>
        public static bool GetDataFiles(string drive, ref FileInfo pdfFile, ref FileInfo psiFile, ref FileInfo rxnFile) {
            DirectoryInfo di = new DirectoryInfo(drive);
            FileInfo[] files = di.GetFiles("*.pdf");
            if (files.Length != 1) {
                return false;
            }
            pdfFile = files[0];
            files = di.GetFiles("*.psi");
            if (files.Length != 1) {
                return false;
            }
            psiFile = files[0];
            files = di.GetFiles("*.rxn");
            if (files.Length != 1) {
                return false;
            }
            rxnFile = files[0];
            return true;
        }

        #endregion

        #region Private Methods

        //This methods perform decryption of the supplied block of data.  It also
        //performs decryption on the relevant fields of the data-block header as
        //specified in the Label Specifications

        private unsafe void DecryptBlock(byte[] data, int* blockAddress, int* labelChecksum) {
            int i = 0;
            //SPECIAL CASE #1 From the Label Specification:
            //XORSeed = The first data-byte after the BlockAddress in the first block
            //          of the Data-Region of the Label
            if (_isFirstBlockRead) {
                // In the first block, the first byte is the seed and stays as it is; decryption
                // starts at the next byte.
                _currentXORSeed = data[0];
                i = 1;
            }

            //Get rest of data block

            for (; i < data.Length; i++) {
                data[i] ^= _currentXORSeed;
                // Each byte is XORed with the previous decrypted byte. For example, seed 0x10 and
                // byte 0x35 give 0x25, which is then the seed for the next byte.
                _currentXORSeed = data[i];
            }

            //Get Block Address
            *blockAddress ^= _currentXORSeed;
            // The XOR with a byte seed changes only the address's low 8 bits, and that low byte
            // becomes the next seed.
            _currentXORSeed = (byte)*blockAddress;
            //Get Checksum
            *labelChecksum ^= _currentXORSeed;
            // The seed left here carries into the next call, which chains the blocks together.
            _currentXORSeed = (byte)*labelChecksum;
        }

        private byte _currentXORSeed;
        /// <summary>
        /// When true, the next DecryptBlock call takes its seed from data[0] instead of the carried
        /// seed.
        /// </summary>
        private bool _isFirstBlockRead;

        #endregion
    }
}
