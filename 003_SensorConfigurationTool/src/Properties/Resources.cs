namespace SensorConfigurationTool.Properties
{
    /// <summary>
    /// The names the program files its data under.
    /// </summary>
    public static class Resources
    {
        public static string CompanyName => "Northwind Instruments";
        public static string ProductName => "Sensor Configuration Tool";
        public static string TemperatureCalibrationFile => "TemperatureCalibrationLog.csv";
    }
}
