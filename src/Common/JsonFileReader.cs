/*
 * Reads a UTF-8 file line by line and appends each line to a buffer without separators. After
 * every line it asks JsonConverter.Parse to parse that buffer. It returns the first non-null item.
 * It returns null if the file cannot be opened or if no parse succeeds before the end of the file.
 */
using System.IO;
using System.Text;


namespace Common
{
  public class JsonFileReader
  {
    public JsonItem ReadFile(string parFileName)
    {
      StreamReader sr = null;

      try
      {
        sr = new StreamReader(parFileName, Encoding.UTF8);
      }
      catch
      {
        return null;
      }
      if (sr == null)
      {
        return null;
      }

      JsonItem item = null;
      JsonConverter jc = new JsonConverter();
      string s = string.Empty;
      while (true)
      {
        string text = sr.ReadLine();
        if (text == null) break;
        s += text;
        item = jc.Parse(ref s);
        if (item != null)
        {
          sr.Close();
          return item;
        }
      }

      sr.Close();
      return null;
    }
  }
}
