using ZenleZa;

namespace CalnoTor
{
    public partial class WeldaRioDeviceInterface
    {
        /// <summary>
        /// Downloads the label from the reader when it has a reader index, from the USB label when it
        /// has none, and parses it. The code is the download's and the parse's together; label stays
        /// null when nothing was downloaded.
        /// </summary>
        public uint GetLabel(LabelInformation labelInfo, out Label label)
        {
            label = null;
            RawLabel rawLabel = null;
            uint status = labelInfo.Index.HasValue
                ? _readerInterface.GetRawLabel(labelInfo, ref rawLabel)
                : _usbLabelInterface.GetRawLabel(labelInfo, ref rawLabel);
            if (rawLabel == null)
            {
                return status;
            }
            return status | rawLabel.Parse(out label);
        }
    }
}
