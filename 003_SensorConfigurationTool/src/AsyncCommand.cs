using System;
using System.Threading.Tasks;
using System.Windows.Input;

namespace SensorConfigurationTool
{
    /// <summary>
    /// A command that starts a task, given the command parameter where the task takes one.
    /// </summary>
    public class AsyncCommand : ICommand
    {
        private readonly Func<object, Task> _execute;

        public AsyncCommand(Func<Task> execute)
        {
            _execute = parameter => execute();
        }

        public AsyncCommand(Func<int, Task> execute)
        {
            _execute = parameter => execute(Convert.ToInt32(parameter));
        }

        public AsyncCommand(Func<Tuple<string, int, int, bool>, Task> execute)
        {
            _execute = parameter => execute((Tuple<string, int, int, bool>)parameter);
        }

        public event EventHandler CanExecuteChanged { add { } remove { } }

        public bool CanExecute(object parameter)
        {
            return true;
        }

        public async void Execute(object parameter)
        {
            await _execute(parameter);
        }
    }
}
