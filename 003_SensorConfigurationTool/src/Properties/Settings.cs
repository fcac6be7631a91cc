using System.Configuration;

namespace SensorConfigurationTool.Properties
{
    /// <summary>
    /// The serial settings last used, kept between runs in the user's settings file.
    /// </summary>
    public sealed class Settings : ApplicationSettingsBase
    {
        public static Settings Default { get; } = (Settings)Synchronized(new Settings());

        [UserScopedSetting, DefaultSettingValue("")]
        public string CommPort
        {
            get { return (string)this[nameof(CommPort)]; }
            set { this[nameof(CommPort)] = value; }
        }

        [UserScopedSetting, DefaultSettingValue("19200")]
        public int BaudRate
        {
            get { return (int)this[nameof(BaudRate)]; }
            set { this[nameof(BaudRate)] = value; }
        }

        [UserScopedSetting, DefaultSettingValue("None")]
        public string Parity
        {
            get { return (string)this[nameof(Parity)]; }
            set { this[nameof(Parity)] = value; }
        }

        [UserScopedSetting, DefaultSettingValue("False")]
        public bool SingleWire
        {
            get { return (bool)this[nameof(SingleWire)]; }
            set { this[nameof(SingleWire)] = value; }
        }
    }
}
