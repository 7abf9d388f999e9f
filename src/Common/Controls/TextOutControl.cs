/*
 * Shows a read-only, multiline, monospaced text box that other threads append text to. TextOut,
 * TextAdd and Clear each marshal onto the text box's thread with Invoke and then call DlgTextOut
 * or DlgClear. Those methods swallow any exception. DlgTextOut trims old text once the buffer
 * passes MaxCharakter and then appends at the end. Double-clicking the box clears it when
 * ClearByClick is true.
 */
using System;
using System.Drawing;
using System.Text;
using System.Windows.Forms;

namespace Common.Controls
{
  /// <summary>
  /// Read-only text output that can be written from any thread.
  /// </summary>
  public class TextOutControl : System.Windows.Forms.UserControl
  {
    private System.ComponentModel.IContainer components;
    private System.Windows.Forms.TextBox text_Out;

    /// <summary>
    /// Length limit that triggers trimming; the MaxCharakter setter keeps it at 1000 or above.
    /// </summary>
    private int maxCharakter = 32000;
    private bool clearByClick = true;
    

    public TextOutControl()
    {
      // This call is required by the Windows.Forms Designer.
      InitializeComponent();

    }


    public int MaxCharakter
    {
      get
      {
        return maxCharakter;
      }

      set
      {
        // Values below 1000 are raised to it (500 becomes 1000); there is no upper limit.
        if (value < 1000)
        {
          value = 1000;
        }
        maxCharakter = value;
      }
    }


    public bool ClearByClick
    {
      get
      {
        return this.clearByClick;
      }

      set
      {
        this.clearByClick = value;
      }
    }


    private delegate void TypeDlgTextOut(string s, bool linefeed);
    private delegate void TypeDlgClear();


    /// <summary>
    /// Appends s on a new line, except when the box is still empty.
    /// </summary>
    public void TextOut(string s)
    {
      try
      {
        if (this.text_Out.InvokeRequired == true)
        {
          TypeDlgTextOut d = new TypeDlgTextOut(this.DlgTextOut);
          this.text_Out.Invoke(d, new object[] { s, true });
        }
        else
        {
          this.DlgTextOut(s, true);
        }
      }
      catch
      {
      }
    }


    /// <summary>
    /// Appends s directly after the current text, with no line break.
    /// </summary>
    public void TextAdd(string s)
    {
      try
      {
        if (this.text_Out.InvokeRequired == true)
        {
          TypeDlgTextOut d = new TypeDlgTextOut(this.DlgTextOut);
          this.text_Out.Invoke(d, new object[] { s, false });
        }
        else
        {
          this.DlgTextOut(s, false);
        }
      }
      catch
      {
      }
    }


    private void DlgTextOut(string s, bool linefeed)
    {
      try
      {
        int p;
        StringBuilder textLine = new StringBuilder();
        char c1 = '\r';
        char c2 = '\n';

        // The limit is checked before appending, so the text can exceed it by the length of the
        // newest string until the next call.
        p = text_Out.Text.Length;
        if (p > maxCharakter)
        {
          textLine.Append(text_Out.Text);
          // Drops the oldest half-limit characters: with the limit at 32000 and 32010 characters
          // present, the first 16000 go and 16010 remain.
          textLine.Remove(0, maxCharakter / 2);
          text_Out.Text = textLine.ToString();
          p = text_Out.Text.Length;
          textLine = new StringBuilder();
        }
        // Putting the caret at the end and assigning SelectedText appends at that point without
        // rewriting the whole Text property.
        text_Out.SelectionStart = p;
        // The p > 0 check keeps an empty box from starting with a blank line.
        if (linefeed && (p > 0))
        {
          textLine.Append(c1);
          textLine.Append(c2);
        }
        textLine.Append(s);
        text_Out.SelectedText = textLine.ToString();
      }
      catch
      {
      }
    }


    private void Text_OutDoubleClick(object sender, System.EventArgs e)
    {
      if (clearByClick)
      {
        Clear();
      }
    }


    public void Clear()
    {
      try
      {
        if (this.text_Out.InvokeRequired == true)
        {
          TypeDlgClear d = new TypeDlgClear(this.DlgClear);
          this.text_Out.Invoke(d);
        }
        else
        {
          this.DlgClear();
        }
      }
      catch
      {
      }
    }


    /// <summary>
    /// Does no marshalling of its own; callers that may be off the UI thread go through Clear.
    /// </summary>
    public void DlgClear()
    {
      text_Out.Text = "";
    }


    /// <summary> 
    /// Clean up any resources being used.
    /// </summary>
    protected override void Dispose(bool disposing)
    {
      if (disposing)
      {
        if (components != null)
        {
          components.Dispose();
        }
      }
      base.Dispose(disposing);
    }

    #region Component Designer generated code
    /// <summary> 
    /// Required method for Designer support - do not modify 
    /// the contents of this method with the code editor.
    /// </summary>
    private void InitializeComponent()
    {
      this.text_Out = new System.Windows.Forms.TextBox();
      this.SuspendLayout();
      // 
      // text_Out
      // 
      this.text_Out.BackColor = System.Drawing.Color.White;
      this.text_Out.Cursor = System.Windows.Forms.Cursors.Arrow;
      this.text_Out.Dock = System.Windows.Forms.DockStyle.Fill;
      this.text_Out.Font = new System.Drawing.Font("Courier New", 10.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.text_Out.Location = new System.Drawing.Point(0, 0);
      this.text_Out.Multiline = true;
      this.text_Out.Name = "text_Out";
      this.text_Out.ReadOnly = true;
      this.text_Out.ScrollBars = System.Windows.Forms.ScrollBars.Both;
      this.text_Out.Size = new System.Drawing.Size(221, 216);
      this.text_Out.TabIndex = 2;
      this.text_Out.DoubleClick += new System.EventHandler(this.Text_OutDoubleClick);
      // 
      // TextOutControl
      // 
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
      this.BackColor = System.Drawing.SystemColors.Control;
      this.Controls.Add(this.text_Out);
      this.Name = "TextOutControl";
      this.Size = new System.Drawing.Size(221, 216);
      this.ResumeLayout(false);
      this.PerformLayout();
    }
    #endregion
  }
}
