using System;
using System.Windows.Forms;

namespace Common
{
  //
  // - State of quality of input value

  public enum TypeValidState
  { Clear=0, Valid, Invalid, Port };


  public delegate void ValidBaseChangeEventHandler(String name); // Event quality of value changed
}
