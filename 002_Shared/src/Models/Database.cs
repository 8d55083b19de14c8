/*
 * Database entry mapped from a data row, taking Name from the NAME column and Title from the TITLE
 * column.
 */
using System;
using System.Data;

namespace Shared.Models
{
  public class Database
  {
    private string _Name;
    private string _Title;

    public string Name
    {
      get { return _Name; }
      set { _Name = value; }
    }
    public string Title
    {
      get { return _Title; }
      set { _Title = value; }
    }

    /// <summary>
    /// Missing, DBNull or wrongly typed columns become null properties instead of exceptions, so
    /// Name may be null.
    /// </summary>
    public static Database FromDataRow(DataRow row)
    {
      if (row == null) throw new ArgumentNullException("row");
      return new Database
      {
        Name = Utilities.GetRecordValue<string>(row, "NAME"),
        Title = Utilities.GetRecordValue<string>(row, "TITLE"),
      };
    }
  }
}
