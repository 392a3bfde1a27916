/*
 * Parameter-dialog callbacks that adjust the visibility, editability and some values of positioned
 * arguments in place, each returning true. UpdateAfterUpload shows two parameters read-only or
 * hides them based on an operating mode pair, and optionally locks a time field. The two validate
 * functions clamp the value in slot 1 to the range in slots 2 and 3. They then set ReadOnly,
 * Disabled and Hidden flags on other slots from the characteristic switch, communication type and
 * configuration priority. The value is written back to slot 1 only at the end.
 */
using MIDETRA.DTM.PrivateFunctions;
using IXRIRIO.DTMCommonTools;

namespace IXRIRIO.DTM3730_X
{
  public class CGlobal
  {
    /// <summary>
    /// Deactivate read & write variables buttons
    /// </summary>
    public static bool UpdateAfterUpload (IFunctionArgument[] a_data, IAppEnvironment a_appEnv)
    {
      CCommon.logCall (a_data);

      int nActOpMode = a_data[0].IntValue;
      int nParam_100_1 = a_data[1].IntValue;
      // Slots 2 and 3 are shown but locked only when the mode is 3 and the second value is 0. In
      // every other case they are hidden and their read-only bit is cleared, so both flags are
      // fully set here.
      bool bActOpModeEqualsAO = (nActOpMode == 3) && (nParam_100_1 == 0);
      // Calls with four or fewer arguments skip the time handling; otherwise slots 4 and 5 are
      // both used.
      bool bHasEditTime = a_data.Length > 4;

      if (bActOpModeEqualsAO)
      {
        a_data[ 2].ParameterFlags |= TParameterFlags.ReadOnly; 
        a_data[ 3].ParameterFlags |= TParameterFlags.ReadOnly;
        a_data[ 2].ParameterFlags &= ~TParameterFlags.Hidden; 
        a_data[ 3].ParameterFlags &= ~TParameterFlags.Hidden;          
      }
      else
      {
        a_data[ 2].ParameterFlags |= TParameterFlags.Hidden; 
        a_data[ 3].ParameterFlags |= TParameterFlags.Hidden;
        a_data[ 2].ParameterFlags &= ~TParameterFlags.ReadOnly; 
        a_data[ 3].ParameterFlags &= ~TParameterFlags.ReadOnly;        
      }

      if (bHasEditTime)
      {
        // Below the threshold, slot 4 stays editable and slots 4 and 5 are zeroed; at or above it,
        // slot 4 is locked and slot 5 is set to 1.
        if (a_data[4].IntValue < 36000)
        {
          a_data[ 4].ParameterFlags &= ~TParameterFlags.Disabled; 
          a_data[ 4].IntValue =  0;
          a_data[ 5].IntValue =  0;
        }
        else
        {
          a_data[ 4].ParameterFlags |= TParameterFlags.Disabled; 
          a_data[ 5].IntValue =  1;
        }
      }
      return true;
    }

    /// <summary>
    /// Validation function of positioner 4 and older.
    /// </summary>
    public static bool globalValidate (IFunctionArgument[] a_args, IAppEnvironment a_appEnv)
    {
      int nCommType     = a_args[0].IntValue;
      double fValue     = a_args[1].DoubleValue;
      double fMinimum   = a_args[2].DoubleValue;
      double fMaximum   = a_args[3].DoubleValue;

      bool bCharacOn    = a_args[4].IntValue != 0;
      int nConfigPrio   = a_args[6].IntValue;

      // Clamping happens first, but the overrides below are assigned afterwards, so 100 is stored
      // unclamped.
      if (fValue < fMinimum)    fValue = fMinimum;
      if (fValue > fMaximum)    fValue = fMaximum;

      // With the characteristic off, communication type 0 forces 100 and priority 0 forces the
      // maximum; when both hold, the maximum wins because it is assigned last.
      if (bCharacOn == false)
      {
        if (nCommType == 0)
          fValue = 100;
        if (nConfigPrio == 0)
          fValue = fMaximum;
      }

      // lock overrunge if characteristic off, no Profibus and actuator signal configuration has priority
      if ( (bCharacOn == false) && (nCommType != 0) &&
        ((nConfigPrio == 1))
        )
      {
          a_args[ 1].ParameterFlags |= TParameterFlags.ReadOnly | TParameterFlags.Disabled;
      }
      else
      {
          a_args[ 1].ParameterFlags &= ~(TParameterFlags.ReadOnly | TParameterFlags.Disabled);
      }

      // lock overunge if characteristic on and HART protocol
      if ((bCharacOn == true) && (nCommType != 0))
          a_args[5].ParameterFlags |= TParameterFlags.Disabled;
      else
          a_args[5].ParameterFlags &= ~TParameterFlags.Disabled;

      // hide limit curves
      if (bCharacOn == false && nConfigPrio == 3)
      {
          a_args[ 7].ParameterFlags |= TParameterFlags.ReadOnly;
          a_args[ 8].ParameterFlags |= TParameterFlags.ReadOnly;

          a_args[ 7].ParameterFlags &= ~TParameterFlags.Hidden; 
          a_args[ 8].ParameterFlags &= ~TParameterFlags.Hidden; 
      }
      else
      {
          a_args[ 7].ParameterFlags &= ~TParameterFlags.ReadOnly;
          a_args[ 8].ParameterFlags &= ~TParameterFlags.ReadOnly;

          a_args[ 7].ParameterFlags |= TParameterFlags.Hidden; 
          a_args[ 8].ParameterFlags |= TParameterFlags.Hidden; 
      }

      // lock startup position according
      int nDeltaTime = (int) (1/a_args[11].DoubleValue + 0.5);
      // The threshold is the reciprocal of slot 11, rounded by adding 0.5 and truncating. Example:
      // 0.5 gives 2, so a slot 9 value of 1 keeps slot 9 editable and zeroes slots 9 and 10.
      if (a_args[9].IntValue < nDeltaTime)
      {
          a_args[ 9].ParameterFlags &= ~TParameterFlags.Disabled; 
          a_args[ 9].IntValue =  0;
          a_args[10].IntValue =  0;
      }
      else
      {
          a_args[ 9].ParameterFlags |= TParameterFlags.Disabled; 
          a_args[10].IntValue =  1;
      }
      // Flags are decided first; the clamped or overridden value replaces slot 1 last.
      a_args[1].DoubleValue = fValue;
      return true;
    }

    /// <summary>
    /// Validation function of positioner 5 and newer.
    /// </summary>
    public static bool globalValidateTV4Style (IFunctionArgument[] a_args, IAppEnvironment a_appEnv)
    {
      int nCommType     = a_args[ 0].IntValue;
      double fValue     = a_args[ 1].DoubleValue;
      double fMinimum   = a_args[ 2].DoubleValue;
      double fMaximum   = a_args[ 3].DoubleValue;

      // Both 0 and 0xFF count as characteristic off here.
      bool bCharacOn    = a_args[ 4].IntValue != 0 && a_args[ 4].IntValue != 0xFF;
      int nConfigPrio   = a_args[ 6].IntValue;
      double fRange     = a_args[ 9].DoubleValue;

      // Unlike globalValidate, this variant applies no overrides after clamping, so slot 1
      // receives the clamped value.
      if (fValue < fMinimum)    fValue = fMinimum;
      if (fValue > fMaximum)    fValue = fMaximum;

      // lock overrange if characteristic off, no Profibus ,no FO configuration and overrange value is positionable
      # region new validate overrange
      if (bCharacOn == false && nCommType != 0 && nConfigPrio == 1)         
      {
          a_args[ 1].ParameterFlags |= TParameterFlags.ReadOnly | TParameterFlags.Disabled;
      }
      else
      { 
          a_args[ 1].ParameterFlags &= ~(TParameterFlags.ReadOnly | TParameterFlags.Disabled);
      }
      # endregion

      // lock overunge if characteristic on and HART protocol
      if (bCharacOn != false && nCommType != 0)
      {
          a_args[5].ParameterFlags |= TParameterFlags.Disabled;
      }
      else
      {
          a_args[5].ParameterFlags &= ~TParameterFlags.Disabled;
      }

      // hide limit curves
      if (bCharacOn == false && nConfigPrio == 3)
      {
          a_args[ 7].ParameterFlags |= TParameterFlags.ReadOnly;
          a_args[ 8].ParameterFlags |= TParameterFlags.ReadOnly;

          a_args[ 7].ParameterFlags &= ~TParameterFlags.Hidden; 
          a_args[ 8].ParameterFlags &= ~TParameterFlags.Hidden; 
      }
      else
      {
          a_args[ 7].ParameterFlags &= ~TParameterFlags.ReadOnly;
          a_args[ 8].ParameterFlags &= ~TParameterFlags.ReadOnly;

          a_args[ 7].ParameterFlags |= TParameterFlags.Hidden; 
          a_args[ 8].ParameterFlags |= TParameterFlags.Hidden; 
      }
  
     
      // lock param values according configuration radio group
      if (a_args[10].IntValue == 1 && 
          a_args[11].IntValue == 0x08)
      {
          // Slot 12 is disabled only when slot 10 is 1 and slot 11 equals 0x08; otherwise it is
          // re-enabled.
          a_args[12].ParameterFlags |= TParameterFlags.Disabled; 
      }
      else
      {
          a_args[12].ParameterFlags &= ~TParameterFlags.Disabled; 
      }                

      a_args[1].DoubleValue = fValue;
      return true;
    }
  }
}
