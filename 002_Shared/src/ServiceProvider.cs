/*
 * Type-keyed registry: each service is registered once and looked up by the same generic type
 * argument.
 */
using System;
using System.Collections.Generic;

namespace Shared
{
  public class ServiceProvider
  {
    #region Member variables
    Dictionary<Type, object> _services;
    #endregion

    #region Constructor
    public ServiceProvider()
    {
      _services = new Dictionary<Type, object>();
    }
    #endregion

    #region Public Methods
    /// <summary>
    /// Returns null for an unregistered type. Lookup uses T exactly, so a service registered under
    /// an interface is not found under its concrete class.
    /// </summary>
    public T GetService<T>() where T : class
    {
      object service;
      if (!_services.TryGetValue(typeof(T), out service))
        return null;

      return (T)service;
    }

    public void RegisterService<T>(T service) where T : class
    {
      if (service == null)
        throw new ArgumentNullException("service");
      // Dictionary.Add throws ArgumentException if this type already has a service.
      _services.Add(typeof(T), service);
    }
    #endregion
  }
}
