/*
 * Turns an error code into a resource message by looking it up exactly in a static table. Any code
 * not in the table gets the general unusual-error message.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Windows.Data;
using CalnoTor;
using MiviTix.Properties;
using ZenleZa;

namespace MiviTix.ValueConverters
{
    /// <summary>
    /// Turns a label's error code into the message for it from the resources.
    /// </summary>
    internal class ErrorCodeValueConverter : IValueConverter
    {
        /// <summary>
        /// Keys must be distinct, or the initializer throws the first time the class is used. A
        /// code that combines several keys, such as a fatal code with a warning bit set, matches no
        /// key and gets the fallback.
        /// </summary>
        private static readonly Dictionary<uint, string> Messages = new Dictionary<uint, string>
        {
            { (uint)ControlCodes.GetLabelInformationalErrors, Resources.ReaderChecksumInvalidError },
            { PDIError.PRODUCTNUMBERINVALID, Resources.ProductNumberInvalid },
            { PDIError.HARDDATAPOINTTEMPERATUREINVALID, Resources.HardDataPointTemperatureInvalidError },
            { PDIError.ALERTTEMPERATUREINVALID, Resources.AlertTemperatureInvalidError },
            { PDIError.NEXTADDRESSINVALID, Resources.NextAddressInvalidError },
            { PDIError.HARDDATAPOINTCOUNTINVALID, Resources.HardDataPointCountInvalidError },
            { PDIError.SERIALNUMBERINVALID, Resources.SerialNumberInvalidError },
            { (uint)ControlCodes.NoDataPointsError, Resources.LabelNotActivatedError },
            { (uint)ControlCodes.ReceivingDateBeforeActivationError, Resources.ReceiptEarlierThanActivationDateError }
        };

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            string message;
            // The unboxing cast needs a boxed uint, so a null or a boxed int throws here instead
            // of reaching the fallback.
            return Messages.TryGetValue((uint)value, out message) ? message : Resources.UnusualError;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Binding is one way only.
            throw new NotSupportedException();
        }
    }
}
