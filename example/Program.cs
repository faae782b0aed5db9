/*
 * Polls the devices through the device interface. For each listed label it fetches an XML report
 * and, separately, the parsed label for an Excel report, and writes both into the output folder.
 * When asked, it clears the reader after all labels have been handled.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using CalnoTor;
using MSExcelExport;
using ZenleZa;

namespace Example
{
    /// <summary>
    /// Does what the program's Download tab does, through the device interface: lists the devices
    /// and labels found, writes each label's XML report and Excel report into the folder given,
    /// prints each label's code, and clears the reader when asked.
    /// </summary>
    internal static class Program
    {
        private static int Main(string[] args)
        {
            if (args.Length < 1)
            {
                Console.Error.WriteLine("usage: Example.exe <output folder> [--clear]");
                // Exit code 2 marks a usage error. A finished run returns 0 whatever codes the
                // device calls printed.
                return 2;
            }
            // CreateDirectory also makes missing parent folders and does nothing if the folder
            // exists. FullName gives the writes below an absolute path.
            string folder = Directory.CreateDirectory(args[0]).FullName;
            WeldaRioDeviceInterface device = WeldaRioDeviceInterface.Instance;
            ExcelExporter excelExporter = new ExcelExporter();

            List<ConnectedDeviceInfo> devices = new List<ConnectedDeviceInfo>();
            uint status = device.GetDeviceStatus(devices);
            Console.WriteLine("GetDeviceStatus: 0x{0:X8}, {1} device(s)", status, devices.Count);
            foreach (ConnectedDeviceInfo info in devices)
            {
                string deviceNameAndVersion = string.Format("{0} {1}.{2}.{3}", info.DeviceType, info.DeviceVersion.MajorVersion,
                    info.DeviceVersion.MinorVersion, info.DeviceVersion.BuildNumber);
                Console.WriteLine("{0}: {1} label(s)", deviceNameAndVersion, info.LabelInformation.Length);
                foreach (LabelInformation labelInfo in info.LabelInformation)
                {
                    string xml;
                    // The XML's code is only printed. A null xml writes no file.
                    uint code = device.GetLabelXML(labelInfo, DateTime.UtcNow, out xml);
                    Console.WriteLine("  label {0}: code 0x{1:X8}", labelInfo.SerialNumber, code);
                    if (xml != null)
                    {
                        File.WriteAllText(Path.Combine(folder, labelInfo.SerialNumber + ".xml"), xml);
                    }

                    // The Download tab's report: Celsius, zoom tool and PQI on.
                    Label label;
                    // Only the fatal bits are checked. A label whose code carries warnings or
                    // checksum and download flags still gets an Excel report, because GetLabel ORs
                    // the download code and the parse code together.
                    if ((device.GetLabel(labelInfo, out label) & (uint)ControlCodes.FatalErrors) == 0)
                    {
                        label.ReceivingInfo.SetReceivingDateTime(DateTime.UtcNow);
                        label.Statistics.GenerateStatisticsAndExcursions(label);
                        // The Excel file is named after the parsed label's serial number, and the
                        // device name and version string is passed into the report.
                        excelExporter.ExportLabel(label, TimeZoneInfo.Local, Path.Combine(folder, label.SerialNumber + ".xls"),
                            true, true, true, deviceNameAndVersion);
                    }
                }
            }

            // Contains looks at every argument, so the switch is found in any position, but only
            // as an exact, case-sensitive match.
            if (args.Contains("--clear"))
            {
                // Clearing comes after every label has been fetched, so each report is written
                // before the reader is emptied.
                Console.WriteLine("ClearReader: 0x{0:X8}", device.ClearReader());
            }
            excelExporter.Dispose();
            device.Dispose();
            return 0;
        }
    }
}
