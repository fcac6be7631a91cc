/*
 * Code-behind for a WPF user control that only loads its markup-defined layout when constructed.
 */
using System.Windows.Controls;
using System.Windows;
using FontAwesome.WPF;



namespace SensorConfigurationTool.TabControlViews
{
    /// <summary>
    /// Interaction logic for Settings_View.xaml
    /// </summary>
    public partial class Settings_View : UserControl
    {     

        public Settings_View()
        {
            // Named elements from the markup stay null until this call runs.
            InitializeComponent();
        }       

    }
}
