namespace Common
{
  public class ValidBase
  {
    protected TypeValidState validState;

    public ValidBase()
    {
    }


    public virtual bool Valid
    {
      get
      {
        if (validState == TypeValidState.Valid)
        {
          return true;
        }
        return false;
      }

      set
      {
        // true sets Valid and false sets Clear, so any other state is replaced by Clear when false
        // is assigned.
        if (value == true)
        {
          if (validState != TypeValidState.Valid)
          {
            validState = TypeValidState.Valid;
          }
        }
        else
        {
          if (validState != TypeValidState.Clear)
          {
            validState = TypeValidState.Clear;
          }
        }
      }
    }


    /// <summary>
    /// Unlike Valid, this gives direct access to every TypeValidState value.
    /// </summary>
    public TypeValidState ValidState
    {
      get
      {
        return validState;
      }
      set
      {
        if (validState != value)
        {
          validState = value;
        }
      }
    }





    public override int GetHashCode()
    {
      return base.GetHashCode();
    }

    public virtual bool Copy(ValidBase parVb)
    {
      return false;
    }

    public virtual double ToDouble()
    {
      return 0.0;
    }

    public virtual void Clear()
    {
      if (validState != TypeValidState.Clear)
      {
        validState = TypeValidState.Clear;
      }
    }
  }





  public class ValidString : ValidBase
  {

    private string text;


    public string Text
    {
      get
      {
        return this.text;
      }
      set
      {
        text = value;
      }
    }


    public string ValidText
    {
      set
      {
        // Non-empty text becomes valid. Null or empty text stores null and clears the state.
        if (!string.IsNullOrEmpty(value))
        {
          text = value;
          validState = TypeValidState.Valid;
        }
        else
        {
          text = null;
          validState = TypeValidState.Clear;
        }
      }
    }



    public ValidString SetValidString
    {
      set
      {
        // A null source is ignored, leaving the current text and state unchanged.
        if (value == null)
        {
          return;
        }
        if ((text != value.text) || (validState != value.validState))
        {
          text = value.text;
          validState = value.validState;
        }
      }
    }


    public override void Clear()
    {
      // Clearing leaves an empty string, whereas an empty ValidText assignment leaves null.
      text = "";
      base.Clear();
    }
  }
}
