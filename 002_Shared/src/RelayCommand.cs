/*
 * ICommand implementations that pass Execute and CanExecute on to delegates given at construction,
 * for binding controls to view-model actions.
 */
using System;
using System.Windows.Input;

namespace Shared
{
  public class RelayCommand<T> : ICommand
  {
    /// <summary>
    /// Routed to CommandManager.RequerySuggested, so WPF re-evaluates CanExecute on its own input
    /// and focus events; nothing here raises the event on demand.
    /// </summary>
    public event EventHandler CanExecuteChanged
    {
      add
      {
        CommandManager.RequerySuggested += value;
      }
      remove
      {
        CommandManager.RequerySuggested -= value;
      }
    }
    #region Constructor
    public RelayCommand(Action<T> execute)
      : this(execute, null)
    {
    }

    readonly Action<T> _execute = null;
    readonly Predicate<T> _canExecute = null;

    public RelayCommand(Action<T> execute, Predicate<T> canExecute)
    {
      if (execute == null)
        throw new ArgumentNullException("execute");

      _execute = execute;
      _canExecute = canExecute;
    }
    #endregion

    [System.Diagnostics.DebuggerStepThrough]
    public bool CanExecute(object parameter)
    {
      // No predicate means always executable; a parameter that is not a T throws
      // InvalidCastException.
      return _canExecute == null ? true : _canExecute((T)parameter);
    }

    public void Execute(object parameter)
    {
      _execute((T)parameter);
    }

  }

  public class RelayCommand : RelayCommand<object>
  {
    public RelayCommand(Action execute)
      : this(execute, null)
    {
    }

    /// <summary>
    /// Adapts parameterless delegates by ignoring the command parameter; a null canExecute counts
    /// as always true.
    /// </summary>
    public RelayCommand(Action execute, Func<bool> canExecute)
      : base((o) => execute(), (o) => canExecute == null ? true : canExecute())
    {
    }
  }
}
