/*
 * Contract for opening a window type either modeless or modal, optionally with a context object;
 * modal calls return the dialog result.
 */
using System.Windows;

namespace Shared
{
  public interface IWindowService
  {
    void Show<T>(object context) where T : Window, new();
    void Show<T>() where T : Window, new();
    bool? ShowDialog<T>(object context) where T : Window, new();
    bool? ShowDialog<T>() where T : Window, new();
  }
}
