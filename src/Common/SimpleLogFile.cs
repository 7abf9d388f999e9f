/*
 * Appends text lines to a log file. Open opens or creates the file for appending and writes a
 * "Start" line with the local date and time. Write adds one line, and Close releases the writer.
 * Write and Close do nothing while no file is open.
 */
using System;
using System.IO;


namespace Common
{
  public class SimpleLogFile
  {
    private StreamWriter file;

    public SimpleLogFile()
    {
    }

    public bool Open(string parFileName)
    {
      try
      {
        this.file = File.AppendText(parFileName);
        if (this.file != null)
        {
          DateTime t = DateTime.Now;
          string s = "Start " + t.ToShortDateString() + " " + t.ToLongTimeString();
          this.Write(s);
          return true;
        }
      }
      catch
      {
      }
      // Clearing the writer after a failed open turns later Write calls into no-ops.
      this.file = null;
      return false;

    }

    public void Close()
    {
      if (this.file != null)
      {
        this.file.Close();
        this.file = null;
      }
    }

    public void Write(string parText)
    {
      if (this.file != null)
      {
        this.file.WriteLine(parText);
      }
    }
  }
}
