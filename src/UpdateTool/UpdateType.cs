/*
 * Defines the progress action kinds and the delegates that update steps use to report state text,
 * progress and a final result.
 */
using System;
using System.Windows.Forms;

namespace UpdateTool
{
  //
  // progress result handling

  public enum TypeProgressAction
  {
    Noting = 0,
    NoAction,
    AnyAction,
    Value,
    Cancel,
    Error,
  }

  public delegate void UpdateStepResultHandler(bool parResult);
  public delegate void UpdateStepStateInfoHandler(String parText, String parStatus, bool parConnect, TypeProgressAction parProgressAction, int parProgressValue);
}
