/*
 * Once settings load, a null or empty SaveFolder is filled with a "WeldaRio Labels" folder under
 * the user's documents.
 */
using System;
using System.IO;

namespace MiviTix.Properties
{
    internal sealed partial class Settings
    {
        public Settings()
        {
            SettingsLoaded += (sender, e) =>
            {
                if (string.IsNullOrEmpty(SaveFolder))
                {
                    SaveFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "WeldaRio Labels");
                }
            };
        }
    }
}
