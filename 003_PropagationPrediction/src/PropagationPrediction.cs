/*
 * Produces 24 hourly SNR and reliability values for a shortwave path between two six-character
 * locators by building a JSON request, passing it to the Predict export of dvoa.dll and parsing
 * the text it returns. LoadDll must run first to bind PredictFunction, and UnloadDll releases the
 * library. PredictPropagation first gets the range from RangeAndBearing, and for short paths it
 * returns a fixed frequency-scaled table without calling the library. Otherwise CreateDVOACapQuery
 * converts the locators through GridSquareToDecimalDegrees and formats the numbers through
 * FormatDouble. Errors are not thrown but stored in strError, which each prediction clears and
 * GetError reads, while optional timing totals build up across calls until ResetAverageTime clears
 * them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;

using System.Runtime.InteropServices;   // Add for P/Invoke


namespace PropagationPrediction
{
   // P/Invoke to load and use dvoa.dll


   public class PredictionClass
   {


      /// <summary>
      /// Module handle from LoadLibrary; zero means there is nothing to free, and UnloadDll sets it
      /// back to zero so a second call does nothing.
      /// </summary>
      private IntPtr pDll = IntPtr.Zero;
      /// <summary>
      /// Last error text; PredictPropagation clears it at the start of each call and helpers
      /// overwrite it, so GetError reports only the latest failure of the most recent prediction.
      /// </summary>
      private string strError = "";
      private string strErrorStage = "";
      private IntPtr pAddressOfFunctionToCall;
      /// <summary>
      /// Bound by LoadDll; until then it is null, and invoking it in PredictPropagation throws
      /// inside the try block, so the failure ends up in strError.
      /// </summary>
      private Predict PredictFunction;
      /// <summary>
      /// Timing state shared by ResetAverageTime, PredictPropagation and GetAverageTime; the total
      /// is in milliseconds and the count is the number of timed calls.
      /// </summary>
      private bool blnEnableTiming;
      private int intPredictionCount;
      private double dblTotalPredictionTime;


      [DllImport("kernel32.dll")]
      public static extern IntPtr LoadLibrary(string dllToLoad);

      [DllImport("kernel32.dll")]
      public static extern IntPtr GetProcAddress(IntPtr hModule, string procedureName);

      [DllImport("kernel32.dll")]
      public static extern bool FreeLibrary(IntPtr hModule);

      /// <summary>
      /// Stdcall export that takes one ANSI string (the JSON request) and returns a pointer to ANSI
      /// text, which PredictPropagation reads with PtrToStringAnsi.
      /// </summary>
      [UnmanagedFunctionPointer(CallingConvention.StdCall)]
      delegate IntPtr Predict([MarshalAs(UnmanagedType.LPStr)] string strInputparam);



      /// <summary>
      /// The directory is joined to the file name with no separator added, so it must end with one,
      /// e.g. "C:\App\" gives "C:\App\dvoa.dll".
      /// </summary>
      public bool LoadDll( string strProgramDirectory )
      {

         // Loads the library and gets the address of the predict fundtion

         string strDVOApath = strProgramDirectory + "dvoa.dll";

         // Return an error if the file can't be found
         if (!File.Exists(strDVOApath))
         {
            strError = "Cannot find dvoa.dll";
            return false ;
         }


         // Load the dll and get the address of the Predict routine
         pDll = LoadLibrary(strDVOApath);
         if (pDll == IntPtr.Zero)
         {
            strError = "Cannot load dvoa.dll";
            return false;
         }
         // Looks up the export named Predict; the delegate made below is what
         // PredictPropagation invokes.
         pAddressOfFunctionToCall = GetProcAddress(pDll, "Predict");
         if (pAddressOfFunctionToCall == IntPtr.Zero)
         {
            strError = "Cannot find Predict in dvoa.dll";
            UnloadDll();
            return false;
         }
         PredictFunction = (Predict)Marshal.GetDelegateForFunctionPointer(pAddressOfFunctionToCall, typeof(Predict));
         return true;
      }


      public void UnloadDll()
      {
         // Unloads the library
         if (pDll != IntPtr.Zero)
         {
            FreeLibrary(pDll);
            pDll = IntPtr.Zero;
         }
      }

      public string GetError()
      {
         // Returns the last error string
         return strError;
      }

      public void ResetAverageTime( bool blnEnable )
      {
         // Sets the flag to control whether we do timing or not.
         // Call once with blnEnable = true to enable and then make calls to PredictPropagation
         // until you have results you are happy with
         // Call again with true to reset the average time back to zero and start again
         // Use blnEnable to turn it off after you have measured the performance.
         // Average time is divided by the total number of calls to the prediction function
         // e.g. if 500 calls take 2.5 seconds in total the figure will be 5 (milliseconds)
         blnEnableTiming = blnEnable;
         // Both totals are cleared whenever this is called, so the average never mixes runs;
         // passing false also zeroes them, after which GetAverageTime returns 0.
         intPredictionCount = 0;
         dblTotalPredictionTime = 0.0;
      }
      public double GetAverageTime()
      {
         // Gets the average prediction time in milliseconds for each call since the last call to resetaveragetime
         if (intPredictionCount > 0)
            return dblTotalPredictionTime / (double)intPredictionCount;
         else
            return 0.0;
      }
      public int[,] PredictPropagation(string strFromGridSquare, string strToGridSquare, double dblFrequency, PropagationParameters objParameters)
      {
         // Returns a 2D array with one row per hour holding the predicted SNR in column 0
         // and the reliability as a percentage in column 1.
         // Negative values are returned as 0.

         int i;
         // Rows are hours 0 to 23; column 0 holds SNR and column 1 reliability.
         int[,] intReturnArray = new int[24, 2];
         DateTime startDate = new DateTime();
         RangeBearing objRangeBearing = new RangeBearing();
         bool blnShortPath;
         int intScaledFrequency;

         // Clear the error
         strError = "";

         // If we need to time the prediction for debugging only we grab the time now
         if (blnEnableTiming) startDate = DateTime.UtcNow;

         // Reject prediction if less than 50km or less than 70km for frequency < 10MHz
         objRangeBearing = RangeAndBearing(strFromGridSquare, strToGridSquare);
         // blnShortPath marks a path too short to predict. RangeAndBearing returns 1000 km when a
         // locator fails to convert, so a bad locator never takes this branch and fails later in
         // CreateDVOACapQuery instead.
         blnShortPath = false;
         
         // Example: at 7000 with a 60 km range the first test holds; at 14000 with 60 km neither
         // test holds and the library is called.
         if (dblFrequency < 10000.0 && objRangeBearing.m_intRange < 70)
            blnShortPath = true;
         else if (objRangeBearing.m_intRange < 50)
            blnShortPath = true;

         // If the path is too short to predict, fill every hour with a fixed value scaled from the frequency
         if (blnShortPath == true)
         {
            // Example: 7000 / 1500000 truncates to 0, giving 101 in every cell. This branch
            // returns before the timing update, so short paths are not counted in the average.
            intScaledFrequency = 101 - (int)(dblFrequency / 1500000.0);
            for (i = 0; i < 24; i++)
            {
               intReturnArray[i, 0] = intScaledFrequency;
               intReturnArray[i, 1] = intScaledFrequency;
            }
            return intReturnArray;
         }

         // Clear the SNR and reliability arrays
         for (i = 0; i < 24; i++)
         {
            // Every cell starts at 0, so hours missing from the output, or a failed call, leave 0
            // in the result.
            intReturnArray[i, 0] = 0;
            intReturnArray[i, 1] = 0;
         }

         try
         {
            // Create a JSON request for DVOA
            string strInputparams = CreateDVOACapQuery(strFromGridSquare, strToGridSquare, dblFrequency, objParameters);

            // Check the JSON was OK
            if (strInputparams == "")
               return intReturnArray;

            // The request is marshalled as ANSI, and the returned pointer is read as ANSI text up
            // to its terminating null and then split into lines.
            IntPtr ptr = PredictFunction(strInputparams);
            string value = Marshal.PtrToStringAnsi(ptr);
            StringReader reader = new StringReader(value);
            string strLine;

            // Hours in the request start at 1, so the first block fills row 1, and after hour 23
            // the index wraps so hour 24 lands in row 0; the row number therefore equals the hour
            // modulo 24.
            i = 1;
            do
            {
               // Should break when readline appears to have no data
               strLine = reader.ReadLine();
               if (strLine != null)
               {
                  // Only lines ending in SNR or REL are used; each SNR line must come before its
                  // REL line, because only the REL branch moves to the next hour.
                  if (strLine.EndsWith("SNR"))
                  {
                     // Get the SNR value but keep it >=0
                     try
                     {
                        // Characters 11 to 15 of the line hold the value; a short or unparsable
                        // line throws and is caught to give 0, and negatives are clamped to 0.
                        intReturnArray[i, 0] = Math.Max(0, Convert.ToInt32(strLine.Substring(11, 5).Trim()));
                     }
                     catch
                     {
                        intReturnArray[i, 0] = 0;
                     }

                  }
                  else if (strLine.EndsWith("REL"))
                  {
                     // Remove the decimal point so that e.g. 0.90 becomes 090
                     string strValue = strLine.Substring(11, 5).Trim();
                     // Example: "1.00" becomes "100". Remove runs outside the inner try, so a
                     // field of fewer than two characters throws to the outer catch, which ends
                     // parsing and records the error.
                     strValue = strValue.Remove(1, 1);
                     // Get the reliability value but keep it >=0
                     try
                     {
                        intReturnArray[i, 1] = Math.Max(0, Convert.ToInt32(strValue));
                     }
                     catch
                     {
                        intReturnArray[i, 1] = 0;
                     }

                     // Move to next hour, roll around after 23 going back to zero.
                     i++;
                     if (i > 23)
                     {
                        i = 0;
                     }
                  }
               }
            } while (strLine != null);
         }
         catch (Exception e)
         {
            // Any failure here, including a null delegate before LoadDll, is recorded rather than
            // thrown, and rows already parsed are kept.
            strError = "Exception running dvoa.dll: " + e.Message;
         }

         if (blnEnableTiming)
         {
            // Wall-clock time since startDate, added only for calls that get this far.
            dblTotalPredictionTime = dblTotalPredictionTime + (DateTime.UtcNow - startDate).TotalMilliseconds;
            intPredictionCount++;
         }

         return intReturnArray;
      }


      private string CreateDVOACapQuery(string strGSTran, string strGSRcv, double dblFrequency, PropagationParameters objParameters)
      {
         // Makes the JSON material for a DVOA request

         string strTxLat;
         string strTxLong;
         string strRxLat;
         string strRxLong;
         int intCurrentMonth;

         // Create strings for the output parameters
         string strFrequency;
         string strTxPower;
         string strSnr;
         string strMultipathPower;
         string strDelay;
         string strMinAngle;
         // SSN is not a string

         try
         {

            // SSN given in objParameters
            double dblSSN = objParameters.dblSSN;
            // The month in the request is the current UTC month rather than a parameter, so the
            // same inputs can predict differently in different months.
            intCurrentMonth = DateTime.UtcNow.Month;

            // Convert the locators to Lat/Lon pairs
            if (!GridSquareToDecimalDegrees(strGSTran, out strTxLat, out strTxLong, false, true))
            {
               strError = "Error converting grid square: " + strGSTran;
               return "";
            }
            if (!GridSquareToDecimalDegrees(strGSRcv, out strRxLat, out strRxLong, false, true))
            {
               strError = "Error converting grid square: " + strGSRcv;
               return "";
            }

            // Convert the rest of the parameters
            strFrequency = FormatDouble(dblFrequency / 1000.0, 5, 2,false);
            // Example: frequency 14100 becomes "14.10" in width 5, while power 50 becomes
            // "50.0000", which is wider than 6, so no padding is added.
            strTxPower = FormatDouble(objParameters.intTxPower, 6, 4,false);
            strSnr = FormatDouble(objParameters.intRequiredSNR,4,1,false);
            strMultipathPower = FormatDouble(objParameters.dblMultipathTolerance, 5,2,false);
            strDelay = FormatDouble(objParameters.dblMultipathDelay, 6,3,false);
            strMinAngle = FormatDouble(objParameters.dblMinAngle, 4,1,false);

            // Leading pad spaces are valid JSON whitespace. Coordinates are signed degrees because
            // blnNegativeValues was true. The request asks for hours 1 to 24 in one run with one
            // frequency, and it fixes required reliability at 0.9 and long path at false.
            return "{" +
                    "\"Arguments\": {" +
                    "\"RxLocations\": [" +
                    "{\"Lat\": " + strRxLat + ", \"Lon\": " + strRxLong + ", \"Label\": \"Receiver\"}" +
                    "]," +
                    "\"Hours\": {\"Start\": 1, \"Step\": 1, \"Count\": 24}," +
                    "\"Freqs\": [" + strFrequency + "]," +
                    "\"IncludeMuf\": " + objParameters.blnIncludeMUF.ToString() +
                    "}," +
                    "\"Params\": {" +
                    "  \"RequiredReliability\": 0.9,  \"Ssn\": " + dblSSN.ToString(System.Globalization.CultureInfo.InvariantCulture) + ",  \"MinAngle\": " + strMinAngle + ",  \"ManMadeNoiseAt3MHz\": " + objParameters.intManmadeNoise.ToString() + ",  \"LongPath\": false," +
                    "  \"Month\": " + intCurrentMonth.ToString() + "," +
                    "  \"RequiredSnr\": " + strSnr + "," +
                    "  \"MultipathPowerTolerance\": " + strMultipathPower + "," +
                    "  \"MaxTolerableDelay\": " + strDelay + "," +
                    "  \"TxLoc\": {\"Lat\": " + strTxLat + ", \"Lon\": " + strTxLong + ", \"Label\": \"Transmitter\"}," +
                    "  \"TxPower\": " + strTxPower +
                    "}," +
                    "\"Outputs\": [ \"SNR\", \"REL\"],\"OutputFormat\": \"voa\"}";
         } 
         catch (Exception e)
         {
            strError = "Exception making parameters for dvoa.dll: " + e.Message;
            return "";
         }
      }

      private RangeBearing RangeAndBearing(string strFromGridSquare, string strToGridSquare)
      {
         // Calculates the range and bearing from the centre of one grid square to another
         // Returns the answer in a Range Bearing Structure

         double dblLat1 = 0.0;
         double dblLong1 = 0.0;
         double dblLat2 = 0.0;
         double dblLong2 = 0.0;
         double dblSinDeltaLong;
         double dblSin;
         double dblDecDegToRad;
         double dblRadDecDeg;
         double dblAngle;
         double dblDistance;
         double dblTan;
         RangeBearing objResult;
         double dblDeltaLong;
         // Defaults returned when either locator fails to convert: range 1000 and bearing 0, so
         // callers treat the path as long rather than short.
         objResult.m_intRange = 1000;
         objResult.m_intBearing = 0;
         if (!GridSquareToLatitudeLongitude(strFromGridSquare, ref dblLat1, ref dblLong1))
            return objResult;
         if (!GridSquareToLatitudeLongitude(strToGridSquare, ref dblLat2, ref dblLong2))
            return objResult;
         try
         {

            // Wraps the longitude difference into -180 to 180 so the shorter way round is used;
            // e.g. 170 to -170 gives -340, which becomes 20.
            dblDeltaLong = (dblLong2 - dblLong1);
            if (dblDeltaLong < -180.0)
               dblDeltaLong = dblDeltaLong + 360.0;
            else if (dblDeltaLong > 180.0)
               dblDeltaLong = dblDeltaLong - 360.0;
            dblDecDegToRad = Math.PI / 180.0;                                          // To convert decimal degrees to radians
            dblRadDecDeg = 180.0 / Math.PI;                                            // To convert radians to decimal degrees
            // Spherical law of cosines: this is the cosine of the central angle, and one minus its
            // square on the next line is the square of its sine.
            dblDistance = (Math.Sin(dblLat1 * dblDecDegToRad) * Math.Sin(dblLat2 * dblDecDegToRad)) + (Math.Cos(dblLat1 * dblDecDegToRad) * Math.Cos(dblLat2 * dblDecDegToRad) * Math.Cos(dblDeltaLong * dblDecDegToRad));
            dblSinDeltaLong = 1.0 - (dblDistance * dblDistance);
            // 3437.7467707849396 equals 60 × 180 / π, which turns radians into arc-minutes that
            // the later conversion treats as nautical miles. When the cosine is 0 or negative the
            // angle is at least 90 degrees, so the else arm builds it as 90 plus the excess in
            // degrees, times 60; a cosine of exactly 0 gives atan of infinity, which is exactly
            // 90.
            if (dblDistance > 0.0)
               dblDistance = (3437.7467707849396 * Math.Atan(Math.Sqrt(dblSinDeltaLong) / dblDistance));
            else
               dblDistance = (60.0 * ((90.0 + (dblRadDecDeg * (Math.PI / 2.0 - Math.Atan(Math.Sqrt(dblSinDeltaLong) / (-dblDistance)))))));
            dblDistance = 1.8515 * dblDistance;          // Convert nautical miles to kilometres
            dblTan = (Math.Cos(dblLat1 * dblDecDegToRad) * Math.Tan(dblLat2 * dblDecDegToRad)) - (Math.Sin(dblLat1 * dblDecDegToRad) * Math.Cos(dblDeltaLong * dblDecDegToRad));
            dblSin = Math.Sin(dblDeltaLong * dblDecDegToRad);
            // Atan2 gives the initial bearing from the first point in the range -180 to 180
            // degrees; negatives are shifted, e.g. -90 becomes 270.
            dblAngle = dblRadDecDeg * Math.Atan2(dblSin, dblTan);
            if (dblAngle < 0.0)
               dblAngle = 360.0 + dblAngle;
            // Rounding can give 360 for bearings just west of north.
            objResult.m_intRange = Convert.ToInt32(Math.Round(dblDistance));
            objResult.m_intBearing = Convert.ToInt32(Math.Round(dblAngle));
         }
         catch (Exception objException)
         {
            // A range of 0 here makes PredictPropagation return the fixed short-path table.
            strError = "Exception computing range and bearing " + strFromGridSquare + " --> " + strToGridSquare + ": " + objException.Message;
            objResult.m_intBearing = 0;
            objResult.m_intRange = 0;
         }
         return objResult;
      }

      private bool GridSquareToLatitudeLongitude(string strGridSquare, ref double dblLatitude, ref double dblLongitude)
      {

         // Converts a six digit grid square to a latitude and longitude

         int intLon1;
         string strGS;

         dblLatitude = 0.0;
         dblLongitude = 0.0;
         // Trimmed and upper-cased so that lower-case input passes ValidateGridSquare, which
         // accepts only six characters.
         strGS = strGridSquare.Trim().ToUpper();
         if (strGS.Length != 4 && strGS.Length != 6)
         {
            strError = "Invalid grid square: " + strGS;
            return false;
         }
         // Check the locator is valid
         if (ValidateGridSquare((strGS)) != "")
         {
            strError = "Invalid grid square: " + strGS;
            return false;
         }

         try
         {

            // Example for "JO01AB": O is index 14, so latitude is -100 + 10 × 15 + 1 = 51; J is
            // index 9, so longitude is 20 × 10 - 200 + 2 × 0 = 0.
            dblLatitude = (-100) + ((10 * (1 + "ABCDEFGHIJKLMNOPQRSTUVWX".IndexOf(strGS.Substring(1, 1)))) + Convert.ToInt32(strGS.Substring(3, 1)));
            intLon1 = "ABCDEFGHIJKLMNOPQRSTUVWX".IndexOf(strGS.Substring(0, 1));
            if (intLon1 < 9)
               dblLongitude = (-200) + (20 * (1 + "ABCDEFGHIJKLMNOPQRSTUVWX".IndexOf(strGS.Substring(0, 1))) + (2 * Convert.ToInt32(strGS.Substring(2, 1))));
            else
               dblLongitude = (20 * (1 + "ABCDEFGHIJKLMNOPQRSTUVWX".IndexOf(strGS.Substring(0, 1))) - 200 + (2 * Convert.ToInt32(strGS.Substring(2, 1))));
            if (strGS.Length != 6)
            {
               // This is a four digit grid square so no more to do
               dblLatitude = dblLatitude + 0.5;
               dblLongitude = dblLongitude + 1.0;
            }
            else
            {
               // For six digit grid squares, add the extra bit
               dblLatitude = dblLatitude + (2.5 * ((1 + ("ABCDEFGHIJKLMNOPQRSTUVWX".IndexOf(strGS.Substring(5, 1))))) - 1.25) / 60;
               // The last two letters add a point inside the square: for "JO01AB", latitude gains
               // (2.5 × 2 - 1.25) / 60 = 0.0625 and longitude gains (-2.5 + 5 × 1) / 60 ≈ 0.0417.
               dblLongitude = dblLongitude + (-2.5 + 5 * (1 + ("ABCDEFGHIJKLMNOPQRSTUVWX".IndexOf(strGS.Substring(4, 1))))) / 60;
            }
         }
         catch (Exception objException)
         {
            strError = "Exception converting grid square to Lat/Long " + strGridSquare + ": " + objException.Message;
            dblLatitude = 0.0;
            dblLongitude = 0.0;
         }
         return true;
      }

      private bool GridSquareToDecimalDegrees(string strGridSquare, out string strLatitude, out string strLongitude, bool blnFixedLen=false, bool blnNegativeValues = false)
      {

         // Converts a six digit grid square into decimal decrees as strings
         // If blnFixedLen = true, then latitude is padded to 6 characters and Longitude to 7 characters
         // e.g. "50.12N", "120.12W"

         // Returns false if the grid square is not valid
         if (ValidateGridSquare(strGridSquare.Trim().ToUpper()) != "")
         {
            // With blnNegativeValues the strings are signed numbers with no hemisphere letter,
            // which is the form CreateDVOACapQuery places directly into JSON.
            if (blnNegativeValues) 
            { 
            strLatitude = "00.00"; 
            strLongitude = "000.00"; 
            }
            else
            {
               strLatitude = "00.00N";
               strLongitude = "000.00W";
            }
            return false;
         }

         // Clear to a safe value in case it doesn't get set in the try/catch
         strLatitude = "a";   

         try
         {

            // Clear answers
            if (blnNegativeValues)
            { 
            strLatitude = "00.00";
            strLongitude = "000.00";
            }
            else
            {
            strLatitude = "00.00N";
            strLongitude = "000.00W";
            }

            string strGS = strGridSquare.Trim().ToUpper();

            double dblLatitude = (-100) + ((10 * (1 + "ABCDEFGHIJKLMNOPQRSTUVWX".IndexOf(strGS.Substring(1, 1)))) + Convert.ToInt32(strGS.Substring(3, 1)));
            double dblLongitude;

            int intLon1 = "ABCDEFGHIJKLMNOPQRSTUVWX".IndexOf(strGS.Substring(0, 1));
            if (intLon1 < 9)
               dblLongitude = (-200) + (20 * (1 + "ABCDEFGHIJKLMNOPQRSTUVWX".IndexOf(strGS.Substring(0, 1))) + (2 * Convert.ToInt32(strGS.Substring(2, 1))));
            else
               dblLongitude = (20 * (1 + "ABCDEFGHIJKLMNOPQRSTUVWX".IndexOf(strGS.Substring(0, 1))) - 200 + (2 * Convert.ToInt32(strGS.Substring(2, 1))));
            if (strGS.Length != 6)
            {
               // This is a four digit grid square so no more to do
               dblLatitude = dblLatitude + 0.5;
               dblLongitude = dblLongitude + 1.0;
            }
            else
            {
               // For six digit grid squares, add the extra bit
               dblLatitude = dblLatitude + (2.5 * ((1 + ("ABCDEFGHIJKLMNOPQRSTUVWX".IndexOf(strGS.Substring(5, 1))))) - 1.25) / 60;
               dblLongitude = dblLongitude + (-2.5 + 5 * (1 + ("ABCDEFGHIJKLMNOPQRSTUVWX".IndexOf(strGS.Substring(4, 1))))) / 60;
            }

            // Convert to string
            if (blnNegativeValues)
            {
               // Example: a latitude of -33.5 becomes "-33.50", six characters, so width 5 adds no
               // padding; 51.0625 becomes "51.06".
               strLatitude = FormatDouble(dblLatitude, 5, 2, false);
               strLongitude = FormatDouble(dblLongitude, 6, 2, false);
            }
            else
            {
            // The hemisphere form writes the magnitude plus a letter, e.g. a longitude of -0.5
            // becomes "  0.50W".
            if (dblLatitude < 0.0)
               strLatitude = FormatDouble(-dblLatitude, 5, 2, false) + "S";
            else
               strLatitude = FormatDouble(dblLatitude, 5, 2, false) + "N";
            if (dblLongitude < 0.0)
               strLongitude = FormatDouble(-dblLongitude, 6, 2, false) + "W";
            else
               strLongitude = FormatDouble(dblLongitude, 6, 2, false) + "E";
            }

            // PadLeft only lengthens; "51.06N" is already 6 characters and stays as it is.
            if ( blnFixedLen) { 
                strLatitude = strLatitude.PadLeft(6);
                strLongitude = strLongitude.PadLeft(7);
            }

            return true;
         }
         catch (Exception objException)
         {
            string x = "Exception converting grid square to Lat/Long string " + strGridSquare + ": " + objException.Message;
            strLatitude = "00.00N";
            strLongitude = "000.00W";
            return false;
         }
      }

      /// <summary>
      /// Letters are compared as characters, so callers must upper-case first; lower-case letters
      /// sort above 'R' and 'X' and fail.
      /// </summary>
      private string ValidateGridSquare(string strGridSquare)
      {
         // Validates a grid square.  Returns an empty string if OK or an error message otherwise

         if (strGridSquare.Length != 6)
            return "Error: The grid square must be 6 characters long.";

         if (!(Char.IsLetter(strGridSquare[0]) && Char.IsLetter(strGridSquare[1])))
            return "Error: The first two characters of the grid square must be letters";

         // Limits the first pair to A–R, so the IndexOf lookups in the converters give 0 to 17 for
         // these positions, and 0 to 23 for the last pair.
         if (strGridSquare[0] > 'R' || strGridSquare[1] > 'R')
            return "Error: The first two letters of the grid square must be in the range A to R";

         if (!(Char.IsDigit(strGridSquare[2]) && Char.IsDigit(strGridSquare[3])))
            return "Error: The third and fourth characters of a grid square must be digits";

         if (!(Char.IsLetter(strGridSquare[4]) && Char.IsLetter(strGridSquare[5])))
            return "Error: The last two characters of the grid square must be letters";

         if (strGridSquare[4] > 'X' || strGridSquare[5] > 'X')
            return "Error: The last two letters of the grid square must be in the range A to X";


         return "";
      }

      /// <summary>
      /// ToString uses the current culture, so a comma decimal separator is replaced with '.'; e.g.
      /// 7 with width 5 and 2 places gives " 7.00".
      /// </summary>
      private string FormatDouble(double dblValue, int intTotalWidth, int intDecPlaces, bool blnForceDecimal = false)
      {
         // Converts a double to a string of a given width padded with spaces
         // The double is formatted with intDecPlaces decimal places and a '.' as the decimal separator.
         // Your number must not exceed what you can fit in the space or it will appear longer
         string strResult = (dblValue.ToString("F" + intDecPlaces.ToString())).Replace(',','.');
         // Adds a bare point only for zero decimal places with the flag set, e.g. 5 becomes "5.".
         if (intDecPlaces == 0 & blnForceDecimal == true)
            strResult = strResult + ".";
         return strResult.PadLeft(intTotalWidth);
      }

      private void phs(string strStage = "")
      {
         // Sets or clears (no parameter) the error return location so you get extra info when errors happen
         strErrorStage = strStage;
      }
   }

   /// <summary>
   /// Range in whole kilometres and bearing in whole degrees from 0 to 360, as filled by
   /// RangeAndBearing.
   /// </summary>
   public struct RangeBearing
   {
      public int m_intRange;
      public int m_intBearing;
   }

   /// <summary>
   /// Request settings copied into the JSON by CreateDVOACapQuery; the defaults apply unless the
   /// caller sets the fields.
   /// </summary>
   public class PropagationParameters
   {
      /// <summary>
      /// No initializer, so the delay is 0 unless it is set.
      /// </summary>
      public double dblMultipathDelay;
      public double dblSSN = 40.0;
      public int intTxPower = 50;
      public double dblMultipathTolerance = 3.0;
      /// <summary>
      /// Formatted to one decimal place in width 4, so 35 is sent as "35.0".
      /// </summary>
      public int intRequiredSNR = 35;
      public double dblMinAngle = 3.0;
      /// <summary>
      /// Sent as a plain integer for ManMadeNoiseAt3MHz, with no FormatDouble step.
      /// </summary>
      public int intManmadeNoise = 145;
      public bool blnIncludeMUF = true;
   }
}
