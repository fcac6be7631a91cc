using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;

namespace SensorConfigurationTool
{
    /// <summary>
    /// The transaction log: the comms locks, the app's status messages and the device's traffic,
    /// in order, and the window that shows them (File > Traffic Watcher). Closing the window only
    /// hides it.
    /// </summary>
    public class TransactionWatcher : Window
    {
        /// <summary>Lines can be added from any thread.</summary>
        public class Buffer : ObservableCollection<string>
        {
            protected override void InsertItem(int index, string item)
            {
                lock (this)
                    base.InsertItem(index, item);
            }
        }

        public Buffer TransactionBuffer { get; } = new Buffer();

        public TransactionWatcher()
        {
            Title = "Traffic Watcher";
            Width = 600;
            Height = 400;
            BindingOperations.EnableCollectionSynchronization(TransactionBuffer, TransactionBuffer);
            Content = new ListBox { ItemsSource = TransactionBuffer };
        }

        protected override void OnClosing(CancelEventArgs e)
        {
            e.Cancel = true;
            Hide();
        }
    }
}
