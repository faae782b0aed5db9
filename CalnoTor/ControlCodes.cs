using ZenleZa;

namespace CalnoTor
{
    /// <summary>
    /// The codes that GetDeviceStatus, GetLabel and ClearReader return: the label model's codes (a
    /// fatal code in bits 24-27, a warning in bits 20-23, checksum and download flags in bits 28-30
    /// with a block index in the low bits), and the program's own in bits 16-19.
    /// </summary>
    public enum ControlCodes : uint
    {
        OK = PDIError.SUCCESS,
        TooManyReadersDetected = PDIError.TOOMANYREADERSCONNECTED,
        NoReadersDetected = PDIError.DEVICENOTCONNECTED,
        FatalErrors = PDIError.FATALERRORMASK,
        GetLabelWarnings = 0x00F00000u,
        GetLabelInformationalErrors = PDIError.CHECKSUMINVALIDMASK | PDIError.DOWNLOADERROR,
        DeviceTurnOffFailed = 0x00010000u,
        CalculationsFailed = 0x00020000u,
        NoDataPointsError = 0x00040000u,
        ReceivingDateBeforeActivationError = 0x00080000u
    }
}
