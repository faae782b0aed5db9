/*
 * Runs the device interface singleton against label memories written as files into a temporary
 * folder named by an environment variable. Each test rewrites that folder, polls the device
 * status, then checks GetLabel, GetLabelXML or ClearReader. Parallel runs are turned off because
 * every test shares the singleton and the folder.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using CalnoTor;
using VBTests;
using Xunit;
using ZenleZa;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace CSharpTests {
    /// <summary>
    /// Runs the device interface with the reader stand-in, whose labels are the files of one folder.
    /// </summary>
    public class DeviceInterfaceTests {
        /// <summary>
        /// As a static initializer it runs once, before any test here reads Folder, so the
        /// environment variable is already set when the first test runs.
        /// </summary>
        private static readonly string Folder = CreateReaderFolder();

        private static string CreateReaderFolder() {
            // A random name keeps each run apart from folders left by earlier runs.
            string folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName;
            Environment.SetEnvironmentVariable("WELDARIO_READER_FOLDER", folder);
            return folder;
        }

        /// <summary>
        /// Puts these label memories on the reader and returns the labels it lists.
        /// </summary>
        private static LabelInformation[] UseLabels(params byte[][] memories) {
            // Old files are deleted first, so only this call's memories are listed. The tests
            // index the returned labels in the order the memories were passed.
            foreach (string file in Directory.GetFiles(Folder)) {
                File.Delete(file);
            }
            for (int i = 0; i < memories.Length; i++) {
                File.WriteAllBytes(Path.Combine(Folder, "label" + i + ".bin"), memories[i]);
            }
            List<ConnectedDeviceInfo> devices = new List<ConnectedDeviceInfo>();
            // Status 0 and exactly one device are required. Assert.Single fails otherwise and
            // returns that device.
            Assert.Equal(0u, WeldaRioDeviceInterface.Instance.GetDeviceStatus(devices));
            return Assert.Single(devices).LabelInformation;
        }

        private static LabelImage AlertedImage() {
            LabelImage image = new LabelImage { Serial = "DV0042" };
            image.SetAlert(true, 8m, true, true, 10);
            // Six points, each one step long. Two of them, 9 and 9.5, are above the top alert
            // limit of 8, and the tests below read these values back.
            foreach (decimal t in new[] { 5m, 6m, 9m, 9.5m, 7m, 4m }) {
                image.AddPoint(t, 1);
            }
            return image;
        }

        [Fact]
        public void GetLabelGivesTheLabelItsFileHolds() {
            LabelInformation[] labels = UseLabels(new LabelImage().Build(), AlertedImage().Build());

            List<int> blocks = new List<int>();
            // The status events collected here must carry 1, 2 and 3 for this label.
            EventHandler<UpdateStatusEventArgs> onStatus = (sender, e) => blocks.Add(e.AdditionalStatus);
            WeldaRioDeviceInterface.Instance.UpdateStatus += onStatus;
            Label label;
            uint status = WeldaRioDeviceInterface.Instance.GetLabel(labels[1], out label);
            // The handler is removed right after the call, so later tests do not add to this list.
            WeldaRioDeviceInterface.Instance.UpdateStatus -= onStatus;

            Assert.Equal((uint)ControlCodes.OK, status);
            Assert.Equal(new[] { 1, 2, 3 }, blocks);

            Assert.Equal("DV0042", label.SerialNumber);
            Assert.Equal(new[] { 5m, 6m, 9m, 9.5m, 7m, 4m }, label.DataPoints.Select(p => p.Temperature));
            Assert.Equal(8m, label.Header.TopAlert.TemperatureLimit);
        }

        [Fact]
        public void GetLabelXMLReportsTheLabel() {
            LabelInformation[] labels = UseLabels(AlertedImage().Build());
            // A fixed UTC receipt time lets the report's ReceiptDateTime be compared exactly.
            DateTime receipt = new DateTime(2026, 3, 2, 9, 0, 0, DateTimeKind.Utc);

            string xml;
            Assert.Equal(0u, WeldaRioDeviceInterface.Instance.GetLabelXML(labels[0], receipt, out xml));

            XElement report = XElement.Parse(xml);
            Assert.Equal("DV0042", (string)report.Element("Label").Attribute("SerialNumber"));
            Assert.Equal(receipt, (DateTime)report.Element("Label").Attribute("ReceiptDateTime"));
            // Of the six points, 9.5 is the highest, so it is the report's maximum.
            Assert.Equal("9.5", (string)report.Element("Statistics").Attribute("MaximumTemperature"));
            // The run above 8 yields exactly one alert event.
            Assert.Single(report.Element("AlertEvents").Elements());
            Assert.Equal(6, report.Element("TemperatureLog").Elements("Point").Count());
        }

        [Fact]
        public void ShortMemoryGivesItsFatalCodeAndNoXML() {
            // Only the first 64 bytes are kept, too little for the parse.
            LabelInformation[] labels = UseLabels(AlertedImage().Build().Take(64).ToArray());

            string xml;
            // This is the overload without a receipt time.
            uint status = WeldaRioDeviceInterface.Instance.GetLabelXML(labels[0], out xml);

            // Only the fatal bits are compared, so other flags in the code do not affect the
            // result.
            Assert.Equal(PDIError.LABELDATAINSUFFICIENT, status & (uint)ControlCodes.FatalErrors);
            Assert.Null(xml);
        }

        [Fact]
        public void ClearReaderEmptiesTheLabelList() {
            UseLabels(new LabelImage().Build(), AlertedImage().Build());

            Assert.Equal(0u, WeldaRioDeviceInterface.Instance.ClearReader());

            List<ConnectedDeviceInfo> devices = new List<ConnectedDeviceInfo>();
            Assert.Equal(0u, WeldaRioDeviceInterface.Instance.GetDeviceStatus(devices));
            // After clearing, the device is still listed but holds no labels.
            Assert.Empty(Assert.Single(devices).LabelInformation);
        }
    }
}
