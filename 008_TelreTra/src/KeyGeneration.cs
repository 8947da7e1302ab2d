using System;
using System.Security.Cryptography;
using System.Text;

namespace TelreTra
{
    public class KeyGeneration
    {
        private const string WinmorRegKeySeed = "WINMOR - ";
        private const string V4RegKeySeed = "VITERBI4FSK - ";
        private const string TortatraExpressRegKeySeed = "TORTATRA EXPRESS - ";

        public static string GenerateWinmorKey(string callsign)
        {
            return GenerateKey(callsign, WinmorRegKeySeed);
        }

        public static string GenerateV4Key(string callsign)
        {
            return GenerateKey(callsign, V4RegKeySeed);
        }

        public static string GenerateTortatraExpressKey(string callsign)
        {
            return GenerateKey(callsign, TortatraExpressRegKeySeed);
        }

        private static string GenerateKey(string callsign, string seed)
        {
            if (string.IsNullOrEmpty(callsign))
            {
                return string.Empty;
            }

            callsign = callsign.ToUpper();

            if (callsign.Contains("-"))
            {
                callsign = callsign.Substring(0, callsign.IndexOf("-", StringComparison.Ordinal));
            }

            return GenerateHash(GenerateHash(seed + callsign));
        }

        private static string GenerateHash(string sourceText)
        {
            var tmpSource = ASCIIEncoding.ASCII.GetBytes(sourceText);
            var objMd5Cryptoserviceprovider = new MD5CryptoServiceProvider();

            var tmpHash = objMd5Cryptoserviceprovider.ComputeHash(tmpSource);
            return BitConverter.ToString(tmpHash).Replace("-", "");
        }
    }
}
