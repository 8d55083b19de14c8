/*
 * Base class for bindable objects; subclasses call OnPropertyChanged with a property name to
 * notify any subscribed listeners, such as WPF bindings.
 */
using System.ComponentModel;

namespace Shared
{
  public abstract class NotificationObject : INotifyPropertyChanged
  {
    public event PropertyChangedEventHandler PropertyChanged;

    protected void OnPropertyChanged(string propertyName)
    {
      if (PropertyChanged != null) PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
    }

  }
}
