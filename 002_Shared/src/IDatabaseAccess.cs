/*
 * Contract for opening a database session from login details and exposing the session that
 * results.
 */
using NorriLia;

namespace Shared
{
  public interface IDatabaseAccess
  {
    IPSFSession Session { get; }
    bool InitialiseSession(bool isUserWa, string server, string database, string user, string companyCode, string password);
  }
}
