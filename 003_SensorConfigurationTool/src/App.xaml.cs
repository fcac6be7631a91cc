using System.Windows;

namespace SensorConfigurationTool
{
    public partial class App : Application
    {
    }
}
