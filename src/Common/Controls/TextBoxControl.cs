using System.ComponentModel;
using System.Windows.Forms;



namespace Common.Controls
{
  /// <summary>
  /// Text box that can be updated from any thread.
  /// </summary>
  public class TextBoxControl : TextBox
  {
    /// <summary> 
    /// Required designer variable.
    /// </summary>
    private System.ComponentModel.IContainer components;


    public TextBoxControl()
    {
      // This call is required by the Windows.Forms Designer.
      InitializeComponent();

      VisibleSave = true;
    }

    public ValidString SetValidString
    {
      set
      {
        if (value.Valid)
        {
          Text = value.Text;
        }
        else
        {
          Text = "";
        }
      }
    }

    public override string Text
    {
      get
      {
        return base.Text;
      }
      set
      {
        if (this.InvokeRequired == true)
        {
          TypeDlgUpdate d = new TypeDlgUpdate(DlgUpdate);
          this.Invoke(d, new object[] { value });
        }
        else
        {
          base.Text = value;
        }
      }
    }


    public bool EnabledSave
    {
      get
      {
        return this.Enabled;
      }
      set
      {
        if (this.InvokeRequired == true)
        {
          TypeDlgEnabled d = new TypeDlgEnabled(DlgEnabled);
          this.Invoke(d, new object[] { value });
        }
        else
        {
          this.Enabled = value;
        }
      }
    }


    public bool VisibleSave
    {
      get
      {
        return this.Visible;
      }
      set
      {
        if (this.InvokeRequired == true)
        {
          TypeDlgVisible d = new TypeDlgVisible(DlgVisible);
          this.Invoke(d, new object[] { value });
        }
        else
        {
          this.Visible = value;
        }
      }
    }


    private delegate void TypeDlgUpdate(string s);
    private delegate void TypeDlgEnabled(bool flag);
    private delegate void TypeDlgVisible(bool flag);


    private void DlgUpdate(string s)
    {
      base.Text = s;
    }

    private void DlgEnabled(bool flag)
    {
      this.Enabled = flag;
    }

    private void DlgVisible(bool flag)
    {
      this.Visible = flag;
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
