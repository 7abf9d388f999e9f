/*
 * Pads text with trailing spaces to a fixed width and rebuilds a dotted four-part address string,
 * so that each part is a byte value.
 */
using System;
using System.Text;

namespace UpdateTool
{
  //
  // Info for strings, that limit size 
  //

  public class StringUtil
  {
    /// <summary>
    /// Null or empty text gives only spaces. Text longer than parSize comes back unchanged, not
    /// cut. Example: ("ab", 5) gives "ab" plus three spaces.
    /// </summary>
    public static String AddSpace(String parText, int parSize)
    {
      int len = 0;
      if (string.IsNullOrEmpty(parText) == false)
      {
        len = parText.Length;
      }
      int spaceNeed = parSize - len;
      if (spaceNeed < 0)
      {
        spaceNeed = 0;
      }
      System.Text.StringBuilder strBuilder = new StringBuilder();
      if (string.IsNullOrEmpty(parText) == false)
      {
        strBuilder.Append(parText);
      }
      for (int i = 0; i < spaceNeed; i++)
      {
        strBuilder.Append(" ");
      }
      return strBuilder.ToString();
    }

    public static String CleanUpIpAddressString(String parString)
    {
      byte[] strNbr = new byte[] { 0, 0, 0, 0 };

      if (string.IsNullOrEmpty(parString) == false)
      {
        String[] strArr = parString.Split('.');
        if (strArr != null)
        {
          if (strArr.Length >= 1)
          {
            try { strNbr[0] = byte.Parse(strArr[0]); } // check if IP bytes are in range
            catch { }
          }
          if (strArr.Length >= 2)
          {
            try { strNbr[1] = byte.Parse(strArr[1]); }
            catch { }
          }
          if (strArr.Length >= 3)
          {
            try { strNbr[2] = byte.Parse(strArr[2]); }
            catch { }
          }
          if (strArr.Length >= 4)
          {
            try { strNbr[3] = byte.Parse(strArr[3]); }
            catch { }
          }
        }
      }
      return (strNbr[0].ToString() + "." + strNbr[1].ToString() + "." + strNbr[2].ToString() + "." + strNbr[3].ToString());
    }
  }
}
