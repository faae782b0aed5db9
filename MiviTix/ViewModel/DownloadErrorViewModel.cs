namespace MiviTix.ViewModel
{
    /// <summary>
    /// One label's error after a download: the label's serial number and the code.
    /// </summary>
    internal class DownloadErrorViewModel : ViewModelBase
    {
        public string SerialNumber { get; set; }
        public uint ErrorCode { get; set; }
    }
}
