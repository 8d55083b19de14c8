/*
 * Lets a view model close a dialog through binding. When the attached DialogResult value changes
 * on a Window, the callback copies it to Window.DialogResult, which in WPF closes a window opened
 * with ShowDialog.
 */
using System.Windows;

namespace Shared.AttachedProperties
{
  // DialogCloser Attached Dependency Property
  public static class DialogCloser
  {
    public static readonly DependencyProperty DialogResultProperty =
        DependencyProperty.RegisterAttached("DialogResult",
        typeof(bool?), typeof(DialogCloser), new PropertyMetadata(DialogResultChanged));

    private static void DialogResultChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
      var window = d as Window;
      if (window != null) window.DialogResult = e.NewValue as bool?;
    }
    public static void SetDialogResult(Window target, bool? value)
    {
      target.SetValue(DialogResultProperty, value);
    }    
  }
}
