/*
 * Defines the sensor kinds the tool handles and, for each kind, the graph quantities that can be
 * chosen. Every member carries a Description attribute whose text can be read through reflection
 * for display.
 */
using System.ComponentModel;

namespace SensorConfigurationTool
{
    /// <summary>
    /// None is declared last, so its value is 5 and default(DeviceType) is TempHumidity rather than
    /// None.
    /// </summary>
    public enum DeviceType
    {
        [Description("Temp & Humidity")]
        TempHumidity,
        [Description("Vibration")]
        Vibration,
        [Description("GPS")]
        GPS,
        [Description("Ultrasonic")]
        Ultrasonic,
        [Description("T-GAGE")]
        TGAGE,
        [Description("None")]
        None,
    }

    [System.Flags]
    public enum TempHumidityGraphTypesEnum
    {
        [Description("Temperature (C)")]
        TempC = 0,
        [Description("Temperature (F)")]
        TempF = 1,
        [Description("Humidity")]
        Humidity = 2
    }

    [System.Flags]
    public enum VibGraphTypesEnum
    {
        [Description("Velocity (in/s)")]
        VelInInches = 0,
        [Description("Velocity (mm/s)")]
        VelInMm = 1,
        [Description("Acceleration (G)")]
        Acceleration = 2,
        [Description("High-Frequency RMS (G)")]
        HiFrqRMS = 3,
        /// <summary>
        /// Unlike the temperature/humidity and T-GAGE enums, Fahrenheit (4) comes before Celsius
        /// (5) here, so a unit's numeric position is not the same across graph enums.
        /// </summary>
        [Description("Temperature (F)")]
        TempF = 4,
        [Description("Temperature (C)")]
        TempC = 5
    }

    /// <summary>
    /// Members pair Celsius then Fahrenheit for each quantity, so value / 2 picks the quantity and
    /// value % 2 picks the unit. For HighTempF = 5, 5 / 2 = 2 gives high and 5 % 2 = 1 gives
    /// Fahrenheit.
    /// </summary>
    [System.Flags]
    public enum TGAGEGraphTypesEnum
    {
        [Description("Temperature (C)")]
        TempC = 0,
        [Description("Temperature (F)")]
        TempF = 1,
        [Description("Ambient Temperature (C)")]
        AmbientTempC = 2,
        [Description("Ambient Temperature (F)")]
        AmbientTempF = 3,
        [Description("High Temperature (C)")]
        HighTempC = 4,
        [Description("High Temperature (F)")]
        HighTempF = 5,
        [Description("Low Temperature (C)")]
        LowTempC = 6,
        [Description("Low Temperature (F)")]
        LowTempF = 7,
    }

    [System.Flags]
    public enum GPSGraphTypesEnum
    {
        [Description("Latitude / Longitude")]
        LatLon = 0,
        [Description("Altitude")]
        Altitude = 1,
        [Description("# Satellites")]
        NumSatellites = 2,
    }
}
