/*
 * Wraps one label-information object for display. It adds receipt, shipping and custom fields,
 * fixed device details, and a selection flag that raises change notification.
 */
using System;

namespace MiviTix.ViewModel
{
    internal class LabelInformationViewModel : ViewModelBase
    {
        ZenleZa.LabelInformation _labelInfo;
        private bool _isSelected;

        public DateTime ReceiptDateTime { get; set; }
        public string ReceiptLocation { get; set; }
        public string PulpTemperature { get; set; }
        public string ShipperName { get; set; }
        public string PONumber { get; set; }
        public string SalesOrderNumber { get; set; }
        public string CustomField1 { get; set; }
        public string CustomField2 { get; set; }
        public string CustomField3 { get; set; }
        public string CustomField4 { get; set; }
        public ZenleZa.DeviceType DeviceType { get; private set; }
        public string DeviceNameAndVersion { get; private set; }


        /// <summary>
        /// The receipt and custom fields are not filled from labelInfo here; they start empty until
        /// set.
        /// </summary>
        public LabelInformationViewModel(ZenleZa.LabelInformation labelInfo, ZenleZa.DeviceType devType, string deviceNameAndVersion)
        {
            _labelInfo = labelInfo;
            DeviceType = devType;
            DeviceNameAndVersion = deviceNameAndVersion;
        }

        public string SerialNumber
        {
            // Read straight through to the wrapped object, so this view model adds no copy.
            get { return _labelInfo.SerialNumber; }
        }

        public ZenleZa.LabelInformation LabelInformation
        {
            get { return _labelInfo; }
        }


        public bool IsSelected
        {
            get
            {
                return _isSelected;
            }
            set
            {
                // An unchanged value returns early, so bindings are notified only on a real
                // change.
                if (value == _isSelected)
                {
                    return;
                }

                _isSelected = value;
                this.OnPropertyChanged("IsSelected");  // Notify
            }
        }
    }
}
