using MiviTix.Properties;

namespace MiviTix.ViewModel
{
    /// <summary>
    /// One of the four custom receiving fields; its name is kept in the settings.
    /// </summary>
    internal class CustomFieldViewModel : ViewModelBase
    {
        private readonly string _nameSetting;

        public CustomFieldViewModel(int number)
        {
            _nameSetting = "CustomField" + number + "Name";
        }

        public string Name
        {
            get { return (string)Settings.Default[_nameSetting]; }
            set
            {
                Settings.Default[_nameSetting] = value;
                OnPropertyChanged("Name");
            }
        }
    }
}
