/*
 * Wraps a reader interface and a USB label interface behind one process-wide instance. Connection,
 * disconnection and status events from both sources are re-raised through this object's own
 * events, with itself as sender. Status queries ask the reader before the USB label device. Label
 * XML is built from a label fetched by GetLabel, then stamped with a receipt time and statistics.
 * Disposal releases the reader.
 */
using System;
using System.Collections.Generic;
using ZenleZa;
using LanbeNo;
using GaldeLin;

namespace CalnoTor
{
    public partial class WeldaRioDeviceInterface : IDisposable
    {
        private const uint NO_ERROR = PDIError.SUCCESS;
        private const uint COMM_ERROR = PDIError.DEVICENOTCONNECTED;
        private const uint ALL_ERROR_MASK = PDIError.FATALERRORMASK;

        /// <summary>
        /// Created once, when the type is first used; the constructor is private, so Instance is
        /// the only way to reach it.
        /// </summary>
        private static readonly WeldaRioDeviceInterface _instance = new WeldaRioDeviceInterface();

        private WeldaRioDeviceInterface()
        {
            _usbLabelInterface = new WeldaRioUSBLabelInterface();
            _usbLabelInterface.UpdateStatus += OnUpdateStatus;
            _usbLabelInterface.DeviceDisconnected += OnDeviceDisconnected;
            _usbLabelInterface.DeviceConnected += OnDeviceConnected;

            // The reader instance can be null, in which case its events are not wired.
            _readerInterface = WeldaRioReaderInterface.Instance;
            if (_readerInterface != null)
            {
                _readerInterface.UpdateStatus += OnUpdateStatus;
                _readerInterface.DeviceDisconnected += OnDeviceDisconnected;
                _readerInterface.DeviceConnected += OnDeviceConnected;
            }
        }

        public static WeldaRioDeviceInterface Instance
        {
            get
            {
                return _instance;
            }
        }

        private WeldaRioReaderInterface _readerInterface;
        private WeldaRioUSBLabelInterface _usbLabelInterface;

        public event EventHandler<DeviceConnectionEventArgs> DeviceConnected;

        private void OnDeviceConnected(object sender, DeviceConnectionEventArgs e)
        {
            // Copying the delegate to a local means an unsubscribe between the null check and the
            // call cannot cause a null invocation.
            EventHandler<DeviceConnectionEventArgs> handler = DeviceConnected;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        public event EventHandler<DeviceConnectionEventArgs> DeviceDisconnected;

        private void OnDeviceDisconnected(object sender, DeviceConnectionEventArgs e)
        {
            EventHandler<DeviceConnectionEventArgs> handler = DeviceDisconnected;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        public event EventHandler<UpdateStatusEventArgs> UpdateStatus;

        private void OnUpdateStatus(object sender, UpdateStatusEventArgs e)
        {
            EventHandler<UpdateStatusEventArgs> handler = UpdateStatus;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        public uint GetDeviceStatus(List<ConnectedDeviceInfo> connectedDeviceInfo)
        {
            // A nonzero reader status is returned at once and the USB label device is not queried;
            // both calls receive the same list.
            uint status = _readerInterface.GetDeviceStatus(connectedDeviceInfo);
            if (status != NO_ERROR)
            {
                return status;
            }
            status = _usbLabelInterface.GetDeviceStatus(connectedDeviceInfo);
            return status;
        }

        public uint GetLabelXML(LabelInformation labelInfo, out string xml)
        {
            // With no receipt date given, DateTime.MinValue marked as UTC is passed on.
            return GetLabelXML(labelInfo, DateTime.SpecifyKind(DateTime.MinValue, DateTimeKind.Utc), out xml);
        }

        public uint GetLabelXML(LabelInformation labelInfo, DateTime receiptDate, out string xml)
        {
            xml = null;
            Label label = null;
            uint status = GetLabel(labelInfo, out label);

            // Only bits under the fatal mask stop the build; other nonzero bits are returned along
            // with the XML.
            if ((status & ALL_ERROR_MASK) != 0)
            {
                return status;
            }
            // Statistics are generated after the receiving time is set, and the XML is serialized
            // last, after both changes to the label.
            label.ReceivingInfo.SetReceivingDateTime(receiptDate);
            label.Statistics.GenerateStatisticsAndExcursions(label);
            xml = label.ToXml();
            return status;
        }

        public uint ClearReader()
        {
            uint status = _readerInterface.ClearReader();
            // A not-connected result counts as success, so clearing with no reader attached
            // returns NO_ERROR.
            if (status != NO_ERROR & status != COMM_ERROR)
            {
                return status;
            }
            return NO_ERROR;
        }

        #region IDisposable Support
        private bool disposedValue; // To detect redundant calls

        // IDisposable
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    if (_readerInterface != null)
                    {
                        _readerInterface.Dispose();
                    }
                }
            }
            // Set even when disposing is false, so later calls do nothing.
            disposedValue = true;
        }

        public void Dispose()
        {
            // Do not change this code.  Put cleanup code in Dispose(bool disposing) above.
            Dispose(true);
            // Skips finalization for this object once cleanup has run.
            GC.SuppressFinalize(this);
        }
        #endregion
    }
}
