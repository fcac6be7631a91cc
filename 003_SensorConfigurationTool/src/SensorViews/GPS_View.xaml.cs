/*
 * Builds the GPS sensor view from its markup and gives the map's OpenStreetMap tile requests a
 * fixed user agent.
 */
using System.Diagnostics.Contracts;
using System.Windows;
using System.Windows.Controls;
using DevExpress.Xpf.Charts;
using DevExpress.Xpf.Map;
using System.Windows.Threading;

namespace SensorConfigurationTool.SensorViews
{
    /// <summary>
    /// Interaction logic for GPS_View.xaml
    /// </summary>
    public partial class GPS_View
    {
        public GPS_View()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Runs for each web request the OpenStreetMap provider raises and replaces that request's
        /// user agent with the string below.
        /// </summary>
        private void OpenStreetMapDataProvider_WebRequest(object sender, DevExpress.Xpf.Map.MapWebRequestEventArgs e)
        {
            e.UserAgent = "Northwind Instruments Sensor Configuration Software";
        }
    }
}
