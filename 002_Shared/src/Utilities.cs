/*
 * Shared helpers for tracing messages and exceptions, reading typed column values from records and
 * rows, and loading a user list for a server. The value readers turn DBNull, missing columns and
 * type mismatches into default(T), which the models' FromDataRow methods depend on. UserNameList
 * traces its progress and any failure around the same row-to-User mapping.
 */
using System;
using System.Collections.ObjectModel;
using System.Data;
using System.Diagnostics;
using System.Globalization;
using System.Reflection;
using System.Threading;
using Shared.Models;
using NorriLia;

namespace Shared
{
  public sealed class Utilities
  {
    public static void TraceMessage(string message)
    {
      // Null or empty messages are dropped without writing anything.
      if (string.IsNullOrEmpty(message))
        return;

      // Output reads "[HH:mm:ss][AssemblyName] - message": the placeholders put the assembly
      // before the message even though the arguments pass the message second.
      Trace.WriteLine(string.Format(CultureInfo.InvariantCulture,
          "[{0:HH:mm:ss}][{2}] - {1}", DateTime.Now,
          message, Assembly.GetExecutingAssembly().GetName().Name));
    }

    public static void TraceException(Exception ex)
    {
      if (ex == null)
      {
        TraceMessage("An exception was raised....The exception itself was null.");
        return;
      }

      // Thread aborts are skipped without logging.
      if (ex is ThreadAbortException)
        return;

      Trace.WriteLine("-------An exception was caught--------");
      Trace.WriteLine(ex.Message);
      Trace.WriteLine("-------------Stack Trace--------------");
      Trace.WriteLine(ex.StackTrace);

      var inner = ex.InnerException;
      // Walks the whole InnerException chain, printing each level's message and stack trace from
      // outermost to innermost.
      while (inner != null)
      {
        Trace.WriteLine("-----------Inner Exception------------");
        Trace.WriteLine(inner.Message);
        Trace.WriteLine(inner.StackTrace);
        inner = inner.InnerException;
      }

      Trace.WriteLine("--------------------------------------");
    }

    public static T GetRecordValue<T>(IDataRecord record, string columnName)
    {
      if (record == null) throw new ArgumentNullException("record");
      try
      {
        // Example: a DBNull read as string returns null, and a boxed int read as long throws
        // InvalidCastException and returns 0.
        return record[columnName] is DBNull ? default(T) : (T)record[columnName];
      }
      catch (InvalidCastException)
      {
        return default(T);
      }
      catch (IndexOutOfRangeException)
      {
        return default(T);
      }
    }

    public static T GetRecordValue<T>(DataRow row, string columnName)
    {
      if (row == null) throw new ArgumentNullException("row");
      try
      {
        // DataRow's string indexer throws ArgumentException for an unknown column, hence the extra
        // catch; a missing column read as int yields 0.
        return row[columnName] is DBNull ? default(T) : (T)row[columnName];
      }
      catch (InvalidCastException)
      {
        return default(T);
      }
      catch (IndexOutOfRangeException)
      {
        return default(T);
      }
      catch (ArgumentException)
      {
        return default(T);
      }
    }

    public static Collection<User> UserNameList(string server)
    {
      if (string.IsNullOrEmpty(server))
        throw new ArgumentException("server cannot be empty", "server");

      TraceMessage("Loading username list.");
      var ret = new Collection<User>();
      try
      {
        // The using block disposes the first table once every row has been mapped.
        using (var list = MELRETIXNetSystem.UserList(server, true).Tables[0])
        {
          foreach (DataRow row in list.Rows)
            ret.Add(User.FromDataRow(row));
        }
      }
      catch (System.Exception e)
      {
        TraceException(e);
        // Rethrows with the original stack trace after logging, so callers still see the failure.
        throw;
      }

      TraceMessage("Username list loaded successfully.");
      return ret;
    }
  }

}
