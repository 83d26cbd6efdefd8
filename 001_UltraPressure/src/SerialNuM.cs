/*
 * Validates a hyphenated 16-digit serial number and stores it, encoded, in the current user's
 * registry. It also records a first-registration date, registers or removes two Excel add-in
 * entries, and keeps folder, project, category and change-flag settings under one application key.
 * Lookups such as GetDataType, IsTrialVersion and GetRemainingDays decode the stored serial
 * through getSerialNum and read fixed digit positions from it. Every registry access goes through
 * getRegStr, setRegData or delRegData, or through the add-in methods. Each of these clears
 * errMessage first and stores the exception text on failure, so ErrorMessage reflects only the
 * latest registry call.
 */
using System;
using System.Text;
using System.IO;
using Microsoft.Win32;

namespace UltraPressure
{
    public class SerialNum
    {

        //---- アドイン登録用

        public const String AddinFile = "UPAddIn1100";
        public const String AddinName = "UPAddIn";

        /// <summary>
        /// Every value this class reads, writes or deletes sits under this key in
        /// HKEY_CURRENT_USER, and DelRegTree removes the key with all its contents.
        /// </summary>
        public const String rKeyUltraPressure = @"SOFTWARE\ADJUST\UltraPressure";
        public const String rKeyAddins = @"SOFTWARE\Microsoft\Office\Excel\Addins\";

        // priv
        private const String rSetDescriptionData = "ULTRA PRESSURE (構造規格計算ソフト)";
        private const long rSetLoadBehaviorData = 0x10;
        private const String rSetDescription = "Description";
        private const String rSetFriendlyName = "FriendlyName";
        private const String rSetLoadBehavior = "LoadBehavior";
        private const String rSetManifest = "Manifest";


        //---- アドイン登録用 end


        //sr
        public const string rSetSerialNum = "Serial";
        public const string rSetDateName = "DateTime";
        public const string rDataFolder = "DataFolder";
        public const string rCurrentFolder = "CurrentFolder";
        public const string rTargetFolder = "TargetFolder";
        public const string rCurrentCategory = "CurrentCategory";
        public const string rCurrentProject = "CurrentProject";
        public const string rIsChange = "IsChange";

        public const int TrialPeriodDays = 10;
        /// <summary>
        /// Modulus for the serial checksum: the 16 digits must add up to a multiple of this value.
        /// </summary>
        public const int gCheckNo = 9;

        public const string TrialSerial = "8391-7020-9901-7349";

        private string errMessage;
        public string ErrorMessage
        {
            get { return errMessage; }
        }

        /// <summary>
        /// シリアル番号入力の妥当性チェック
        /// -の除去とチェックサムの妥当性チェック
        /// </summary>
        public bool CheckSerialNum(string inStrSerialNum, ref string retValue)
        {
            bool ret = false;

            // A null or empty input returns false and leaves retValue untouched.
            if (inStrSerialNum != null && inStrSerialNum.Length > 0)
            {
                String strValue = inStrSerialNum.Trim();
                // retValue receives the trimmed, hyphen-free text even when the later checks fail,
                // because SetSerialNum re-reads it from there.
                strValue = retValue = strValue.Replace("-", "");
                byte[] bt = System.Text.Encoding.ASCII.GetBytes(strValue);
                int i, iSum = 0;
                // The loop breaks at the first rejected digit, so i reaches 16 only when all 16
                // positions passed; characters after the sixteenth are not examined.
                for (i = 0; i < 16 && i < bt.Length; i++)
                {
                    // Subtracting 0x30 maps '0'..'9' to 0..9; any other character wraps around or
                    // lands above 9 in the byte and stops the loop.
                    bt[i] -= 0x30;
                    if (bt[i] < 0 || bt[i] > 9)
                    {
                        break;
                    }
                    else if (i == 7 && bt[i] != 0)          //Mark:8項は常に0
                    {
                        break;
                    }
                    else if (i == 10 && bt[i] > 1)          //Mark:11項は0か1
                    {
                        break;
                    }
                    iSum += bt[i];
                }
                // Example: "1234-5670-0000-0008" becomes 1234567000000008. Position 7 holds 0 and
                // position 10 holds 0, and the digit sum 36 is divisible by 9, so the serial is
                // accepted.
                if (i == 16 && iSum % gCheckNo == 0)
                {
                    ret = true;
                }
            }
            return ret;
        }

        ///////////////////////////////////////////////////////////////////////////
        /// <summary>
        /// シリアル番号の登録
        ///　入力されたシリアル番号の妥当性をチェック
        /// </summary>
        public bool SetSerialNum(string inStrSerialNum)
        {
            string strSerialNum = null;

            // strSerialNum comes back without hyphens, so its first 16 bytes are the validated
            // digits.
            bool ret = CheckSerialNum(inStrSerialNum, ref strSerialNum);

            if (ret)
            {
                byte[] bt = System.Text.Encoding.ASCII.GetBytes(strSerialNum);
                for (int i = 0; i < 16; i++)
                {
                    bt[i] -= 0x30;  //Mark:byte型に変換
                }
                //暗号化
                for (int i = 0; i < bt.Length; i++)
                {
                    if (i % 2 == 0)
                    {
                        bt[i] += 6;
                    }
                    bt[i] = (Byte)~bt[i];
                }
                ret = setRegData(rSetSerialNum, bt, RegistryValueKind.Binary);
                if (ret)
                {
                    // overWrite is false, so a date already stored from an earlier registration is
                    // kept and only a missing date is written.
                    ret = SetSerialDate(null, false);
                }
            }
            return ret;
        }

        /// <summary>
        /// シリアル番号の削除
        /// </summary>
        public bool DelSerialNum()
        {
            return delRegData(rSetSerialNum);
        }

        ///////////////////////////////////////////////////////////////////////////
        /// <summary>
        /// Excelアドインの登録
        /// </summary>
        public bool SetRegAddin()
        {
            bool ret = false;
            errMessage = null;

            try
            {
                RegistryKey rKey;
                System.Reflection.Assembly asm = System.Reflection.Assembly.GetEntryAssembly();
                // Creates or opens the first add-in key under the current user's Excel Addins key,
                // named after AddinFile.
                rKey = Registry.CurrentUser.CreateSubKey(rKeyAddins + AddinFile);
                rKey.SetValue(rSetDescription, rSetDescriptionData, RegistryValueKind.String);
                rKey.SetValue(rSetFriendlyName, AddinName, RegistryValueKind.String);
                rKey.SetValue(rSetLoadBehavior, rSetLoadBehaviorData, RegistryValueKind.DWord);
                // The manifest path points to a .vsto file in the entry assembly's folder, with
                // "|vstolocal" appended.
                string strManifest = Path.GetDirectoryName(asm.Location) + "\\" + AddinFile + ".vsto|vstolocal";
                rKey.SetValue(rSetManifest, strManifest, RegistryValueKind.String);
                rKey.Close();

                // A second add-in entry is written with the same description and load value. Its
                // key, friendly name and manifest file all carry a "7" suffix.
                rKey = Registry.CurrentUser.CreateSubKey(rKeyAddins +AddinFile + "7");
                rKey.SetValue(rSetDescription, rSetDescriptionData, RegistryValueKind.String);
                rKey.SetValue(rSetFriendlyName, "UPAddIn7", RegistryValueKind.String);
                rKey.SetValue(rSetLoadBehavior, rSetLoadBehaviorData, RegistryValueKind.DWord);
                strManifest = Path.GetDirectoryName(asm.Location) + "\\" + AddinFile + "7.vsto|vstolocal";
                rKey.SetValue(rSetManifest, strManifest, RegistryValueKind.String);
                rKey.Close();

                ret = true;
            }
            catch (Exception ex)
            {
                errMessage = ex.Message;
            }
            return ret;
        }

        /// <summary>
        /// Excelアドインの登録削除
        /// </summary>
        public bool DelRegAddin()
        {
            bool ret = false;
            errMessage = null;
            try
            {
                // CreateSubKey opens the Addins parent key for writing, creating it if needed.
                // DeleteSubKey with false does not throw when an entry is already gone.
                RegistryKey rKey = Registry.CurrentUser.CreateSubKey(rKeyAddins);
                rKey.DeleteSubKey(AddinFile + "7", false);
                rKey.DeleteSubKey(AddinFile, false);
                rKey.Close();
                ret = true;
            }
            catch (Exception ex)
            {
                errMessage = ex.Message;
            }
            return ret;
        }

        /// <summary>
        /// シリアル番号の日付け登録
        /// </summary>
        /// <param name="overWrite">上書きフラグ</param>
        public bool SetSerialDate(string strDateTime, bool overWrite = false)
        {
            // A null or empty argument stores the current local time, formatted by the current
            // culture.
            if (strDateTime == null || strDateTime.Length == 0)
            {
                strDateTime = DateTime.Now.ToString();
            }
            // The text is stored as UTF-16 bytes, each bit-inverted; getSerialDate inverts them
            // back.
            byte[] bt = System.Text.Encoding.Unicode.GetBytes(strDateTime);
            for (int i = 0; i < bt.Length; i++)
            {
                bt[i] = (Byte)~bt[i];
            }
            return setRegData(rSetDateName, bt, RegistryValueKind.Binary, overWrite);
        }

        /// <summary>
        /// シリアル番号の日付の削除
        /// </summary>
        public bool DelSerialDate()
        {
            return delRegData(rSetDateName);
        }

        ///////////////////////////////////////////////////////////////////////////
        /// <summary>
        /// レジストリー内容の削除
        /// </summary>
        public bool DelRegTree()
        {
            errMessage = null;

            try
            {
                // Failures are only recorded in ErrorMessage; the method returns true in every
                // case.
                Registry.CurrentUser.DeleteSubKeyTree(rKeyUltraPressure);
            }
            catch (Exception ex)
            {
                errMessage = ex.Message;
            }
            return true;
        }
        /// <summary>
        /// データタイプの取得
        /// </summary>
        public int GetDataType()
        {
            int retDataType = 0;

            byte[] bt = getSerialNum();

            // With no stored serial the result is 0, which GetDataType's overload reads as all
            // four flags off.
            if (bt != null && bt.Length > 0)
            {
                // Digits 10 and 11 form a two-digit number. Because CheckSerialNum limits digit 10
                // to 0 or 1, this number lies between 0 and 19.
                retDataType = bt[10] * 10;
                retDataType += bt[11];
            }

            return retDataType;
        }

        /// <summary>
        /// データタイプの取得
        /// </summary>
        public void GetDataType(ref Boolean 圧力容器, ref Boolean ボイラ, ref Boolean クラッチ, ref Boolean 金属面接触F)
        {
            errMessage = null;
            int type = GetDataType();

            // Each flag is one bit of the number. For example, digits 1 and 3 give 13 = binary
            // 1101, so 圧力容器, クラッチ and 金属面接触F are true and ボイラ is false.
            圧力容器 = ((type & 0x1) == 0 ? false : true);
            ボイラ = ((type & 0x2) == 0 ? false : true);
            クラッチ = ((type & 0x4) == 0 ? false : true);
            金属面接触F = ((type & 0x8) == 0 ? false : true);
        }

        /// <summary>
        /// データが空かどうか
        /// </summary>
        public bool IsEmpty()
        {
            bool ret = false;
            int sum = 0;
            byte[] bt = getSerialNum();

            // A missing serial leaves sum at 0 and counts as empty, as does one whose 16 decoded
            // digits are all zero.
            if (bt != null && bt.Length > 0)
            {
                for (int i = 0; i < 16; i++)
                {
                    sum += bt[i];
                }
            }
            if (sum == 0)
            {
                ret = true;
            }
            return ret;
        }

        public bool IsTrialVersion()
        {
            bool ret = true;
            byte[] bt = getSerialNum();

            // With no stored serial, ret stays true and the install is treated as a trial.
            if (bt != null && bt.Length > 0)
            {
                // Digits 8 and 9 together equal 99 only for a trial serial; any other value means
                // a full version.
                int info = bt[8] * 10;
                info += bt[9];
                if (info != 99)
                {
                    ret = false;
                }
            }
            return ret;
        }

        public bool IsTrialPeriod()
        {
            if (GetRemainingDays() < 0)
            {
                return false;
            }
            return true;
        }
        /// <summary>
        /// 残日数の取得（体験版の場合）
        /// </summary>

        public int GetRemainingDays()
        {
            if (!IsTrialVersion())  //正規版は大きい値を返す
            {
                return 1000;
            }
            DateTime currDate = DateTime.Now;
            // currDate starts as now and is replaced only if a stored date parses. Without one,
            // the difference is zero days and the full period remains.
            GetSerialDate(ref currDate);
            DateTime dtNow = DateTime.Now;

            TimeSpan st = dtNow - currDate;
            // TimeSpan.Days truncates. A date stored 10.5 days ago gives 10 - 10 = 0, which is
            // still within the period; 12 days ago gives -2, and IsTrialPeriod then returns false.
            return (TrialPeriodDays - st.Days);
        }
        /// <summary>
        /// シリアル番号の取得
        /// </summary>
        public string GetSerialNum(bool hyphen = true)
        {
            // With no stored serial the result is an empty string, with or without hyphens.
            string strNum = "";
            byte[] bt = getSerialNum();

            if (bt != null && bt.Length > 0)
            {
                // Each decoded digit prints as one character, and a hyphen follows every fourth
                // digit. The trailing hyphen after the last group is then cut off, giving
                // "1234-5670-0000-0008".
                for (int i = 0; i < 16; i++)
                {
                    strNum += bt[i].ToString();
                    if (hyphen && ((i % 4) == 3))
                    {
                        strNum += "-";
                    }
                }
                if (hyphen)
                {
                    strNum = strNum.Substring(0, strNum.Length - 1);
                }
            }
            return strNum;
        }

        public string GetSerialDate(ref DateTime retDate)
        {
            byte[] bt = getSerialDate();

            // With no stored date, the returned text is yesterday's date and retDate is left
            // unchanged. A stored value that fails to parse also leaves retDate unchanged and sets
            // ErrorMessage.
            string retStr = (bt != null) ? System.Text.Encoding.Unicode.GetString(bt) : DateTime.Now.AddDays(-1.0).ToString();

            if (bt != null && bt.Length > 0)
            {
                try
                {
                    retDate = DateTime.Parse(retStr);
                }
                catch (Exception ex)
                {
                    errMessage = ex.Message;
                }
            }
            return retStr;
        }

        /// <summary>
        /// IsChangeの取得
        /// </summary>
        public int GetRegIsChange()
        {
            int retInt = 0;
            // The flag is stored as a string value; a missing value reads as 0.
            string strInt = (string)getRegStr(rIsChange);
            if (strInt != null)
            {
                retInt = int.Parse(strInt);
            }
            return retInt;
        }

        /// <summary>
        /// IsChangeの設定
        /// </summary>
        public bool SetRegIsChange(int intValue)
        {
            return setRegData(rIsChange, intValue.ToString(), RegistryValueKind.String);
        }

        /// <summary>
        /// CurrentProjectの取得
        /// </summary>
        public string GetRegCurrentProject()
        {
            // This getter and the other folder, category and project getters return an empty
            // string when the value or the key is missing.
            string retStr = (string)getRegStr(rCurrentProject);
            if (retStr != null)
            {
                return retStr;
            }
            return "";
        }
        
        /// <summary>
        /// CurrentProjectの設定
        /// </summary>
        public bool SetRegCurrentProject(string strValue)
        {
            return setRegData(rCurrentProject, strValue, RegistryValueKind.String);
        }

        /// <summary>
        /// CurrentCategoryの取得
        /// </summary>
        public string GetRegCurrentCategory()
        {
            string retStr = (string)getRegStr(rCurrentCategory);
            if (retStr != null)
            {
                return retStr;
            }
            return "";
        }

        /// <summary>
        /// CurrentCategoryの設定
        /// </summary>
        public bool SetRegCurrentCategory(string strValue)
        {
            return setRegData(rCurrentCategory, strValue, RegistryValueKind.String);
        }

        /// <summary>
        /// CurrentFolderの取得
        /// </summary>
        public string GetRegCurrentFolder()
        {
            string retStr = (string)getRegStr(rCurrentFolder);
            if (retStr != null)
            {
                return retStr;
            }
            return "";
        }

        /// <summary>
        /// CurrentFolderの設定
        /// </summary>
        public bool SetRegCurrentFolder(string strValue)
        {
            return setRegData(rCurrentFolder, strValue, RegistryValueKind.String);
        }
        /// <summary>
        /// TargetFolderの取得
        /// </summary>
        public string GetRegTargetFolder()
        {
            string retStr = (string)getRegStr(rTargetFolder);
            if (retStr != null)
            {
                return retStr;
            }
            return "";
        }

        /// <summary>
        /// TargetFolderの設定
        /// </summary>
        public bool SetRegTargetFolder(string strValue)
        {
            return setRegData(rTargetFolder, strValue, RegistryValueKind.String);
        }
        /// <summary>
        /// DataFolderの取得
        /// </summary>
        public string GetRegDataFolder()
        {
            string retStr = (string)getRegStr(rDataFolder);
            if (retStr != null)

            {
                return retStr;
            }
            return "";
        }

        /// <summary>
        /// DataFolderの設定
        /// </summary>
        public bool SetRegDataFolder(string strValue)
        {
            return setRegData(rDataFolder, strValue, RegistryValueKind.String);
        }

        public bool DelRegDataFolder()
        {
            return delRegData(rDataFolder);
        }
        private byte[] getSerialDate()
        {
            // Returns null when no date is stored; otherwise the bytes are inverted in place back
            // to UTF-16 text.
            byte[] bt = (byte[])getRegStr(rSetDateName);
            if (bt != null && bt.Length > 0)
            {
                for (int i = 0; i < bt.Length; i++)
                {
                    bt[i] = (Byte)~bt[i];

                }
            }
            return bt;
        }

        /// <summary>
        /// シリアル番号の取得
        /// </summary>
        private byte[] getSerialNum()
        {
            byte[] bt = new byte[16];
            bt = (byte[])getRegStr(rSetSerialNum);
            // Only a 16-byte value is decoded: first inverted, then 6 is taken from each even
            // index. A value of any other length is returned as read.
            if (bt != null && bt.Length == 16)
            {
                for (int i = 0; i < 16; i++)
                {
                    bt[i] = (Byte)~bt[i];

                    if (i % 2 == 0)
                    {
                        bt[i] -= 6;
                    }
                }
            }
            return bt;
        }

        private object getRegStr(string strKey)
        {
            object retObject = null;

            errMessage = null;
            try
            {
                // OpenSubKey opens read-only and yields null when the key does not exist. The
                // following GetValue call then throws, which is caught, so the result is null with
                // ErrorMessage set.
                RegistryKey rKey = Registry.CurrentUser.OpenSubKey(rKeyUltraPressure);

                retObject = rKey.GetValue(strKey);
                rKey.Close();
            }
            catch (Exception ex)
            {
                errMessage = ex.Message;
            }
            return retObject;
        }

        private bool setRegData(string strKey, object strValue, RegistryValueKind kind, bool overWrite = true)
        {
            bool ret = false;

            errMessage = null;
            try
            {
                RegistryKey rKey = Registry.CurrentUser.CreateSubKey(rKeyUltraPressure);

                // When overWrite is false, the value is written only if getRegStr finds none,
                // which lets SetSerialDate keep an existing date. CreateSubKey makes the
                // application key if it is absent.
                if (overWrite || getRegStr(strKey) == null)
                {
                    rKey.SetValue(strKey, strValue, kind);
                }
                rKey.Close();
                ret = true;
            }
            catch (Exception ex)
            {
                errMessage = ex.Message;
            }
            return ret;
        }

        private bool delRegData(string strKey)
        {
            bool ret = false;

            errMessage = null;
            try
            {
                // The key is opened writable. Deleting a value that does not exist, or working
                // with a key that is absent, throws and is caught, so the method returns false
                // with ErrorMessage set.
                RegistryKey rKey = Registry.CurrentUser.OpenSubKey(rKeyUltraPressure, true);

                rKey.DeleteValue(strKey);
                rKey.Close();
                ret = true;
            }
            catch (Exception ex)
            {
                errMessage = ex.Message;
            }
            return ret;
        }
    }
}
