using SensorConfigurationTool.ViewModels;

namespace SensorConfigurationTool.SensorViews
{
    /// <summary>
    /// Interaction logic for TempHumidity_View.xaml
    /// </summary>
    public partial class TempHumidity_View
    {
        public TempHumidity_View()
        {
            // The readout, chart and calibration controls exist only after this call returns.
            InitializeComponent();
            Loaded += (sender, e) => ((TempHumidityVM)DataContext).TempViewLoadedCommand.Execute(TempChartLegend);
        }

        /// <summary>
        /// Converts the calibration temperatures when the user switches between Celsius and
        /// Fahrenheit; the first selection, made by the binding, converts nothing.
        /// </summary>
        private void cbTemperatureCalDegreeType_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e)
        {
            if (e.RemovedItems.Count > 0)
                ((TempHumidityVM)DataContext).TempCalDegreeTypeChangedCommand.Execute(null);
        }
    }
}
