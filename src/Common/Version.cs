/*
 * Formats the application's product version and exposes its product name. GetProgVersion pulls the
 * numbers out of ProductVersion and, if at least four are found, rebuilds the string from the
 * first three. It can add " Beta" and a build suffix taken from the fourth number. Otherwise it
 * returns ProductVersion unchanged.
 */
using System;
using System.Collections.Generic;


namespace Common
{
  public class Version
  {

    /// <summary>
    /// returns the program version in the format 'undef.undef.undef (Build undef)'.
    /// </summary>
    /// <param name="parAddBuild">adds the build number if true</param>
    public static string GetProgVersion(bool parAddBuild, bool parAddBeta)
    {
      string res = System.Windows.Forms.Application.ProductVersion;

      try
      {
        string s = string.Empty;
        List<int> plist = new List<int>();
        for (int i = 0; i < res.Length; i++)
        {
          // Digits are collected into the current number, dots end it, and every other character
          // is skipped.
          if (char.IsDigit(res[i]))
          {
            s += res[i].ToString();
          }
          else if (res[i] == '.')
          {
            try
            {
              // An empty segment, as in "1..2", makes int.Parse("") throw; the catch drops that
              // segment so later numbers shift left.
              plist.Add(int.Parse((!string.IsNullOrEmpty(s)) ? s : ""));
            }
            catch
            {
            }
            s = string.Empty;
          }
        }
        try
        {
          // Adds the number left after the final dot.
          plist.Add(int.Parse((!string.IsNullOrEmpty(s)) ? s : ""));
        }
        catch
        {
        }

        if (plist.Count >= 4)
        {
          res = string.Format("{0}.{1}.{2}{3}{4}", plist[0].ToString(), plist[1].ToString(), plist[2].ToString(),
                               parAddBeta ? " Beta" : "", 
                               parAddBuild ? " (Build "+ plist[3].ToString()+")" : "");
        }
      }
      catch
      {
      }
      return res;
    }


    /// <summary>
    /// returns the program name.
    /// </summary>
    public static string GetApplicationName()
    {
      return System.Windows.Forms.Application.ProductName;
    }


  }
}
