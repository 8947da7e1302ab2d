using System;
using System.Net;

namespace TelreTra
{
    public class RegistrationHelper
    {
        public static bool IsValidRegistrationKey(string callsign, string strKey, string webServicesUrl, bool blnCheckDatabase = true)
        {
            if (string.IsNullOrEmpty(strKey))
            {
                return false;
            }

            var winmorKey = KeyGeneration.GenerateWinmorKey(callsign);
            var v4Key = KeyGeneration.GenerateV4Key(callsign);
            var expressKey = KeyGeneration.GenerateTortatraExpressKey(callsign);

            var boolCheckWinmorKey = (winmorKey == strKey);
            var boolCheckV4Key = (v4Key == strKey);
            var boolCheckExpressKey = (expressKey == strKey);

            if (!boolCheckWinmorKey && !boolCheckV4Key && !boolCheckExpressKey)
            {
                return false;
            }

            // If bln_checkdatabase is true (the default) then we check with the Tortatra server to see if the provided
            // key is valid and in the database
            return !blnCheckDatabase || IsValidRegistrationRecord(callsign, strKey, webServicesUrl);
        }

        public static bool IsValidTortatraExpressRegistrationKey(string callsign, string strKey, string webServicesUrl, bool blnCheckDatabase = true)
        {
            if (string.IsNullOrEmpty(strKey))
            {
                return false;
            }

            var expressKey = KeyGeneration.GenerateTortatraExpressKey(callsign);
            var winmorKey = KeyGeneration.GenerateWinmorKey(callsign);

            var boolCheckExpressKey = (expressKey == strKey);
            var boolCheckWinmorKey = (winmorKey == strKey);

            if (!boolCheckWinmorKey && !boolCheckExpressKey)
            {
                return false;
            }

            // If bln_checkdatabase is true (the default) then we check with the Tortatra server to see if the provided
            // key is valid and in the database
            return !blnCheckDatabase || IsValidRegistrationRecord(callsign, strKey, webServicesUrl);
        }

        public static bool IsValidWinmorKey(string callsign, string strKey, string webServicesUrl)
        {
            if (string.IsNullOrEmpty(strKey))
            {
                return false;
            }

            var winmorKey = KeyGeneration.GenerateWinmorKey(callsign);

            var boolCheckWinmorKey = (winmorKey == strKey);
            
            if (!boolCheckWinmorKey)
            {
                return false;
            }

            return IsValidRegistrationRecord(callsign, strKey, webServicesUrl);
        }

        public static bool IsValidV4RegistrationKey(string callsign, string strKey, string webServicesUrl, bool blnCheckDatabase = true)
        {
            if (string.IsNullOrEmpty(strKey))
            {
                return false;
            }

            var v4Key = KeyGeneration.GenerateV4Key(callsign);

            var boolCheckV4Key = (v4Key == strKey);

            if (!boolCheckV4Key)
            {
                return false;
            }

            // If bln_checkdatabase is true (the default) then we check with the Tortatra server to see if the provided
            // key is valid and in the database
            return !blnCheckDatabase || IsValidRegistrationRecord(callsign, strKey, webServicesUrl);
        }


        private static bool IsValidRegistrationRecord(string callsign, string strKey, string webServicesUrl)
        {
            try
            {
                var defaultUrl = "http://server.registration.example:8085";
                
                if (!string.IsNullOrEmpty(webServicesUrl))
                {
                    defaultUrl = webServicesUrl;
                }

                var objWebClient = new WebClient();
                var strQueryString = "callsign=" + callsign + "&key=" + strKey + "&format=json";

                var objServiceUri = new Uri(defaultUrl);
                var objUri = new Uri(objServiceUri, "lordevik/registration/valid?" + strQueryString);
                var strResponse = objWebClient.DownloadString(objUri);

                return strResponse.ToUpper().Contains(":TRUE");
            }
            catch (Exception)
            {
                // If something goes awry regarding the network or Tortatra server itself, better to err on the
                // side of the user rather than making them think their copy is unlicensed.
                return true;
            }
        }
    }
}
