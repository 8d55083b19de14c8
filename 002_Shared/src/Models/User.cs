/*
 * User entry whose Title is filled from the UserId column of a data row; a null row makes
 * GetRecordValue throw ArgumentNullException.
 */
using System.Data;

namespace Shared.Models
{
  public class User
  {
    private string _Title;

    public string Title
    {
      get { return _Title; }
      set { _Title = value; }
    }

    public static User FromDataRow(DataRow row)
    {
      return new User
      {
        Title = Utilities.GetRecordValue<string>(row, "UserId"),
      };
    }
  }
}
