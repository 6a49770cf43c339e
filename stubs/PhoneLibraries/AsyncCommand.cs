// Stand-in for AsyncAwaitBestPractices.MVVM (IAsyncCommand<T>, AsyncCommand<T>).
using System;
using System.Threading.Tasks;
using System.Windows.Input;

namespace AsyncAwaitBestPractices.MVVM
{
    public interface IAsyncCommand<in T> : ICommand
    {
        Task ExecuteAsync(T parameter);
    }

    public class AsyncCommand<T> : IAsyncCommand<T>
    {
        readonly Func<T, Task> execute;

        public AsyncCommand(Func<T, Task> execute) => this.execute = execute;

        public event EventHandler CanExecuteChanged { add { } remove { } }

        /// <summary>
        /// Always true: this stub takes no canExecute predicate, unlike the library's AsyncCommand.
        /// </summary>
        public bool CanExecute(object parameter) => true;

        public Task ExecuteAsync(T parameter) => execute(parameter);

        /// <summary>A parameter of another type reaches the command as default(T).</summary>
        public async void Execute(object parameter) => await ExecuteAsync(parameter is T value ? value : default);
    }
}
