/*
 * Checks the USB label path end to end. A built label memory is XOR-chained into a .psi file, with
 * .rxn and .pdf files beside it in a temporary folder. The file lookup, the firmware version read,
 * block decryption with its status events and the parse are then compared against a parse of the
 * plain memory.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using LanbeNo;
using VBTests;
using Xunit;
using ZenleZa;

namespace CSharpTests {
    public class USBLabelTests {
        /// <summary>
        /// The inverse of DecryptBlock's chain: every byte after the first is XOR-ed with the plain
        /// byte before it, across blocks.
        /// </summary>
        private static byte[] Encrypt(byte[] memory) {
            // The first byte is kept as it is. Each later byte is XOR-ed with the previous plain
            // byte, so memory 0x10, 0x22, 0x33 becomes 0x10, 0x32, 0x11, and decryption XORs each
            // byte with the one it just recovered.
            byte[] psi = (byte[])memory.Clone();
            for (int i = 1; i < memory.Length; i++) {
                psi[i] = (byte)(memory[i] ^ memory[i - 1]);
            }
            return psi;
        }

        [Fact]
        public void LabelDriveFilesReadBack() {
            LabelImage image = new LabelImage { Serial = "US0001" };
            image.SetAlert(true, 10m, true, false, 15);
            for (int i = 0; i < 35; i++) {
                // i % 7 - 1.5 runs from -1.5 to 4.5, five times over the 35 points.
                image.AddPoint(i % 7 - 1.5m, 2);
            }
            image.AddMark();
            byte[] memory = image.Build();
            string drive = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName;
            File.WriteAllBytes(Path.Combine(drive, "US0001.psi"), Encrypt(memory));
            // The trailing newline checks that the version text is trimmed before it is parsed.
            File.WriteAllText(Path.Combine(drive, "US0001.rxn"), "1.4.2\n");
            File.WriteAllText(Path.Combine(drive, "US0001.pdf"), "%PDF-1.4");

            FileInfo pdf = null, psi = null, rxn = null;
            Assert.True(WeldaRioUSBLabelInterface.GetDataFiles(drive, ref pdf, ref psi, ref rxn));
            VersionNumber version = WeldaRioUSBLabelInterface.ReadFirmwareVersion(rxn);
            // The text has no fourth part, so Revision is -1 and is clamped to 0.
            Assert.Equal(new byte[] { 1, 4, 2, 0 }, new[] { version.MajorVersion, version.MinorVersion, version.BuildNumber, version.BetaBuild });

            WeldaRioUSBLabelInterface usbLabel = new WeldaRioUSBLabelInterface();
            List<int> blocks = new List<int>();
            usbLabel.UpdateStatus += (sender, e) => blocks.Add(e.AdditionalStatus);
            RawLabel raw = null;
            Assert.Equal(0u, usbLabel.ReadRawLabel(psi, ref raw));
            // One event per 64-byte block, counted from 1, so the file holds four blocks.
            Assert.Equal(new[] { 1, 2, 3, 4 }, blocks);

            Label label, expected;
            Assert.Equal(0u, raw.Parse(out label));
            // The expected label is parsed straight from the plain memory, so any decryption error
            // shows up in RawData.
            LabelImage.ToRawLabel(memory).Parse(out expected);
            Assert.Equal("US0001", label.SerialNumber);
            Assert.Equal(expected.RawData, label.RawData);
            Assert.Equal(expected.DataPoints.Select(p => p.Temperature), label.DataPoints.Select(p => p.Temperature));
            // The mark follows the 35th point, whose index is 34.
            Assert.Equal(new short[] { 34 }, label.Marks.Select(m => m.Index));

            File.Delete(Path.Combine(drive, "US0001.pdf"));
            // A missing .pdf alone makes the lookup fail.
            Assert.False(WeldaRioUSBLabelInterface.GetDataFiles(drive, ref pdf, ref psi, ref rxn));
        }

        [Fact]
        public void NoLabelDriveIsFoundHere() {
            List<ConnectedDeviceInfo> devices = new List<ConnectedDeviceInfo>();
            // Expects a machine with no label drive: status 0 and an empty device list.
            Assert.Equal(0u, new WeldaRioUSBLabelInterface().GetDeviceStatus(devices));
            Assert.Empty(devices);
        }
    }
}
