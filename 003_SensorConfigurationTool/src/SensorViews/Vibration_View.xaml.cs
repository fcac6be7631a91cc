/*
 * Builds the vibration sensor view from its markup, with no code-behind logic beyond component
 * loading.
 */
using System.Windows;
using System.Windows.Controls;
using DevExpress.Xpf.Charts;

namespace SensorConfigurationTool.SensorViews
{
    /// <summary>
    /// Interaction logic for Vibration_View.xaml
    /// </summary>
    public partial class Vibration_View
    {
        public Vibration_View()
        {
            InitializeComponent();
        }
    }
}
