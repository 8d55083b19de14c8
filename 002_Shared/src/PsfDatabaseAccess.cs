/*
 * Wraps a session object for an "Accounting" database and offers static lookups that fill
 * observable lists of users, databases and companies for a server. The lookups need no instance;
 * each reads the first table of the returned data set and maps every row through the matching
 * model's FromDataRow. An instance creates its session in the constructor. InitialiseSession then
 * checks the login details and initialises that session, and Dispose releases it.
 */
using System;
using System.Collections.ObjectModel;
using NorriLia;
using Shared.Models;
using System.Data;

namespace Shared
{
  public class PsfDatabaseAccess : IDatabaseAccess, IDisposable
  {
    #region Member variables
    /// <summary>
    /// Passed unchanged as an argument to Session.Initialise.
    /// </summary>
    private const int MAGIC = 0x505346;
    private IPSFSession _session;
    #endregion

    #region Public properties
    public IPSFSession Session
    {
      get { return _session; }
      private set { if (_session != null && _session == value) return; _session = value; }
    }
    #endregion

    #region Constructor
    public PsfDatabaseAccess()
    {
      Session = new MELRETIXNetSession();
    }

    /// <summary>
    /// Runs only if Dispose was not called; it clears the reference but does not call the session's
    /// Dispose.
    /// </summary>
    ~PsfDatabaseAccess()
    {
      Dispose(false);
    }

    #endregion

    #region Static methods

    public static ObservableCollection<User> RefreshUserList(string server)
    {
      if (string.IsNullOrEmpty(server)) throw new ArgumentNullException("server");
      var userList = new ObservableCollection<User>();
      var list = MELRETIXNetSystem.UserList(server);
      // Each row of the first table becomes one User; an empty table yields an empty collection.
      foreach (DataRow row in list.Tables[0].Rows)
        userList.Add(User.FromDataRow(row));
      return userList;
    }

    public static ObservableCollection<Database> RefreshDatabaseList(string server, string user)
    {
      if (string.IsNullOrEmpty(server)) throw new ArgumentNullException("server");
      if (string.IsNullOrEmpty(user)) throw new ArgumentNullException("user");
      var databaseList = new ObservableCollection<Database>();
      // Uses the same "Accounting" name that Session.Initialise receives.
      var list = MELRETIXNetSystem.DatabaseList(server, "Accounting", user);
      foreach (DataRow row in list.Tables[0].Rows)
        databaseList.Add(Database.FromDataRow(row));
      return databaseList;
    }

    public static ObservableCollection<Company> RefreshCompanyList(string server, string user, string database)
    {
      if (string.IsNullOrEmpty(server)) throw new ArgumentNullException("server");
      if (string.IsNullOrEmpty(user)) throw new ArgumentNullException("user");
      if (string.IsNullOrEmpty(database)) throw new ArgumentNullException("database");
      var companyList = new ObservableCollection<Company>();
      var list = MELRETIXNetSystem.CompanyList(server, database, "Accounting", user);
      foreach (DataRow row in list.Tables[0].Rows)
        companyList.Add(Company.FromDataRow(row));
      return companyList;
    }

    #endregion

    #region Public methods

    public bool InitialiseSession(bool isUserWa, string server, string database, string user, string companyCode, string password)
    {
      // Missing required details give false instead of an exception, unlike the static lookups,
      // which throw.
      if (string.IsNullOrEmpty(server) ||
          string.IsNullOrEmpty(database) ||
          string.IsNullOrEmpty(user) ||
          string.IsNullOrEmpty(companyCode))
        return false;

      // When isUserWa is true, no password is required and none is validated below.
      if (!isUserWa && string.IsNullOrEmpty(password))
      {
        return false;
      }

      // A ValidateUserPassword result of 0 is traced as an invalid password and -1 as an expired
      // one, and both give false; any other result lets session initialisation go ahead.
      try
      {
        // Validate password
        if (!isUserWa && (MELRETIXNetSystem.ValidateUserPassword(server, user, password) == 0 ||
                 MELRETIXNetSystem.ValidateUserPassword(server, user, password) == -1))
        {
          // Calls validation again only to pick the "Invalid" or "Expired" wording of the trace
          // line.
          Utilities.TraceMessage((MELRETIXNetSystem.ValidateUserPassword(server, user, password) == 0 ? "Invalid" : "Expired") + " password");
          return false;
        }
        // Success is judged by the session's IsInitialised flag after the call, not by a return
        // value.
        Session.Initialise("Accounting", user, companyCode, server, database, MAGIC, false);
        return Session.IsInitialised;
      }
      catch (Exception ex)
      {
        throw ex;
      }
    }


    #endregion

    /// <summary>
    /// With disposing true the session is disposed. In either case the field is cleared, so Session
    /// returns null afterwards and a later InitialiseSession that reaches Session.Initialise throws
    /// NullReferenceException.
    /// </summary>
    protected virtual void Dispose(bool disposing)
    {
      if (disposing)
      {
        if (_session != null) _session.Dispose();
      }
      _session = null;
    }

    public void Dispose()
    {
      Dispose(true);
      // The finalizer is suppressed because the session has already been released.
      GC.SuppressFinalize(this);
    }
  }
}
