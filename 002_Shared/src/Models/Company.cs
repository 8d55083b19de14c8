/*
 * Company entry built only from a data row, with setters private to the class: Code comes from the
 * CODE column and Title from DESCRIPTION.
 */
using System;
using System.Data;

namespace Shared.Models
{
  public class Company
  {
    private string _Code;
    private string _Title;

    public string Code
    {
      get { return _Code; }
      private set { _Code = value; }
    }
    public string Title
    {
      get { return _Title; }
      private set { _Title = value; }
    }

    /// <summary>
    /// A missing column, a DBNull or a non-string value leaves that property null rather than
    /// throwing; only a null row throws.
    /// </summary>
    public static Company FromDataRow(DataRow row)
    {
      if (row == null) throw new ArgumentNullException("row");
      return new Company
      {
        Code = Utilities.GetRecordValue<string>(row, "CODE"),
        Title = Utilities.GetRecordValue<string>(row, "DESCRIPTION"),
      };
    }
  }
}
