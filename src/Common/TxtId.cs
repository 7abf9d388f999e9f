/*
 * Maps text identifiers to fixed English display strings. TxtId names two of the identifiers, and
 * the rest are matched as literals. Resource.GetString returns null for any identifier it does not
 * know.
 */
namespace Common
{
  public class TxtId
  {
    public const string IDS_UserName = "IDS_UserName";
    public const string IDS_Password = "IDS_Password";
  }

  public class Resource
  {
    public static string GetString(string parTextId)
    {
      switch (parTextId)
      {
        case TxtId.IDS_UserName:
          return "Username";

        case TxtId.IDS_Password:
          return "Password";

        case "IDS_B_Ok":
          return "Ok";

        case "IDS_B_Cancel":
          return "Cancel";

        case "IDS_L_DeviceLogIn":
          return "Device Log-In";

      }
      return null;
    }
  }
}
