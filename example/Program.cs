/*
 * Runs a console demonstration that signs in to a PSF database, prints the login lists and
 * exercises the period and currency business objects. With "setup" as a sixth leading argument, it
 * first builds the databases and the sign-in rows through Setup and Execute. Execute opens its own
 * SqlConnection per statement and binds extra values as @P1, @P2 and so on. After sign-in, the one
 * Session from PsfDatabaseAccess is handed to each business object through SetSession before any
 * other call, and it is ended before the access object is disposed. The exit code is 0 on success,
 * 1 on a refused sign-in and 2 on wrong arguments.
 */
using System;
using System.Data.SqlClient;
using System.IO;
using NorriLia;
using Shared;

namespace Example
{
  /// <summary>
  /// Uses the libraries as a caller would: signs in through PsfDatabaseAccess, prints the user,
  /// database and company lists, then reads and writes periods and a currency through the business objects.
  /// "setup" first creates the databases (from 003_NorriLia/sql) and the data the sign-in needs.
  /// </summary>
  internal static class Program
  {
    private static int Main(string[] args)
    {
      // Setup is recognised only with exactly six arguments whose first is "setup"; five arguments
      // starting with "setup" are read as a server named "setup".
      bool setup = args.Length == 6 && args[0] == "setup";
      // Dropping "setup" leaves the same five positional arguments as a normal run, so the rest of
      // Main needs no second path.
      if (setup) args = new[] { args[1], args[2], args[3], args[4], args[5] };
      if (args.Length != 5)
      {
        Console.Error.WriteLine("usage: Example.exe [setup] <server> <database> <company> <user> <password>");
        return 2;
      }
      string server = args[0], database = args[1], company = args[2], user = args[3], password = args[4];
      // Setup must run before sign-in because sign-in reads the user, database and access rows it
      // inserts; a second setup run against the same server fails at CREATE DATABASE.
      if (setup) Setup(server, database, company, user, password);

      using (var access = new PsfDatabaseAccess())
      {
        // The command line gives company before user, but InitialiseSession takes user before
        // company, hence the reordering here.
        if (!access.InitialiseSession(false, server, database, user, company, password))
        {
          Console.Error.WriteLine("Sign-in refused.");
          return 1;
        }
        Console.WriteLine("Signed in as {0} ({1}) to {2}/{3}", access.Session.UserId, access.Session.UserTitle, access.Session.ActiveDatabase, access.Session.ActiveCompany);
        foreach (var u in PsfDatabaseAccess.RefreshUserList(server)) Console.WriteLine("User: {0}", u.Title);
        foreach (var d in PsfDatabaseAccess.RefreshDatabaseList(server, user)) Console.WriteLine("Database: {0} {1}", d.Name, d.Title);
        foreach (var c in PsfDatabaseAccess.RefreshCompanyList(server, user, database)) Console.WriteLine("Company: {0} {1}", c.Code, c.Title);

        using (IPSFBO_Periods periods = new PSFBO_Periods())
        {
          periods.SetSession(access.Session);
          // The month is padded to two digits, so month 3 gives "03", matching the PERIOD code
          // written below.
          string year = DateTime.Today.Year.ToString(), month = DateTime.Today.Month.ToString("00");
          // A period is created only when CheckPeriod reports DoesNotExist; any other PeriodTypes
          // value leaves the existing data alone.
          if (periods.CheckPeriod(year, month) == PSFBO_Periods_Base.PeriodTypes.DoesNotExist)
          {
            IPSFNetDataItem period = periods.PeriodList().AddNew();
            period.SetValue((int)PSFCI_Period.FieldIndices.ciYearCode, year);
            period.SetValue((int)PSFCI_Period.FieldIndices.ciPeriod, month);
            period.SetValue((int)PSFCI_Period.FieldIndices.ciTitle, DateTime.Today.ToString("MMMM yyyy"));
            // The period end is the last day of the month: for February of a leap year, the first
            // of February plus one month is the first of March, and minus one day is the 29th.
            period.SetValue((int)PSFCI_Period.FieldIndices.ciPeriodEnd, new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1).AddMonths(1).AddDays(-1));
            Console.WriteLine("Adding period {0}/{1}: {2}", year, month, periods.UpdateData(period));
          }
          // The list is read again after the possible insert, so a period added above is printed
          // too.
          IPSFNetDataList list = periods.PeriodList();
          for (int i = 0; i < list.Count; i++)
          {
            IPSFNetDataItem item = list.Item(i);
            Console.WriteLine("Period: {0}/{1} {2} ends {3:d}", item.get_Value("YEARCODE"), item.get_Value("PERIOD"), item.get_Value("TITLE"), item.get_Value("PERIODEND"));
          }
        }
        using (IPSFBO_Currencies currencies = new PSFBO_Currencies())
        {
          currencies.SetSession(access.Session);
          if (currencies.CurrencyList("[CURRENCY]='EUR'", "").Count == 0)
          {
            // The filter 1=0 matches no row, so the returned list only serves to create the new
            // currency item.
            IPSFNetDataItem euro = currencies.CurrencyList("1=0", "").AddNew();
            euro.SetValue((int)PSFCI_Currency.FieldIndices.ciCurrency, "EUR");
            euro.SetValue((int)PSFCI_Currency.FieldIndices.ciTitle, "Euro");
            euro.SetValue((int)PSFCI_Currency.FieldIndices.ciSymbol, "EUR");
            // The rate goes into the euro item's associated currency-rate list, and only the
            // single UpdateData call on euro follows; no separate update is made for the rate.
            IPSFNetDataItem rate = euro.AssocList(DataTypes.PSFDT_CURRENCYRATE).AddNew();
            rate.SetValue((int)PSFCI_CurrencyRate.FieldIndices.ciStartDate, DateTime.Today);
            rate.SetValue((int)PSFCI_CurrencyRate.FieldIndices.ciRate, 1.17m);
            Console.WriteLine("Adding currency EUR: {0}", currencies.UpdateData(euro));
          }
          // The rate starts today, so a rate added above is the one found for today.
          Console.WriteLine("EUR rate today: {0}", currencies.Rate("EUR", DateTime.Today).get_Value("RATE"));
        }
        access.Session.EndSession();
      }
      return 0;
    }

    /// <summary>
    /// Creates PSFSYSTEM, PSFAUDIT and the company database from the schema scripts, registers the
    /// database and the company, and adds the user with full access to that company.
    /// </summary>
    private static void Setup(string server, string database, string company, string user, string password)
    {
      // The scripts are read from a sql folder beside the executable; the company database uses
      // Company.sql and the other two use a file named after the database.
      string sqlFolder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sql");
      foreach (var name in new[] { "PSFSYSTEM", "PSFAUDIT", database })
      {
        Execute(server, "PSFSYSTEM", "CREATE DATABASE " + name);
        Execute(server, name, File.ReadAllText(Path.Combine(sqlFolder, (name == database ? "Company" : name) + ".sql")));
      }
      Execute(server, "PSFSYSTEM", "INSERT INTO [M_DATABASE] ([NAME],[TITLE],[VERSION]) VALUES (@P1,@P1,700)", database);
      // Only the SHA-256 hash from CUtils is stored, never the password itself; the user joins
      // group USERS, which the access row below names.
      Execute(server, "PSFSYSTEM", "INSERT INTO [M_USER] ([USERID],[TITLE],[USERGROUP],[PASSWORD]) VALUES (@P1,@P1,'USERS',@P2)", user, CUtils.CreateSHA256Hash(password));
      Execute(server, "PSFSYSTEM", "INSERT INTO [M_ACCESS] ([USERGROUP],[DATABASE],[APPLICATION],[COMPANYCODE],[ACCESS],[ACCESSLEVEL]) VALUES ('USERS',@P1,'Accounting',@P2,6,9)", database, company);
      // The company row goes into the company database, not PSFSYSTEM, with its code also used as
      // its title.
      Execute(server, database, "INSERT INTO [M_COMPANY] ([COMPANYCODE],[TITLE]) VALUES (@P1,@P1)", company);
      Console.WriteLine("Set up {0} with company {1} and user {2}.", database, company, user);
    }

    private static void Execute(string server, string database, string sql, params object[] values)
    {
      // The connection string comes from MELRETIXNetSystem.___ConnectionString, and the catalog is
      // replaced per call so each statement runs in the named database.
      var builder = new SqlConnectionStringBuilder(MELRETIXNetSystem.___ConnectionString(server)) { InitialCatalog = database };
      using (var connection = new SqlConnection(builder.ConnectionString))
      {
        connection.Open();
        using (var command = new SqlCommand(sql, connection))
        {
          // Values bind by position: Execute(server, db, sql, database, company) gives @P1 =
          // database and @P2 = company. No transaction spans the calls, so a failure leaves
          // earlier statements applied.
          for (int i = 0; i < values.Length; i++) command.Parameters.AddWithValue("@P" + (i + 1), values[i]);
          command.ExecuteNonQuery();
        }
      }
    }
  }
}
