using System;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using Microsoft.Win32;
using Xunit;

namespace RegisterForMapSuite.Tests
{
    // 007 run as the device runs it, through its entry point, on this machine as the device's
    // stand-in: its windows folder is /windows and regsvrcedll.dll's Register is the native
    // stand-in RegsvrceDll.dll (it records the paths in REGSVRCE_LOG).
    public class RegisterForMapSuiteTests
    {
        const string Key = @"SOFTWARE\DalreNia\PocketPCEdtion";
        static readonly string[] Files = { "lt_lib_dt_mrsidReader.dll", "lt_lib_sp_reng.dll", "SidsWrapper.dll", "RegsvrceDll.dll" };

        [Fact]
        public void CopiesRegistersStartsTheEvaluationAndWelcomes()
        {
            Directory.CreateDirectory("/windows");
            foreach (string file in Files) File.Delete("/windows/" + file);
            string log = Path.GetTempFileName();
            Environment.SetEnvironmentVariable("REGSVRCE_LOG", log);
            Registry.LocalMachine.CreateSubKey(Key).DeleteValue("Expiration 2.0", false);

            // The welcome box is closed as a user would, by its button, once it shows.
            string shown = null;
            Timer timer = new Timer { Interval = 200 };
            timer.Tick += delegate
            {
                foreach (Form form in Application.OpenForms)
                {
                    FieldInfo text = form.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance);
                    if (text == null) continue;
                    timer.Stop();
                    shown = (string)text.GetValue(form);
                    ((Button[])form.GetType().GetField("buttons", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form))[0].PerformClick();
                    return;
                }
            };
            timer.Start();
            typeof(SHA1).Assembly.EntryPoint.Invoke(null, new object[] { new string[0] });

            Assert.Equal("Welcome to DalreNia!", shown);
            foreach (string file in Files) Assert.True(File.Exists("/windows/" + file), file);
            Assert.Equal(new[] { "/windows/lt_lib_dt_mrsidReader.dll", "/windows/lt_lib_sp_reng.dll" }, File.ReadAllLines(log));
            string written = (string)Registry.LocalMachine.OpenSubKey(Key).GetValue("Expiration 2.0");
            Assert.False(string.IsNullOrEmpty(written));

            // An existing value is kept; once it is gone, the same value comes back.
            MethodInfo build = typeof(SHA1).Assembly.GetType("RegisterForMapSuite.RegisterForMapSuite").GetMethod("BuildSHA1Expiration", BindingFlags.NonPublic | BindingFlags.Static);
            Registry.LocalMachine.CreateSubKey(Key).SetValue("Expiration 2.0", "kept");
            build.Invoke(null, null);
            Assert.Equal("kept", Registry.LocalMachine.OpenSubKey(Key).GetValue("Expiration 2.0"));
            Registry.LocalMachine.CreateSubKey(Key).DeleteValue("Expiration 2.0");
            build.Invoke(null, null);
            Assert.Equal(written, Registry.LocalMachine.OpenSubKey(Key).GetValue("Expiration 2.0"));
        }
    }
}
