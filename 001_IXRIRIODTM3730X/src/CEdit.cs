/*
 * Post-edit callbacks for a valve characteristic editor and for a start-time option; each reads
 * and rewrites an argument array in place. The three characteristic callbacks share one layout: a
 * changed-value position, a characteristic type and a point count of 11, followed by 22 values
 * alternating X and Y. Each first merges edits into a user table kept per system tag in static
 * hashtables. It then selects either a fixed 11-point table or that user table by type and copies
 * it back into the arguments. The callbacks differ in the type numbers assigned to each table and
 * in whether values are written back after a single-value edit.
 */
using System;
using System.Collections;
using MIDETRA.DTM.PrivateFunctions;
using IXRIRIO.DTMCommonTools;

namespace IXRIRIO.DTM3730_X
{
  public class CEdit
  {
    /// <summary>
    /// Keyed by the environment's system tag; each entry is an 11-element array created on first
    /// use and kept for the process lifetime, so user characteristic edits persist across calls and
    /// are shared by all three callbacks.
    /// </summary>
    private static Hashtable m_userValuesX = new Hashtable ();
    private static Hashtable m_userValuesY = new Hashtable ();

    /// <summary>
    /// Each table holds 11 points running from 0 to 100; linear serves as both X and Y, while the
    /// other characteristics use separate X and Y arrays matched by index.
    /// </summary>
    private static double[] m_rLinear                 = new double[] { 0, 10, 20, 30, 40,  50,  60,  70,  80,  90, 100};

    private static double[] m_rEqualPercentX          = new double[] { 0, 35, 47.8, 58, 66.5, 73.8, 80.2, 85.9, 91.1, 95.7, 100};
    private static double[] m_rEqualPercentY          = new double[] { 0, 7.9, 13, 19.4, 27, 35.9, 46.1, 57.7, 70.5, 84.6, 100};

    private static double[] m_rInvEqualPercentX       = new double[] { 0, 1, 2.5, 4.6, 7.8, 12.5, 19.5, 29.7, 44.8, 67.1, 100};
    private static double[] m_rInvEqualPercentY       = new double[] { 0, 10.1, 20.2, 30.2, 40.2, 50.2, 60.2, 70.2, 80.1, 90, 100};

    private static double[] m_rLinearButterflyX       = new double[] { 0, 1.6, 4.4, 6.0, 12.1, 15.9, 33.4, 45.4, 63.3, 81.6, 100};
    private static double[] m_rLinearButterflyY       = new double[] { 0, 8.6, 19.6, 23.9, 33.6, 38.8, 55.0, 64.2, 75.1, 86.1, 100};

    private static double[] m_rEqualPercentButterflyX = new double[] { 0, 17.7, 31.4, 50.2, 65.5, 72.6, 78.7, 90.6, 93.5, 96.1, 100};
    private static double[] m_rEqualPercentButterflyY = new double[] { 0, 10.5, 18.4, 30.9, 43.8, 50.7, 58.2, 75.6, 81.3, 87.9, 100};

    private static double[] m_rLinearRotaryX          = new double[] { 0, 7.2, 11.8, 15.9, 21.4, 43.6, 61.9, 72.9, 82.3, 89.5, 100};
    private static double[] m_rLinearRotaryY          = new double[] { 0, 14, 21.5, 27, 32.5, 50.8, 66.7, 74.5, 81.6, 88.3, 100};

    private static double[] m_rEqualPercentRotaryX    = new double[] { 0, 18.3, 32.4, 43.9, 54.8, 61.4, 67.4, 76.9, 84.7, 90.7, 100};
    private static double[] m_rEqualPercentRotaryY    = new double[] { 0, 8.6, 12.9, 16.8, 22.7, 28.2, 35.7, 50.4, 64.2, 76.9, 100};

    private static double[] m_rLinearKugelsegX        = new double[] { 0, 4.2, 7.0, 14.5, 26.4, 41.9, 66.6, 85.3, 93.5, 96.0, 100};
    private static double[] m_rLinearKugelsegY        = new double[] { 0, 13.7, 19.8, 29.1, 41.3, 53.5, 68.3, 79.0, 84.2, 88.7, 100};

    private static double[] m_rEqualPercentKugelsegX  = new double[] { 0, 3.9, 6.3, 9.8, 32.0, 52.4, 65.7, 78.8, 92.2, 95.4, 100};
    private static double[] m_rEqualPercentKugelsegY  = new double[] { 0, 9.5, 13.2, 14.9, 24.9, 36.8, 48.3, 62.5, 81.5, 87.7, 100};

    private static double[] m_rUserDefaultX           = new double[] { 0, 17.7, 31.4, 50.2, 65.5, 72.6, 78.7, 90.6, 93.5, 96.1, 100};
    private static double[] m_rUserDefaultY           = new double[] { 0, 10.5, 18.4, 30.9, 43.8, 50.7, 58.2, 75.7, 81.3, 87.9, 100};
    
    #region HelperFunctions

    /// <summary>
    /// Returns the stored array itself, not a copy, so callers that write into it change the saved
    /// user characteristic for that tag.
    /// </summary>
    private static double[] getUserValuesX (string a_strID)
    {
      if (m_userValuesX.ContainsKey (a_strID))
        return (double[]) m_userValuesX[ a_strID];

      // The first request for a tag seeds a private copy of the default X values; copying keeps
      // later edits from altering the shared default array.
      double[] rUserList =  new double [m_rUserDefaultX.Length];
      m_rUserDefaultX.CopyTo (rUserList, 0);
      m_userValuesX.Add (a_strID, rUserList);
      return rUserList;
    }

    private static double[] getUserValuesY (string a_strID)
    {
      if (m_userValuesY.ContainsKey (a_strID))
        return (double[]) m_userValuesY[ a_strID];

      double[] rUserList =  new double [m_rUserDefaultY.Length];
      m_rUserDefaultY.CopyTo (rUserList, 0);
      m_userValuesY.Add (a_strID, rUserList);
      return rUserList;
    }
    #endregion

    // *************************************************************
    // ********************* Start post edit features **************
    // *************************************************************
    /// <summary>
    /// Post edit function for the characteristic of positioners w/o HART.
    /// </summary>
    public static bool PostEditInternalCharacteristic (IFunctionArgument[] a_data, IAppEnvironment a_appEnv)
    {
      CCommon.logCall (a_data);

      int nOffset = 0;
      // Slots 0 to 2 are header values and point values start at index 3, which is why the
      // write-back below resets the offset to 3.
      int nHotParamCount    = a_data[nOffset].IntValue;   ++nOffset;
      int nCharType         = a_data[nOffset].IntValue;   ++nOffset;
      int nPointNumber      = a_data[nOffset].IntValue;   ++nOffset;

      // Only 11-point characteristics are handled; any other count returns false without touching
      // the arguments or the stored tables.
      if (nPointNumber != 11)
        return false;

      // Fetched before any branch, so the user table exists for the tag even when nothing is
      // stored; the switch may still select it for the write-back.
      double[] rUserListX    = getUserValuesX (a_appEnv.SystemTag);
      double[] rUserListY    = getUserValuesY (a_appEnv.SystemTag);

      // -3 means no single change is known. For the user type (9 here), all values are taken as a
      // full user update; for any other type, nothing is stored.
      if (nHotParamCount == -3)
      {
        if (nCharType == 9)
        {
          nHotParamCount = -2;  // select user characteristic
        }
        else
        {
          nHotParamCount = -1;  // default 
        }
      }

      // -2 copies all 22 incoming values into the stored user table; even positions are X and odd
      // positions are Y, so position 7 becomes Y[3].
      if (nHotParamCount == -2 )
      {
        for (int nPointCount = 0; nPointCount < nPointNumber * 2;  ++nPointCount)
        {
          double fValue = a_data[nOffset].DoubleValue;   ++nOffset;

          int nIndex = nPointCount/2;   // because HotParamCount will added both  fo every one is a parameter

          if (nPointCount % 2 == 0)
            rUserListX[ nIndex]  = fValue;
          else
            rUserListY[ nIndex]  = fValue;
        }
      }

      // A non-negative value is the position of one changed value within the 22. Example: 5 reads
      // a_data[8]; 5/2 = 2 and 5 is odd, so Y[2] is updated.
      if (nHotParamCount >=0)
      {
        nOffset += nHotParamCount;
        double fValue = a_data[nOffset].DoubleValue;  ++nOffset;

        int nIndex = nHotParamCount/2;
        if (nHotParamCount % 2 == 0)
          rUserListX[ nIndex] = fValue;
        else
          rUserListY[ nIndex] = fValue;
      }

      // Rewind to the first point value for the write-back.
      nOffset = 3;
      double[] rCharTableX = m_rUserDefaultX;
      double[] rCharTableY = m_rUserDefaultY;

      // Unknown types fall through to the linear table, which is used for both axes.
      switch (nCharType)
      {
        case 1: // TV4ID_CHARTYPE_EQUAL_PERCENTAGE            // 1
          rCharTableX =  m_rEqualPercentX;
          rCharTableY =  m_rEqualPercentY;
          break;
	      case 2: // TV4ID_CHARTYPE_INVERSE_EQUAL_PERCENTAGE     // 2
          rCharTableX =  m_rInvEqualPercentX;
          rCharTableY =  m_rInvEqualPercentY;
          break;
	      case 3: // TV4ID_CHARTYPE_LINEAR_BUTTERFLY             // 3
          rCharTableX =  m_rLinearButterflyX;
          rCharTableY =  m_rLinearButterflyY;
          break;
	      case 4: // TV4ID_CHARTYPE_EQUAL_PERCENTAGE_BUTTERFLY   // 4
          rCharTableX =  m_rEqualPercentButterflyX;
          rCharTableY =  m_rEqualPercentButterflyY;
          break;
	      case 5: // TV4ID_CHARTYPE_LINEAR_ROTARY                // 5
          rCharTableX =  m_rLinearRotaryX;
          rCharTableY =  m_rLinearRotaryY;
          break;
	      case 6: // TV4ID_CHARTYPE_EQUAL_PERCENTAGE_ROTARY      // 6
          rCharTableX =  m_rEqualPercentRotaryX;
          rCharTableY =  m_rEqualPercentRotaryY;        
          break;
	      case 7: // TV4ID_CHARTYPE_LINEAR_KUGELSCHIEBER         // 7
          rCharTableX =  m_rLinearKugelsegX;
          rCharTableY =  m_rLinearKugelsegY;
          break;
	      case 8: // TV4ID_CHARTYPE_EQUAL_PERCENTAGE_KUGELSCHIEBER // 8
          rCharTableX =  m_rEqualPercentKugelsegX;
          rCharTableY =  m_rEqualPercentKugelsegY;
          break;
	      case 9: // user table                                  // 9
          rCharTableX =  rUserListX;
          rCharTableY =  rUserListY;
          break;
        case 0:
        default:
          rCharTableX = m_rLinear;
          rCharTableY = m_rLinear;
          break;
      }

      // All 22 values are rewritten here on every successful call, so the arguments afterwards
      // show the selected table. For the user type this echoes the just-updated user values; for a
      // fixed type any edit is replaced.
      for (int nPointCount = 0; nPointCount < nPointNumber; ++nPointCount)
      {
        a_data[nOffset].DoubleValue = rCharTableX[ nPointCount]; ++nOffset;
        a_data[nOffset].DoubleValue = rCharTableY[ nPointCount]; ++nOffset;
      }
      return true;
    }

    /// <summary>
    /// Post edit function for the characteristic of positioner 5.0 and higher with HART.
    /// </summary>
    public static bool PostEditInternalCharacteristicHART (IFunctionArgument[] a_data, IAppEnvironment a_appEnv)
    {
      CCommon.logCall (a_data);

      int nOffset = 0;
      int nHotParamCount = a_data[ nOffset].IntValue  ; ++ nOffset; 
      int nCharType      = a_data[ nOffset].IntValue  ; ++ nOffset; 
      int nPointNumber   = a_data[ nOffset].IntValue  ; ++ nOffset; 

      if (nPointNumber != 11)
        return false;

      double[] rUserListX    = getUserValuesX (a_appEnv.SystemTag);
      double[] rUserListY    = getUserValuesY (a_appEnv.SystemTag);

      if (nHotParamCount == -3)
      {
        // In this variant the user table is type 3, so the -3 decision and the switch below test
        // for 3 instead of 9.
        if (nCharType == 3)
        {
          nHotParamCount = -2;  // select user characteristic
        }
        else
        {
          nHotParamCount = -1;  // default 
        }
      }

      if (nHotParamCount == -2 )
      {
        for (int nPointCount = 0; nPointCount < nPointNumber * 2;  ++nPointCount)
        {
          double fValue = a_data[nOffset].DoubleValue;   ++nOffset;

          int nIndex = nPointCount/2;   // because HotParamCount will added both  for every one is a parameter

          if (nPointCount % 2 == 0)
            rUserListX[ nIndex]  = fValue;
          else
            rUserListY[ nIndex]  = fValue;
        }
      }

      if (nHotParamCount >=0)
      {
        nOffset += nHotParamCount;
        double fValue = a_data[nOffset].DoubleValue;  ++nOffset;

        int nIndex = nHotParamCount/2;
        if (nHotParamCount % 2 == 0)
          rUserListX[ nIndex] = fValue;
        else
          rUserListY[ nIndex] = fValue;
      }

      nOffset = 3;
      double[] rCharTableX = m_rUserDefaultX;
      double[] rCharTableY = m_rUserDefaultY;

      // Fixed tables here are numbered 10 to 15 and the user table is 3. Types 1 and 2 keep their
      // meaning, and 0 or any other number selects linear.
      switch (nCharType)
      { 
        case 1:  // TV4ID_CHARTYPE_EQUAL_PERCENTAGE            // 1
          rCharTableX =  m_rEqualPercentX;
          rCharTableY =  m_rEqualPercentY;
          break;
	      case 2:  // TV4ID_CHARTYPE_INVERSE_EQUAL_PERCENTAGE     // 2
          rCharTableX =  m_rInvEqualPercentX;
          rCharTableY =  m_rInvEqualPercentY;
          break;
	      case 10: // TV4ID_CHARTYPE_LINEAR_BUTTERFLY             // 10 - 0x0A
          rCharTableX =  m_rLinearButterflyX;
          rCharTableY =  m_rLinearButterflyY;
          break;
	      case 11: // TV4ID_CHARTYPE_EQUAL_PERCENTAGE_BUTTERFLY   // 11 - 0x0B
          rCharTableX =  m_rEqualPercentButterflyX;
          rCharTableY =  m_rEqualPercentButterflyY;
          break;
	      case 12: // TV4ID_CHARTYPE_LINEAR_ROTARY                // 12 - 0x0C
          rCharTableX =  m_rLinearRotaryX;
          rCharTableY =  m_rLinearRotaryY;
          break;
	      case 13: // TV4ID_CHARTYPE_EQUAL_PERCENTAGE_ROTARY      // 13 - 0x0D
          rCharTableX =  m_rEqualPercentRotaryX;
          rCharTableY =  m_rEqualPercentRotaryY;        
          break;
	      case 14: // TV4ID_CHARTYPE_LINEAR_KUGELSCHIEBER         // 14 - 0x0E
          rCharTableX =  m_rLinearKugelsegX;
          rCharTableY =  m_rLinearKugelsegY;
          break;
	      case 15: // TV4ID_CHARTYPE_EQUAL_PERCENTAGE_KUGELSCHIEBER // 15 - 0x0F
          rCharTableX =  m_rEqualPercentKugelsegX;
          rCharTableY =  m_rEqualPercentKugelsegY;
          break;
	      case 3:  // user table                                  // 3  - 0x03
          rCharTableX =  rUserListX;
          rCharTableY =  rUserListY;
          break;
        case 0:  
        default:
          rCharTableX = m_rLinear;
          rCharTableY = m_rLinear;
          break;
      }

      for (int nPointCount = 0; nPointCount < nPointNumber; ++nPointCount)
      {
        // After a single-value edit the arguments are left as entered and the offset just steps
        // over each X/Y pair; only -1 and -2 write the selected table back.
        if (nHotParamCount >= 0)    // skip fix table
          nOffset += 2;
        else
        {
          a_data[nOffset].DoubleValue = rCharTableX[ nPointCount]; ++nOffset;
          a_data[nOffset].DoubleValue = rCharTableY[ nPointCount]; ++nOffset;
        }
      }
      return true;
    }


    /// <summary>
    /// Post edit function for the characteristic of positioner 7 and higher.
    /// </summary>
    public static bool PostEditInternalCharacteristicFF (IFunctionArgument[] a_data, IAppEnvironment a_appEnv)
    {
      CCommon.logCall (a_data);

      int nOffset = 0;
      int nHotParamCount = a_data[nOffset].IntValue;   ++nOffset;
      int nCharType      = a_data[nOffset].IntValue;   ++nOffset;
      int nPointNumber   = a_data[nOffset].IntValue;   ++nOffset;

      if (nPointNumber != 11)
        return false;

      double[] rUserListX    = getUserValuesX (a_appEnv.SystemTag);
      double[] rUserListY    = getUserValuesY (a_appEnv.SystemTag);

      if (nHotParamCount == -3)
      {
        if (nCharType == 3)  
        {
          nHotParamCount = -2;  // select user characteristic
        }
        else
        {
          nHotParamCount = -1;  // default 
        }
      }

      if (nHotParamCount == -2 )
      {
        for (int nPointCount = 0; nPointCount < nPointNumber * 2;  ++nPointCount)
        {
          double fValue = a_data[nOffset].DoubleValue;   ++nOffset;

          int nIndex = nPointCount/2;   // because HotParamCount adds both  for every one is a parameter

          if (nPointCount % 2 == 0)
            rUserListX[ nIndex]  = fValue;
          else
            rUserListY[ nIndex]  = fValue;
        }
      }

      if (nHotParamCount >=0)
      {
        nOffset += nHotParamCount;
        double fValue = a_data[nOffset].DoubleValue;  ++nOffset;

        int nIndex = nHotParamCount/2;
        if (nHotParamCount % 2 == 0)
          rUserListX[ nIndex] = fValue;
        else
          rUserListY[ nIndex] = fValue;
      }

      nOffset = 3;
      double[] rCharTableX = m_rUserDefaultX;
      double[] rCharTableY = m_rUserDefaultY;

      switch (nCharType)
      { 
        // Type numbering differs again: equal percentage and inverse equal percentage are 8 and 9,
        // types 10 to 15 match the HART variant, and 3 is the user table.
        case 8: // TV4ID_CHARTYPE_EQUAL_PERCENTAGE            // 8 LinCharProtocol_EQUAL_PERCENTAGE
          rCharTableX =  m_rEqualPercentX;
          rCharTableY =  m_rEqualPercentY;
          break;
	      case 9: // TV4ID_CHARTYPE_INVERSE_EQUAL_PERCENTAGE     // 9
          rCharTableX =  m_rInvEqualPercentX;
          rCharTableY =  m_rInvEqualPercentY;
          break;
	      case 10: // TV4ID_CHARTYPE_LINEAR_BUTTERFLY             // 10 - 0x0A
          rCharTableX =  m_rLinearButterflyX;
          rCharTableY =  m_rLinearButterflyY;
          break;
	      case 11: // TV4ID_CHARTYPE_EQUAL_PERCENTAGE_BUTTERFLY   // 11 - 0x0B
          rCharTableX =  m_rEqualPercentButterflyX;
          rCharTableY =  m_rEqualPercentButterflyY;
          break;
	      case 12: // TV4ID_CHARTYPE_LINEAR_ROTARY                // 12 - 0x0C
          rCharTableX =  m_rLinearRotaryX;
          rCharTableY =  m_rLinearRotaryY;
          break;
	      case 13: // TV4ID_CHARTYPE_EQUAL_PERCENTAGE_ROTARY      // 13 - 0x0D
          rCharTableX =  m_rEqualPercentRotaryX;
          rCharTableY =  m_rEqualPercentRotaryY;        
          break;
	      case 14: // TV4ID_CHARTYPE_LINEAR_KUGELSCHIEBER         // 14 - 0x0E
          rCharTableX =  m_rLinearKugelsegX;
          rCharTableY =  m_rLinearKugelsegY;
          break;
	      case 15: // TV4ID_CHARTYPE_EQUAL_PERCENTAGE_KUGELSCHIEBER // 15 - 0x0F
          rCharTableX =  m_rEqualPercentKugelsegX;
          rCharTableY =  m_rEqualPercentKugelsegY;
          break;
	      case 3:  // user table                                      // 3 
          rCharTableX =  rUserListX;
          rCharTableY =  rUserListY;
          break;
        case 0:          
        default:
          rCharTableX = m_rLinear;
          rCharTableY = m_rLinear;
          break;
      }

      for (int nPointCount = 0; nPointCount < nPointNumber; ++nPointCount)
      {
        if (nHotParamCount >= 0)    // skip fix table
          nOffset += 2;
        else
        {
          a_data[nOffset].DoubleValue = rCharTableX[ nPointCount]; ++nOffset;
          a_data[nOffset].DoubleValue = rCharTableY[ nPointCount]; ++nOffset;
        }
      }
      return true;
    }

    public static bool PostEditStartTimeOnOff (IFunctionArgument[] a_args, IAppEnvironment a_appEnv)
    {
      CCommon.logCall (a_args);

      // A nonzero flag in slot 0 locks slot 1 and fills it from slot 2; zero unlocks slot 1 and
      // clears it.
      int nTimeOnOff    = a_args[0].IntValue;
      if (nTimeOnOff != 0)
      {
        a_args[1].ParameterFlags |= TParameterFlags.Disabled;
        // Rounds the reciprocal by adding 0.5 before truncating. Example: 0.3 gives 3.33 + 0.5 =
        // 3.83, stored as 3; 0.25 gives 4.5, stored as 4.
        a_args[1].IntValue = (int) (1/a_args[2].DoubleValue + 0.5);
      }
      else
      {
        // Clearing only the Disabled bit leaves any other flags on slot 1 as they were.
        a_args[1].ParameterFlags &= ~TParameterFlags.Disabled;
        a_args[1].IntValue = 0;
      }
      return true;
    }
    // *************************************************************
    // ********************* End post edit features ****************
    // *************************************************************
  }
}
