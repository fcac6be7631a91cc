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
        }
    }
}
