/*
 * Settings tab view model. Each property reads and writes Properties.Settings.Default directly and
 * raises no change notification. Values are held in memory until the settings are saved, which
 * MainWindowViewModel.PrepareForShutdown does. The selected time zone is cached in a static field
 * shared by all instances. The commands browse for the save folder and blank one of four custom
 * field values.
 */
using System;
using System.Collections.ObjectModel;
using System.Windows.Input;
using ZenleZa;
using MiviTix.Properties;
using System.Windows;
using System.Windows.Forms;
using ZenleZa.Communication;

namespace MiviTix.ViewModel
{
    internal class SettingsViewModel : ViewModelBase
    {
        public bool IsFahrenheitSelected
        {
            get 
            {
                return Settings.Default.IsApplicationDisplayFahrenheitEnabled; 
            }
            set
            {
                Settings.Default.IsApplicationDisplayFahrenheitEnabled = value;
            }
        }

        /// <summary>
        /// A language choice; Id is its position in the names list built by the constructor.
        /// </summary>
        public struct LanguageSettings
        {
            public string Name { get; set; }
            public byte Id { get; set; }
        }
        public Collection<LanguageSettings> Languages { get; private set; }
        public ReadOnlyCollection<TimeZoneInfo> TimeZones { get; private set; }

        public byte SelectedLanguage
        {
            get 
            {
                return Settings.Default.Language; 
            }
            set
            {
                Settings.Default.Language = value;
            }
        }
        
        /// <summary>
        /// Loaded lazily on first read and then reused, even if the stored ID changes later.
        /// </summary>
        static TimeZoneInfo _selectedTimeZone;
        public static TimeZoneInfo SelectedTimeZone
        {
            get 
            {
                if (_selectedTimeZone == null)
                {
                    //if the time zone has never been set, default to the current timezone
                    if (String.IsNullOrEmpty(Settings.Default.TimeZoneID))
                    {
                        // Uses the local zone's ID; an unknown stored ID in the other branch makes
                        // FindSystemTimeZoneById throw TimeZoneNotFoundException.
                        _selectedTimeZone = TimeZoneInfo.FindSystemTimeZoneById(TimeZoneInfo.Local.Id);
                    }
                    else
                    {
                        _selectedTimeZone = TimeZoneInfo.FindSystemTimeZoneById(Settings.Default.TimeZoneID); 
                    }
                }

                return _selectedTimeZone; 
            }
            set
            {
                // The value must be non-null, because its Id is written to the settings straight
                // away.
                _selectedTimeZone = value;
                Settings.Default.TimeZoneID = _selectedTimeZone.Id;
            }
        }

        public bool IsPQIEnabled
        {
            get
            {
                return Settings.Default.IsPQIEnabled;
            }
            set
            {
                Settings.Default.IsPQIEnabled = value;
            }
        }

        public bool IsZoomToolEnabled
        {
            get
            {
                return Settings.Default.IsZoomToolEnabled;
            }
            set
            {
                Settings.Default.IsZoomToolEnabled = value;
            }
        }

        ICommand _browseForSaveFolderCommand;
        public ICommand BrowseForSaveFolderCommand
        {
            get { return _browseForSaveFolderCommand; }
        }

        ICommand _clearCustomFieldCommand;
        public ICommand ClearCustomFieldCommand
        {
            get { return _clearCustomFieldCommand; }
        }

        public CustomFieldViewModel CustomField1 { get; private set; }
        public CustomFieldViewModel CustomField2 { get; private set; }
        public CustomFieldViewModel CustomField3 { get; private set; }
        public CustomFieldViewModel CustomField4 { get; private set; }

        public string ApplicationVersion { get; private set; }

        public SettingsViewModel()
        {
            Languages = new Collection<LanguageSettings>();

            string[] names = new string[] { "English" };
            // The byte counter gives each name its index as Id, so English is 0.
            for (byte i = 0; i < names.Length; i++)
            {
                LanguageSettings tempLanguage = new LanguageSettings { Name = names[i], Id = i };
                Languages.Add(tempLanguage);
            }

            base.DisplayName = "Settings";

            TimeZones = TimeZoneInfo.GetSystemTimeZones();

            ApplicationVersion = SharedApplicationInfo.ApplicationName + Environment.NewLine + "Version " + Utility.ApplicationVersion;
            
            // The command ignores its parameter and discards whether a folder was picked.
            _browseForSaveFolderCommand = new RelayCommand(
                (param) =>  SettingsViewModel.BrowseForSaveFolder("Please select the location for saved data files.")
                                                            );

            _clearCustomFieldCommand = new RelayCommand((arg) => ClearCustomField(arg));

            // The numbers match the "1" to "4" arguments accepted by ClearCustomField.
            CustomField1 = new CustomFieldViewModel(1);
            CustomField2 = new CustomFieldViewModel(2);
            CustomField3 = new CustomFieldViewModel(3);
            CustomField4 = new CustomFieldViewModel(4);
            
        }

        /// <summary>
        /// Starts at the saved folder and writes a new one only on OK. It returns true only when
        /// the folder setting was changed.
        /// </summary>
        public static bool BrowseForSaveFolder(string instructions)
        {
            FolderBrowserDialog fbd = new FolderBrowserDialog();
            fbd.Description = instructions;
            fbd.SelectedPath = Settings.Default.SaveFolder;            

            DialogResult result = fbd.ShowDialog();

            if(result == DialogResult.OK)
            {
                Settings.Default.SaveFolder = fbd.SelectedPath;
                return true;
            }
            return false;

        }

        private static void ClearCustomField(object arg)
        {
            // Any argument that is not one of the strings "1" to "4", including null or a
            // non-string, matches no case and changes nothing.
            switch(arg as string)
            {
                case "1":
                    Settings.Default.CustomField1Value = "";
                    break;
                case "2":
                    Settings.Default.CustomField2Value = "";
                    break;
                case "3":
                    Settings.Default.CustomField3Value = "";
                    break;
                case "4":
                    Settings.Default.CustomField4Value = "";
                    break;
            }
        }
    }
}
