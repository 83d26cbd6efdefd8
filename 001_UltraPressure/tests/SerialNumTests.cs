/*
 * Exercises SerialNum against the real current-user registry: serial validation, storing and
 * deleting the serial and its date, the trial countdown, the data-type flags, add-in registration
 * and the folder and project settings. The constructor wipes the key tree before each test and
 * Dispose wipes it and the add-in keys afterwards, so no test depends on another's leftovers.
 * StoredValue reads raw values straight from the key, so tests can check what was written without
 * going through SerialNum's own getters.
 */
using System;
using System.IO;
using System.Reflection;
using Microsoft.Win32;
using Xunit;

namespace UltraPressure
{
    /// <summary>
    /// All tests share the user's registry (Mono's under $HOME/.mono/registry): one class, run in
    /// turn, each starting from DelRegTree and leaving no key behind.
    /// </summary>
    public class SerialNumTests : IDisposable
    {
        /// <summary>
        /// The trial serial as bare digits: they sum to 72, a multiple of 9, the 8th digit is 0,
        /// and the 11th and 12th are 0 and 1.
        /// </summary>
        private const string TrialDigits = "8391702099017349";
        private readonly SerialNum serial = new SerialNum();

        public SerialNumTests()
        {
            serial.DelRegTree();
        }

        public void Dispose()
        {
            serial.DelRegTree();
            // A failing assert in the add-in test would skip that test's own DelRegAddin call, so
            // the add-in keys are removed here as well.
            serial.DelRegAddin();
        }

        private static object StoredValue(string name)
        {
            // Yields null both when the key is missing and when the value is absent, so tests can
            // assert a deletion either way.
            using (RegistryKey key = Registry.CurrentUser.OpenSubKey(SerialNum.rKeyUltraPressure))
            {
                return key == null ? null : key.GetValue(name);
            }
        }

        [Fact]
        public void CheckSerialNum_AcceptsTheTrialSerialAndHandsBackItsDigits()
        {
            string digits = null;
            // Leading and trailing spaces must be tolerated, and the digits come back as the bare
            // 16-digit string.
            Assert.True(serial.CheckSerialNum("  " + SerialNum.TrialSerial + " ", ref digits));
            Assert.Equal(TrialDigits, digits);
        }

        /// <summary>
        /// Each case differs from the trial digits in one place and breaks only the rule it names:
        /// raising a digit by 9 keeps the sum a multiple of 9 (7020 to 7029 gives 81), ending in 8
        /// drops the sum from 72 to 71, and dropping the final 9 leaves 63.
        /// </summary>
        [Theory]
        [InlineData("")]
        [InlineData(null)]
        [InlineData("8391-7020-99A1-7349")]   // a letter
        [InlineData("8391-7029-9901-7349")]   // 8th digit not 0
        [InlineData("8391-7020-9991-7349")]   // 11th digit over 1
        [InlineData("8391-7020-9901-7348")]   // sum not a multiple of 9
        [InlineData("8391-7020-9901-734")]    // 15 digits
        public void CheckSerialNum_RejectsEachBrokenRule(string entry)
        {
            string digits = null;
            Assert.False(serial.CheckSerialNum(entry, ref digits));
        }

        [Fact]
        public void SetSerialNum_StoresTheSerialAndItsDate_AndDelSerialNumRemovesIt()
        {
            Assert.True(serial.SetSerialNum(SerialNum.TrialSerial));
            byte[] stored = (byte[])StoredValue(SerialNum.rSetSerialNum);
            // The serial is stored as bytes rather than text, so only its length of 16 is checked.
            Assert.Equal(16, stored.Length);
            Assert.NotNull(StoredValue(SerialNum.rSetDateName));
            Assert.False(serial.IsEmpty());
            Assert.Equal(SerialNum.TrialSerial, serial.GetSerialNum());
            Assert.Equal(TrialDigits, serial.GetSerialNum(false));

            Assert.True(serial.DelSerialNum());
            Assert.Null(StoredValue(SerialNum.rSetSerialNum));
            Assert.True(serial.IsEmpty());
            Assert.Equal("", serial.GetSerialNum());
        }

        [Fact]
        public void SetSerialNum_RefusesAnInvalidSerialAndStoresNothing()
        {
            Assert.False(serial.SetSerialNum("8391-7020-9901-7348"));
            Assert.Null(StoredValue(SerialNum.rSetSerialNum));
            Assert.Null(StoredValue(SerialNum.rSetDateName));
            Assert.True(serial.IsEmpty());
        }

        [Fact]
        public void DelSerialNum_WithNothingStoredFails()
        {
            Assert.False(serial.DelSerialNum());
            // A failed call must leave a message in ErrorMessage for the caller to report.
            Assert.NotNull(serial.ErrorMessage);
        }

        [Fact]
        public void TrialSerial_HasTenDaysFromItsRegistrationDate()
        {
            Assert.True(serial.SetSerialNum(SerialNum.TrialSerial));
            Assert.True(serial.IsTrialVersion());
            // Registered just now, so the full TrialPeriodDays remain.
            Assert.Equal(SerialNum.TrialPeriodDays, serial.GetRemainingDays());
            Assert.True(serial.IsTrialPeriod());

            DateTime registered = DateTime.MinValue;
            serial.GetSerialDate(ref registered);
            // Allows five minutes for a slow run while still proving the stored date is the
            // registration time.
            Assert.InRange((DateTime.Now - registered).TotalMinutes, 0, 5);

            Assert.True(serial.DelSerialDate());
            Assert.Null(StoredValue(SerialNum.rSetDateName));
        }

        [Fact]
        public void SetSerialDate_WithoutOverWriteKeepsTheFirstDate_AndAnElevenDayOldDateEndsTheTrial()
        {
            Assert.True(serial.SetSerialNum(SerialNum.TrialSerial));
            DateTime date = DateTime.MinValue;
            string first = serial.GetSerialDate(ref date);
            // Eleven days back is beyond a ten-day trial, so once stored it must end the trial.
            string old = DateTime.Now.AddDays(-11).ToString();

            // Without overWrite the existing date is kept, yet the call still reports success.
            Assert.True(serial.SetSerialDate(old));
            Assert.Equal(first, serial.GetSerialDate(ref date));
            Assert.True(serial.IsTrialPeriod());

            Assert.True(serial.SetSerialDate(old, true));
            Assert.Equal(old, serial.GetSerialDate(ref date));
            // Eleven days into a ten-day period leaves -1 days.
            Assert.Equal(-1, serial.GetRemainingDays());
            Assert.False(serial.IsTrialPeriod());
        }

        [Fact]
        public void GetDataType_DecodesThe11thAnd12thDigits()
        {
            bool 圧力容器 = true, ボイラ = true, クラッチ = true, 金属面接触F = true;
            serial.GetDataType(ref 圧力容器, ref ボイラ, ref クラッチ, ref 金属面接触F);
            // With no serial stored, every flag is cleared to false even though all of them
            // started as true.
            Assert.False(圧力容器 || ボイラ || クラッチ || 金属面接触F);

            Assert.True(serial.SetSerialNum(SerialNum.TrialSerial));
            // The trial digits' 11th and 12th digits are 0 and 1, which gives data type 1 and sets
            // only 圧力容器.
            Assert.Equal(1, serial.GetDataType());
            serial.GetDataType(ref 圧力容器, ref ボイラ, ref クラッチ, ref 金属面接触F);
            Assert.True(圧力容器);
            Assert.False(ボイラ || クラッチ || 金属面接触F);
        }

        [Fact]
        public void SetRegAddin_WritesBothAddinKeys_AndDelRegAddinRemovesThem()
        {
            Assert.True(serial.SetRegAddin(), serial.ErrorMessage);
            // Each manifest is expected in the entry assembly's folder, joined with a backslash
            // whatever the platform.
            string folder = Path.GetDirectoryName(Assembly.GetEntryAssembly().Location);
            foreach (string[] addin in new[] { new[] { "UPAddIn1100", "UPAddIn" }, new[] { "UPAddIn11007", "UPAddIn7" } })
            {
                using (RegistryKey key = Registry.CurrentUser.OpenSubKey(SerialNum.rKeyAddins + addin[0]))
                {
                    Assert.Equal("ULTRA PRESSURE (構造規格計算ソフト)", key.GetValue("Description"));
                    Assert.Equal(addin[1], key.GetValue("FriendlyName"));
                    Assert.Equal(0x10, key.GetValue("LoadBehavior"));
                    Assert.Equal(folder + "\\" + addin[0] + ".vsto|vstolocal", key.GetValue("Manifest"));
                }
            }

            Assert.True(serial.DelRegAddin());
            Assert.Null(Registry.CurrentUser.OpenSubKey(SerialNum.rKeyAddins + "UPAddIn1100"));
            Assert.Null(Registry.CurrentUser.OpenSubKey(SerialNum.rKeyAddins + "UPAddIn11007"));
        }

        [Fact]
        public void Settings_AreStoredAndReadBack()
        {
            Assert.Equal("", serial.GetRegDataFolder());
            // Before anything is stored, the getters fall back to an empty string and 0.
            Assert.Equal(0, serial.GetRegIsChange());

            Assert.True(serial.SetRegDataFolder("/data"));
            Assert.True(serial.SetRegCurrentFolder("/data/current"));
            Assert.True(serial.SetRegTargetFolder("/data/target"));
            Assert.True(serial.SetRegCurrentCategory("ボイラ"));
            Assert.True(serial.SetRegCurrentProject("P-001"));
            Assert.True(serial.SetRegIsChange(3), serial.ErrorMessage);

            Assert.Equal("/data", StoredValue(SerialNum.rDataFolder));
            // IsChange is written as the string "3", yet GetRegIsChange reads it back as the int
            // 3.
            Assert.Equal("3", StoredValue(SerialNum.rIsChange));
            Assert.Equal("/data/current", serial.GetRegCurrentFolder());
            Assert.Equal("/data/target", serial.GetRegTargetFolder());
            Assert.Equal("ボイラ", serial.GetRegCurrentCategory());
            Assert.Equal("P-001", serial.GetRegCurrentProject());
            Assert.Equal(3, serial.GetRegIsChange());

            Assert.True(serial.DelRegDataFolder());
            Assert.Equal("", serial.GetRegDataFolder());
        }

        [Fact]
        public void DelRegTree_RemovesAllStoredValues()
        {
            Assert.True(serial.SetSerialNum(SerialNum.TrialSerial));
            Assert.True(serial.SetRegCurrentProject("P-001"));

            // One call removes the whole key, taking the serial and the project setting with it.
            Assert.True(serial.DelRegTree());
            Assert.Null(Registry.CurrentUser.OpenSubKey(SerialNum.rKeyUltraPressure));
            Assert.True(serial.IsEmpty());
        }
    }
}
