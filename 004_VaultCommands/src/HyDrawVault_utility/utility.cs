using System;
using System.Reflection;
using Microsoft.Win32;

namespace HyDrawVault_utility
{
    /// <summary>
    /// The add-in's settings, read from HKCU keyAdrs_EN when constructed, one registry value per
    /// property under the property's name.
    /// </summary>
    public class utility
    {
        /// <summary>
        /// The add-in's settings key under HKEY_CURRENT_USER.
        /// </summary>
        private const string keyAdrs_EN = @"Software\VEST\HyDraw\R2026\HyDraw-9101:409\HyDrawVariable";

        public string UserName { get; set; } = "";
        public string Password { get; set; } = "";
        /// <summary>'^'-separated names used before; the last one is current.</summary>
        public string ServerName { get; set; } = "";
        /// <summary>'^'-separated vault names used before; the last one is current.</summary>
        public string VaultVersion { get; set; } = "";
        public bool WindowsAuthentication { get; set; }
        public bool AutoLogin { get; set; }
        public string VaultUserManual { get; set; } = "";
        /// <summary>Options form, Filter tab: the revision table lists only the newest version of each revision.</summary>
        public bool LatestVersionOfEachRevision { get; set; }
        /// <summary>Options form, Content tab: '^'-separated states whose versions the revision table lists; empty lists all.</summary>
        public string ContentStates { get; set; } = "";

        public utility()
        {
            // A missing key or value keeps the default, so a first start reads empty settings.
            try
            {
                using (RegistryKey key = Registry.CurrentUser.OpenSubKey(keyAdrs_EN))
                {
                    if (key == null) return;
                    foreach (PropertyInfo prop in GetType().GetProperties())
                    {
                        object value = key.GetValue(prop.Name);
                        if (value != null)
                            prop.SetValue(this, prop.PropertyType == typeof(bool) ? (object)(Convert.ToString(value) == "1" || Convert.ToString(value).Equals("True", StringComparison.OrdinalIgnoreCase)) : Convert.ToString(value));
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>Writes every property back to the registry.</summary>
        public void Save()
        {
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(keyAdrs_EN))
            {
                foreach (PropertyInfo prop in GetType().GetProperties())
                    key.SetValue(prop.Name, Convert.ToString(prop.GetValue(this)));
            }
        }
    }
}
