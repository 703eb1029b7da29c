/*
 * Sets the machine clock from one DateTime through the Visual Basic DateAndTime properties, time
 * of day first, then the date.
 */
using System;
using Microsoft.VisualBasic;
namespace nsoftware.Sys.Internal.Private {
  [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
  public sealed class CSystemTime {

    public static void SetSystemTime(DateTime local) {
      DateAndTime.TimeOfDay = local;
      DateAndTime.Today = local;
    }
  }
}
