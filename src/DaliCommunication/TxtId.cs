/*
 * Resource keys that the login dialog passes to Resource.GetString for its texts.
 */
namespace DaliCommunication
{
    public class TxtId
    {
        public const string IDS_B_Ok = "IDS_B_Ok";
        public const string IDS_B_Cancel = "IDS_B_Cancel";

        public const string IDS_L_DeviceLogIn = "IDS_L_DeviceLogIn";
    }
}
