using System;
using Xunit;

namespace Shared.Tests
{
  /// <summary>
  /// The view-model helpers that run without WPF.
  /// </summary>
  public class HelperTests
  {
    [Fact]
    public void ServicesAreFoundByTheTypeTheyWereRegisteredUnder()
    {
      var provider = new ServiceProvider();
      var service = new ServiceProvider();
      provider.RegisterService<object>(service);
      Assert.Same(service, provider.GetService<object>());
      Assert.Null(provider.GetService<ServiceProvider>());
      Assert.Throws<ArgumentException>(() => provider.RegisterService<object>(service));
      Assert.Throws<ArgumentNullException>(() => provider.RegisterService<object>(null));
    }

    [Fact]
    public void ACommandRunsItsActionWhenItsPredicateAllows()
    {
      int total = 0;
      var command = new RelayCommand<int>(n => total += n, n => n > 0);
      Assert.True(command.CanExecute(2));
      Assert.False(command.CanExecute(-1));
      command.Execute(2);
      Assert.Equal(2, total);
      Assert.True(new RelayCommand<int>(n => { }).CanExecute(-1));
    }
  }
}
