/*
 * Copies native libraries from the program's own folder into the device's /windows folder and
 * registers two of them. It then stores a hashed expiration stamp in the registry and shows a
 * welcome message. Main runs these steps in a fixed order. The stamp is the date 60 days ahead,
 * written as an OLE Automation date string with a fixed suffix appended. That text is hashed with
 * SHA-1 and stored as a string.
 */
#region Using Directives

using System;
using System.Text;
using System.Runtime.InteropServices;
using System.IO;
using System.Reflection;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography;
using Microsoft.Win32;

#endregion

namespace RegisterForMapSuite
{
    internal class RegisterForMapSuite
    {
        #region Fields

        const string MrsidReaderPPC = "/windows/lt_lib_dt_mrsidReader.dll";
        const string RengPPC = "/windows/lt_lib_sp_reng.dll";
        const string SidsWrapperPPC = "/windows/SidsWrapper.dll";
        const string RegisterDllPPC = "/windows/RegsvrceDll.dll";

        const string PPC_PLAINTEXT = "*$*987134897342349809087341";
        const string EXPRIATION_KEY = "Expiration 2.0";

        #endregion

        #region Methods
        [DllImport("regsvrcedll.dll")]

        public static extern bool Register(string dllPath);

        static string AppPath
        { 
            get
            {
                string AppName;
                // CodeBase is a URI, so it goes through Uri.LocalPath to become a file system path
                // before the directory is taken.
                AppName = System.IO.Path.GetDirectoryName(new Uri(Assembly.GetExecutingAssembly().GetName().CodeBase).LocalPath);
                return AppName;
            }
        }

        static void CopyFilestoWindows()
        {
            // Overwrite is true, so a rerun replaces earlier copies; a missing source file throws
            // and ends Main before registration.
            File.Copy(AppPath + "/lt_lib_dt_mrsidReader.dll", MrsidReaderPPC, true);
            File.Copy(AppPath + "/lt_lib_sp_reng.dll", RengPPC, true);
            File.Copy(AppPath + "/SidsWrapper.dll", SidsWrapperPPC, true);
            File.Copy(AppPath + "/RegsvrceDll.dll", RegisterDllPPC, true);
            
        }

        static void RegisterForRaster()
        {
            System.Diagnostics.Debug.WriteLine("fasdadfadsf");
            
            Register(MrsidReaderPPC);
            Register(RengPPC);
        }

        static void BuildSHA1Expiration()
        {
            RegistryKey rKey;
            string currentExpriation;
            SHA1 sha1 = new SHA1();
            // Only the date parts are kept, so every run on the same day yields the same stamp.
            DateTime today = new DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day);
            // Example: a run on 1 March gives 30 April.
            DateTime thirdDay = today + new TimeSpan(60, 0, 0, 0);
            // ToOADate turns the date into a day count as a double, and ToString formats it with
            // the current culture.
            string encryptionText = sha1.Encryp(thirdDay.ToOADate().ToString() + PPC_PLAINTEXT);
            rKey = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\DalreNia\PocketPCEdtion");

            //if this is an update, don't let the exiration go past 60 days.
            currentExpriation = (string)rKey.GetValue(EXPRIATION_KEY);

            // Only the first run writes the stamp; later runs leave it unchanged.
            if (currentExpriation == null)
            {
                rKey.SetValue(EXPRIATION_KEY, encryptionText);
            }
            
            rKey.Close();
        }

        static void Main(string[] args)
        {
            // The copy must come first: Register calls into RegsvrceDll.dll and registers files by
            // their /windows paths (the device's \windows folder), both of which exist only after this step.
            CopyFilestoWindows();
            RegisterForRaster();
            BuildSHA1Expiration();
            System.Windows.Forms.MessageBox.Show("Welcome to DalreNia!");
        }

        #endregion
    }

    /// <summary>
    /// Inside this namespace, SHA1 resolves to this class rather than the framework's abstract
    /// SHA1, which lets BuildSHA1Expiration construct it with new.
    /// </summary>
    public class SHA1
    {
        public string Encryp(string plainText)
        {
            SHA1CryptoServiceProvider sha1 = new SHA1CryptoServiceProvider();
            Byte[] result = sha1.ComputeHash(Encoding.Unicode.GetBytes(plainText));
            // The 20-byte digest is read back as ten UTF-16 characters instead of being
            // hex-encoded.
            string cipherText = Encoding.Unicode.GetString(result, 0, result.Length);

            return cipherText;
        }
    }
}
