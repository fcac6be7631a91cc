/*
 * Builds the T-GAGE sensor view and, once it loads, passes its temperature chart legend to the
 * view model's load command.
 */
using SensorConfigurationTool.ViewModels;
using System.Windows.Controls;

namespace SensorConfigurationTool.SensorViews
{
    /// <summary>
    /// Interaction logic for T-GAGE_View.xaml
    /// </summary>
    public partial class T_GAGE_View
    {
        public T_GAGE_View()
        {
            InitializeComponent();
            // Loaded can fire again whenever the view re-enters the visual tree, rerunning the
            // command.
            Loaded += (sender, e) => ((T_GAGEVM)DataContext).TempViewLoadedCommand.Execute(TempChartLegend);
        }
    }
}
