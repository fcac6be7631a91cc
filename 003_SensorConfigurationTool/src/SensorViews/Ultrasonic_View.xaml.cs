/*
 * Builds the ultrasonic sensor view from its markup; the code-behind does nothing beyond loading
 * the components.
 */
using System.Windows;
using System.Windows.Controls;
using DevExpress.Xpf.Charts;
using System.Diagnostics.Contracts;

namespace SensorConfigurationTool.SensorViews
{
    /// <summary>
    /// Interaction logic for Ultrasonic_View.xaml
    /// </summary>
    public partial class Ultrasonic_View
    {
        public Ultrasonic_View()
        {
            InitializeComponent();
        }
    }
}
