using System.Windows.Controls;

namespace SensorConfigurationTool
{
    /// <summary>
    /// The base of the user controls that report their own property changes.
    /// </summary>
    public class UserControlWithNotifyErrorBase : UserControl
    {
    }
}
