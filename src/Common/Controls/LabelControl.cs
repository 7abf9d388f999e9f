/*
 * Lets a Label's text, visibility, back color and enabled state be set from any thread. Each
 * setter checks InvokeRequired. Off the UI thread, it wraps a private Dlg* method in a matching
 * private delegate and passes it to Invoke. Control.Invoke is synchronous, so the calling thread
 * waits until the UI thread has applied the value. Getters read the underlying property directly,
 * without marshalling.
 */
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Common.Controls
{
  /// <summary>
  /// Label that can be updated from any thread.
  /// </summary>
  public class LabelControl : Label
  {
    /// <summary> 
    /// Required designer variable.
    /// </summary>
    private IContainer components;


    public LabelControl()
    {

      InitializeComponent();
    }

    public override string Text
    {
      get
      {
        return base.Text;
      }
      set
      {
        // When InvokeRequired is false the caller is already on the owning thread, so base.Text is
        // set in place.
        if (this.InvokeRequired == true)
        {
          TypeDlgUpdate d = new TypeDlgUpdate(DlgUpdate);
          // The value is boxed into the argument array and handed to DlgUpdate on the UI thread.
          this.Invoke(d, new object[] { value });
        }
        else
        {
          base.Text = value;
        }
      }
    }

    public void SetVisible(bool flag)
    {
      if (this.InvokeRequired == true)
      {
        TypeDlgVisible d = new TypeDlgVisible(DlgVisible);
        this.Invoke(d, new object[] { flag });
      }
      else
      {
        DlgVisible(flag);
      }
    }

    private void DlgVisible(bool flag)
    {
      this.Visible = flag;
    }


    /// <summary>
    /// Reads BackColor directly but routes every write through SetBackColor so it is marshalled
    /// when needed.
    /// </summary>
    public Color SaveBackColor
    {
      get
      {
        return this.BackColor;
      }
      set
      {
        SetBackColor(value);
      }
    }

    private void SetBackColor(Color color)
    {
      if (this.InvokeRequired == true)
      {
        TypeDlgBackColor d = new TypeDlgBackColor(DlgBackColor);
        this.Invoke(d, new object[] { color });
      }
      else
      {
        DlgBackColor(color);
      }
    }

    private void DlgBackColor(Color color)
    {
      this.BackColor = color;
    }


    public bool SaveEnabled
    {
      get
      {
        return this.Enabled;
      }
      set
      {
        SetEnabled(value);
      }
    }

    private void SetEnabled(bool parEnabled)
    {
      if (this.InvokeRequired == true)
      {
        TypeDlgEnabled d = new TypeDlgEnabled(DlgEnabled);
        this.Invoke(d, new object[] { parEnabled });
      }
      else
      {
        DlgEnabled(parEnabled);
      }
    }

    private void DlgEnabled(bool parEnabled)
    {
      this.Enabled = parEnabled;
    }


  /// <summary>
  /// Each delegate matches the signature of one Dlg* method, which lets Invoke call it with the
  /// object[] arguments.
  /// </summary>
  private delegate void TypeDlgUpdate(string s);
    private delegate void TypeDlgBackColor(Color color);
    private delegate void TypeDlgEnabled(bool parEnabled);
    private delegate void TypeDlgVisible(bool flag);



    private void DlgUpdate(string s)
    {
      // Writes base.Text rather than Text so the overridden setter, and its InvokeRequired check,
      // is not entered a second time.
      base.Text = s;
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
      this.components = new System.ComponentModel.Container();
    }
    #endregion
  }
}
