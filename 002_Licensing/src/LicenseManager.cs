/*
 * Checks the application's license either through ClientDll.ClientDllIf or through HaspLicense,
 * and keeps the results in static fields for later queries. A ClientDll check starts with
 * RegisterApplication, which fills appInfo and resets the option lists. BuildOptionList or
 * AddAppOption may then add options. GetWibuInfo sends those options and the application
 * information to ClientDll and, on result code 1, stores the user name, expiration date, license
 * form code and licensed option IDs. The HASP checks run only when a code file named after AppId
 * exists in the current directory. Each check that finishes without an exception records its path
 * in licenseUseType, which CheckOptionLicensed, CheckHaspLicense and GetHaspUserName dispatch on.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace Licensing
{
    // =========================================================================================
    // Module : アプリケーション情報取得処理
    // ライセンス情報はハスプキー(HaspLicense)または ClientDll から取得する
    // =========================================================================================

    internal class LicenseManager
    {
        // ライセンスフォーム
        private enum LicenseFormEnum : byte
        {
            Maintenance,        // メンテ契約有り
            NoMaintenance,      // メンテ契約なし
            Demo,               // デモ
            Agency,             // 代理店
            Limited             // アップデート限定
        }

        /// <summary>
        /// Used both as the ClientDll application ID (narrowed to int in GetWibuInfo and
        /// FetchLicenseLegacy) and as the file-name prefix that HaspFileExist searches for, giving
        /// the pattern "10010.code*".
        /// </summary>
        internal const long AppId = 10010L;            // WibuKey製品ID
        /// <summary>
        /// Passed as the application name to RegisterApplication and HaspLicense.ah, so for file
        /// version 2.10 the ClientDll display name becomes "SAFRAN Ver.2.10".
        /// </summary>
        internal const string ProductCode = "SAFRAN";
        internal const bool IsOptionSupported = true;

        // オプション構造体の定義
        internal struct AppOptionStructure
        {
            internal long appOptionID;
            internal string appOptionName;
            internal int appOptionType;

            /// <summary>
            /// Converts each argument with the Visual Basic Conversions helpers, so numeric strings
            /// are accepted and unconvertible values throw InvalidCastException. The type defaults
            /// to 0 when it is omitted.
            /// </summary>
            public AppOptionStructure(object _appOptionID, object _appOptionName, [Optional, DefaultParameterValue(0)] object _appOptionType)
            {
                appOptionID = Conversions.ToLong(_appOptionID);
                appOptionName = Conversions.ToString(_appOptionName);
                appOptionType = Conversions.ToInteger(_appOptionType);
            }
        }

        // ScnpApplicationInfo
        internal struct ScnpApplicationInfo
        {
            internal long ID;                 // アプリケーション固有の番号
            internal string Name;             // アプリケーション名
            internal int Version;             // アプリケーションバージョン  (*100)
            internal int Revision;            // アプリケーションリビジョン
            internal bool OptionExist;        // オプションの有無(True:オプションあり, False:オプションなし)
            internal string OptionFilePath;      // オプションのパス
            internal string ProductName;         // 製品名
            internal string OriFileName;       // ﾌｧｲﾙ名　主アプリケーション名＋拡張子
            internal bool NotAutoStartFlg;       // AutoUpdater自動起動立ち上げ判定フラグ
        }

        // 検索対象の全オプション
        internal static object AppOptionTable = new AppOptionStructure[] { new AppOptionStructure(1, "Ｓ造断面算定", 0), new AppOptionStructure(2, "ＲＣ造断面算定", 0), new AppOptionStructure(3, "木造(トラス部材)断面算定", 0) };

        /// <summary>
        /// Number of licensed option IDs held in OptionIds. RegisterApplication resets it to 0, and
        /// GetWibuInfo sets it from ClientDll only on result code 1.
        /// </summary>
        internal static int OptionCount;   // 現在取得しているオプションの数
        /// <summary>
        /// One-based: slot 0 is never filled, and wherever this class sets the array its length is
        /// OptionCount + 1. IsOptionLicensed therefore scans from OptionCount down to 1.
        /// </summary>
        internal static long[] OptionIds;      // 現在取得しているオプションを配列で保管(0 to OptionCount)
        /// <summary>
        /// Options to send to ClientDll. RegisterApplication recreates the array with one default
        /// entry (ID 0) at index 0, and AddAppOption and BuildOptionList append after it. It stays
        /// null until RegisterApplication succeeds, so those methods need that call first.
        /// </summary>
        internal static AppOptionStructure[] AppOptions;      // 登録されたオプション

        /// <summary>
        /// Filled by RegisterApplication and read by GetWibuInfo, FetchLicenseLegacy and the
        /// error-message captions. Its ProductName, OriFileName and NotAutoStartFlg are passed by
        /// ref to ClientDll and can be changed by that call.
        /// </summary>
        private static ScnpApplicationInfo appInfo;      // ユーザーが設定する

        private static string Cs_UserName;         // ライセンスユーザー名
        private static DateTime Cs_ExpirationDate; // 使用期限

        /// <summary>
        /// License form code copied from ClientDll on result code 1, and 0 otherwise. No HASP
        /// method in this class sets it.
        /// </summary>
        private static byte prmType;                  // ライセンスフォーム
        /// <summary>
        /// Starts at 0, so until a ClientDll check completes, the dispatching methods take the
        /// HaspLicense branch. A check sets it only after returning without throwing, even when
        /// that check returned false.
        /// </summary>
        private static int licenseUseType;              // 使用しているライセンス方式 (0:ハスプ, 1:ClientDll)

        /// <summary>
        /// Set to 1 before each GetWibuInfo call and replaced by the ClientDll result code
        /// afterwards, so it stays 1 if the ClientDll call throws.
        /// </summary>
        public static int GetLicenseRetCode;          // ClientDll の関数の返却値

        ///' 関数名： RegisterApplication
        ///' 機能　： アプリケーション情報を設定する
        ///' 戻り値:    True  処理終了
        ///'           False 製品名とオリジナルファイル名のどちらかが設定されていない
        internal static bool RegisterApplication(long APPID, string APPNAME, int APPledLargeVersion, int APPledSmallVersion, int APPsmalerVersion, bool OPTIONEXIST, string OPTIONFILEPATH, string PRODUCTNAME = "", string ORIFILENAME = "", bool NOTAUTOSTARTFLG = false)
        {
            bool Ret = true;
            appInfo.ID = APPID;
            // Pads the minor version to two digits, so the name "SAFRAN" with versions 2 and 5
            // gives "SAFRAN Ver.2.05".
            appInfo.Name = string.Concat(new string[] { APPNAME, " Ver.", Strings.Format(APPledLargeVersion, ""), ".", Strings.Format(APPledSmallVersion, "00") });   // 表示されるアプリケーション名称
            // Packs major and minor into one number, e.g. 2 and 5 give 205, and checked arithmetic
            // throws OverflowException instead of wrapping. GetWibuInfo later narrows this value
            // to short with a checked cast, so anything above 32767 throws there.
            appInfo.Version = checked(APPledLargeVersion * 100 + APPledSmallVersion);
            appInfo.Revision = APPsmalerVersion;
            appInfo.OptionExist = OPTIONEXIST;
            appInfo.OptionFilePath = OPTIONFILEPATH;
            // Operators.CompareString treats null as an empty string, so a null argument also
            // falls back to the assembly's product name.
            if (Operators.CompareString(PRODUCTNAME, "", false) == 0)
            {
                appInfo.ProductName = MyProject.Application.Info.ProductName;     // プログラムの製品名
            }
            else
            {
                appInfo.ProductName = PRODUCTNAME;
            }

            if (Operators.CompareString(ORIFILENAME, "", false) == 0)
            {
                // Falls back to the assembly name plus ".exe", e.g. assembly "Foo" gives
                // "Foo.exe".
                appInfo.OriFileName = MyProject.Application.Info.AssemblyName + ".exe";    // プログラム名
            }
            else
            {
                appInfo.OriFileName = ORIFILENAME;
            }

            // Checked after the fallbacks, so this branch fires only when both the explicit
            // argument and the assembly information are empty for one of the two names.
            if (Operators.CompareString(appInfo.ProductName, "", false) == 0 | Operators.CompareString(appInfo.OriFileName, "", false) == 0)
            {
                // 表示
                MessageBox.Show("アプリケーションの製品名とオリジナルファイル名のいずれかが設定されていません。" + ControlChars.CrLf + "必ず設定するようにしてください。" + ControlChars.CrLf + ControlChars.CrLf + "※このメッセージは開発者向けのメッセージです。", appInfo.Name, MessageBoxButtons.OK, MessageBoxIcon.Error);
                // On this path NotAutoStartFlg, OptionCount, OptionIds and AppOptions keep their
                // previous values, while the other appInfo fields have already been overwritten.
                Ret = false;
            }
            else
            {
                appInfo.NotAutoStartFlg = NOTAUTOSTARTFLG;

                // Clears the option state left by any earlier check, so options must be added
                // again after every registration.
                OptionCount = 0;
                OptionIds = new long[checked(OptionCount + 1)];

                AppOptions = new AppOptionStructure[1];
            }
            return Ret;
        }

        ///' 関数名：   AddAppOption
        ///' 機能　：  指定したオプションIDとオプション名を登録する（既に登録済みなら何もしない）
        internal static bool AddAppOption(long iD, string name, int type = 0)
        {
            // Throws NullReferenceException if RegisterApplication has not run. Starts at 1 to
            // skip the default entry, so an ID of 0 can still be added; any other ID already
            // present returns false without changes.
            for (int i = 1; i <= AppOptions.Length - 1; i++)
            {
                if (AppOptions[i].appOptionID == iD)
                {
                    return false;
                }
            }

            // Grows the array by one and copies the old entries into it. For example, length 1
            // becomes length 2 with the new option at index 1.
            AppOptions = (AppOptionStructure[])Utils.CopyArray(AppOptions, new AppOptionStructure[AppOptions.Length + 1]);
            AppOptions[AppOptions.Length - 1].appOptionID = iD;
            AppOptions[AppOptions.Length - 1].appOptionName = name;
            AppOptions[AppOptions.Length - 1].appOptionType = type;
            return true;
        }

        ///' 関数名：BuildOptionList
        ///' 機能　：検索対象の全オプションのうち，未登録のものを登録する
        internal static bool BuildOptionList()
        {
            bool Ret = true;           // 返す値
            try
            {
                // AppOptionTable is typed as object, so it is enumerated through IEnumerable and
                // each entry is unboxed back to AppOptionStructure.
                foreach (object entry in (IEnumerable)AppOptionTable)
                {
                    AppOptionStructure appOption = entry == null ? default(AppOptionStructure) : (AppOptionStructure)entry;
                    // This check also covers the default entry at index 0, so a table entry with
                    // ID 0 would be skipped. IDs already added, by AddAppOption or by an earlier
                    // call, are not appended again.
                    if (AppOptions.Where(o => o.appOptionID == appOption.appOptionID).Count() == 0)
                    {
                        // 追加する
                        AppOptions = (AppOptionStructure[])Utils.CopyArray(AppOptions, new AppOptionStructure[AppOptions.Length + 1]);
                        AppOptions[AppOptions.Length - 1].appOptionID = appOption.appOptionID;
                        AppOptions[AppOptions.Length - 1].appOptionName = appOption.appOptionName;
                        AppOptions[AppOptions.Length - 1].appOptionType = appOption.appOptionType;
                    }
                }
            }
            catch (Exception e)
            {
                // Any exception, e.g. ArgumentNullException from Where while AppOptions is still
                // null, becomes a false result. Entries appended before the failure stay in
                // AppOptions.
                ProjectData.SetProjectError(e);
                Ret = false;
                ProjectData.ClearProjectError();
            }

            return Ret;
        }

        // ClientDll によるライセンスチェック
        internal static bool CheckLicense(FileVersionInfo prmFileInfo, bool message = false)
        {
            bool Ret;
            try
            {
                // The return value is ignored, so a failed registration still goes on to
                // GetWibuInfo with the option lists left from before. File major and minor become
                // appInfo.Version (file version 2.10 gives 210), and the product private part
                // becomes the revision.
                RegisterApplication(AppId, ProductCode, prmFileInfo.FileMajorPart, prmFileInfo.FileMinorPart,
                    prmFileInfo.ProductPrivatePart, true, Environment.CurrentDirectory, "", "", false);

                // Without BuildOptionList, only the default entry created by RegisterApplication
                // is sent to ClientDll.
                Ret = GetWibuInfo(message);

                // Reached only when GetWibuInfo does not throw, whether it returned true or false.
                licenseUseType = 1;
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                // Rethrows to the caller, and licenseUseType is left as it was.
                throw ex;
            }
            return Ret;
        }

        // ClientDll によるライセンスチェック（オプション一覧を登録してから）
        internal static bool CheckLicenseAlt(FileVersionInfo prmFileInfo, bool message = false)
        {
            bool Ret;
            try
            {
                RegisterApplication(AppId, ProductCode, prmFileInfo.FileMajorPart, prmFileInfo.FileMinorPart,
                    prmFileInfo.ProductPrivatePart, true, Environment.CurrentDirectory, "", "", false);
                // Appends the three table options after the default entry so they reach ClientDll
                // before the license call. The false result of BuildOptionList is ignored.
                BuildOptionList();

                Ret = GetWibuInfo(message);

                licenseUseType = 1;
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                throw ex;
            }
            return Ret;
        }

        // ClientDll によるライセンスチェック（バージョン番号を直接指定）
        internal static bool CheckLicenseCodes(int prmAppVersion1, int prmAppVersion2, int prmAppVersion3, bool message = false)
        {
            bool Ret;
            try
            {
                // Same steps as CheckLicenseAlt, but the three version parts come from the
                // arguments; e.g. 3, 1 and 7 give Version 301 and Revision 7.
                RegisterApplication(AppId, ProductCode, prmAppVersion1, prmAppVersion2,
                    prmAppVersion3, true, Environment.CurrentDirectory, "", "", false);
                BuildOptionList();

                Ret = GetWibuInfo(message);

                licenseUseType = 1;
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                throw ex;
            }
            return Ret;
        }

        // 登録済みのアプリケーション情報でライセンスチェック
        internal static bool ValidateLicense(bool Message = false)
        {
            bool Ret;

            try
            {
                // Reuses whatever RegisterApplication and the add methods last stored. If none of
                // them has run, AppOptions is null and the resulting exception is caught below,
                // giving false.
                Ret = GetWibuInfo(Message);

                licenseUseType = 1;
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Ret = false;
                // Unlike CheckLicense, errors are shown to the user and turned into false rather
                // than rethrown.
                MessageBox.Show(ex.Message, appInfo.Name, MessageBoxButtons.OK, MessageBoxIcon.Hand);
                ProjectData.ClearProjectError();
            }
            // 処理終了
            return Ret;
        }

        // ClientDll にアプリケーション情報とオプションを渡し，ライセンス情報を取得する
        private static bool GetWibuInfo(bool SILENTOPTION = false)
        {
            bool Ret = false;
            int retCode = 0;

            try
            {
                GetLicenseRetCode = 1;
                // A new ClientDll instance is created and configured from appInfo on every call.
                // The checked casts throw OverflowException when ID exceeds int range or Version
                // or Revision exceeds short range.
                ClientDll.ClientDllIf cla_Method = new ClientDll.ClientDllIf();
                cla_Method.ApplicationName = appInfo.Name;      // アプリケーション名
                cla_Method.ApplicationID = checked((int)appInfo.ID);      // アプリケーション固有の番号
                cla_Method.ApplicationVersion = checked((short)appInfo.Version);      // アプリケーションバージョン(*100)
                cla_Method.ApplicationRevision = checked((short)appInfo.Revision);      // アプリケーションリビジョン
                cla_Method.ApplicationInstallationDir = appInfo.OptionFilePath;      // オプションのパス
                cla_Method.OptionExist = appInfo.OptionExist;      // オプションの有無
                cla_Method.SilentOption = SILENTOPTION;

                string[] str;
                bool[] flg;
                DateTime[] date;
                int[] num;
                double[] val;

                // オプションを登録する
                for (int i = 0; i <= AppOptions.Length - 1; i++)
                {
                    // Fresh arrays for each option fill the remaining by-ref slots of
                    // CallFunction, so values written back by one call never reach the next.
                    str = Enumerable.Repeat("", 11).ToArray();
                    flg = new bool[10];
                    date = Enumerable.Repeat(DateTime.MinValue, 10).ToArray();
                    num = new int[10];
                    val = new double[10];
                    // Copied to a local int with a checked narrowing, so a write-back to this
                    // argument does not reach AppOptions. appOptionName and appOptionType are
                    // passed by ref from the array element and can be changed in place. The loop
                    // starts at 0, so the default entry is sent as well.
                    int optionId = checked((int)AppOptions[i].appOptionID);
                    cla_Method.CallFunction(6, ref AppOptions[i].appOptionName,
                        ref str[0], ref str[1], ref str[2], ref str[3], ref str[4], ref str[5], ref str[6], ref str[7], ref str[8],
                        ref flg[0], ref flg[1], ref flg[2], ref flg[3], ref flg[4], ref flg[5], ref flg[6], ref flg[7], ref flg[8], ref flg[9],
                        ref date[0], ref date[1], ref date[2], ref date[3], ref date[4], ref date[5], ref date[6], ref date[7], ref date[8], ref date[9],
                        ref optionId, ref AppOptions[i].appOptionType,
                        ref num[0], ref num[1], ref num[2], ref num[3], ref num[4], ref num[5], ref num[6], ref num[7],
                        ref val[0], ref val[1], ref val[2], ref val[3], ref val[4], ref val[5], ref val[6], ref val[7], ref val[8], ref val[9],
                        ref str[9]);
                }

                // ライセンスチェックの呼び出し
                str = Enumerable.Repeat("", 11).ToArray();
                flg = new bool[10];
                date = Enumerable.Repeat(DateTime.MinValue, 10).ToArray();
                num = new int[10];
                val = new double[10];
                // Ret starts as the CallFunction return value and is kept for every result code
                // except 1, which forces true. retCode comes back through its by-ref slot.
                Ret = cla_Method.CallFunction(1,
                    ref appInfo.ProductName,// プログラムの製品名
                    ref appInfo.OriFileName,// プログラム名
                    ref str[0], ref str[1], ref str[2], ref str[3], ref str[4], ref str[5], ref str[6], ref str[7],
                    ref appInfo.NotAutoStartFlg,// AutoUpdater自動起動立ち上げ判定フラグ
                    ref flg[0], ref flg[1], ref flg[2], ref flg[3], ref flg[4], ref flg[5], ref flg[6], ref flg[7], ref flg[8],
                    ref date[0], ref date[1], ref date[2], ref date[3], ref date[4], ref date[5], ref date[6], ref date[7], ref date[8], ref date[9],
                    ref retCode,
                    ref num[0], ref num[1], ref num[2], ref num[3], ref num[4], ref num[5], ref num[6], ref num[7], ref num[8],
                    ref val[0], ref val[1], ref val[2], ref val[3], ref val[4], ref val[5], ref val[6], ref val[7], ref val[8], ref val[9],
                    ref str[8]);

                // Cleared before the switch, so any result other than 1 leaves an empty user name,
                // DateTime.MinValue as the expiration date and form code 0.
                Cs_UserName = "";
                Cs_ExpirationDate = DateTime.MinValue;
                prmType = 0;
                GetLicenseRetCode = retCode;

                switch (retCode)
                {
                    case 1:// 正常
                        // ユーザー情報(サーバーから帰ってきたリザルト）
                        Ret = true;
                        // Copies the licensed IDs one-based, putting ClientDll's zero-based index
                        // i - 1 into slot i. For example, GetOptionNum 2 gives OptionIds of length
                        // 3 with slots 1 and 2 filled. On other result codes, OptionCount and
                        // OptionIds keep their earlier values.
                        OptionCount = cla_Method.GetOptionNum();
                        OptionIds = new long[checked(OptionCount + 1)];
                        for (int i = 1; i <= OptionCount; i++)
                            OptionIds[i] = cla_Method.GetOptionId(i - 1);
                        Cs_UserName = cla_Method.UserName;         //：ユーザ名
                        Cs_ExpirationDate = cla_Method.ExpirationDate;         //  使用期限
                        prmType = cla_Method.LicenseForm;         // フォーム
                        break;
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                // Rethrown, so every caller except ValidateLicense sees the exception, and
                // GetLicenseRetCode stays 1 if CallFunction threw.
                throw ex;
            }

            return Ret;
        }

        // ライセンスサーバーへの確認（エラー時はメッセージを表示）
        internal static bool ValidateLicenseFallback(bool SILENTOPTION = false)
        {
            bool Ret;

            try
            {
                // FetchLicenseLegacy already catches its own exceptions and returns false, so this
                // handler only sees what escapes that, such as a failure while showing its
                // message.
                Ret = FetchLicenseLegacy(SILENTOPTION);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Ret = false;
                MessageBox.Show(ex.Message, appInfo.Name, MessageBoxButtons.OK, MessageBoxIcon.Hand);
                ProjectData.ClearProjectError();
            }

            return Ret;
        }

        // ClientDll にライセンス状態を問い合わせる
        internal static bool FetchLicenseLegacy(bool SILENTOPTION = false)
        {
            int retCode = 0;
            bool Ret;

            try
            {
                // Configures a new ClientDll instance from appInfo the same way as GetWibuInfo,
                // but sends no options and stores nothing. Only the boolean result is used.
                ClientDll.ClientDllIf cla_Method = new ClientDll.ClientDllIf();
                cla_Method.ApplicationName = appInfo.Name;      // アプリケーション名
                cla_Method.ApplicationID = checked((int)appInfo.ID);      // アプリケーション固有の番号
                cla_Method.ApplicationVersion = checked((short)appInfo.Version);      // アプリケーションバージョン(*100)
                cla_Method.ApplicationRevision = checked((short)appInfo.Revision);      // アプリケーションリビジョン
                cla_Method.ApplicationInstallationDir = appInfo.OptionFilePath;      // オプションのパス
                cla_Method.OptionExist = appInfo.OptionExist;      // オプションの有無
                cla_Method.SilentOption = SILENTOPTION;

                string[] str = Enumerable.Repeat("", 11).ToArray();
                bool[] flg = new bool[10];
                DateTime[] date = Enumerable.Repeat(DateTime.MinValue, 10).ToArray();
                int[] num = new int[10];
                double[] val = new double[10];
                Ret = cla_Method.CallFunction(3,
                    ref str[0], ref str[1], ref str[2], ref str[3], ref str[4], ref str[5], ref str[6], ref str[7], ref str[8], ref str[9],
                    ref flg[0], ref flg[1], ref flg[2], ref flg[3], ref flg[4], ref flg[5], ref flg[6], ref flg[7], ref flg[8], ref flg[9],
                    ref date[0], ref date[1], ref date[2], ref date[3], ref date[4], ref date[5], ref date[6], ref date[7], ref date[8], ref date[9],
                    ref retCode,
                    ref num[0], ref num[1], ref num[2], ref num[3], ref num[4], ref num[5], ref num[6], ref num[7], ref num[8],
                    ref val[0], ref val[1], ref val[2], ref val[3], ref val[4], ref val[5], ref val[6], ref val[7], ref val[8], ref val[9],
                    ref str[10]);

                // Result 0 gives false and 1 or 2 give true. Any other code keeps the boolean that
                // CallFunction returned.
                switch (retCode)
                {
                    case 0:
                        Ret = false;
                        break;
                    case 1:
                        Ret = true;
                        break;
                    case 2:
                        Ret = true;
                        break;
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                // The text tells the user the program will end, but this method only returns false
                // and leaves ending the program to the caller.
                MessageBox.Show(ex.Message + "\r\n\r\nプログラムを終了します。", appInfo.Name, MessageBoxButtons.OK, MessageBoxIcon.Hand);
                ProjectData.ClearProjectError();
                return false;
            }

            return Ret;
        }

        // オプションのライセンス有無を，使用しているライセンス方式で判定する
        internal static bool CheckOptionLicensed(int optionId, bool Message = false)
        {
            bool Ret = false;

            try
            {
                // Any licenseUseType other than 0 or 1 leaves Ret false. With the default 0, the
                // HaspLicense branch is taken even if no HASP check has run.
                switch (licenseUseType)
                {
                    case 0:
                        Ret = HaspLicense.ah(optionId, Message);
                        break;
                    case 1:
                        Ret = IsOptionLicensed(optionId, Message);
                        break;
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Ret = false;
                MessageBox.Show(ex.Message, appInfo.Name, MessageBoxButtons.OK, MessageBoxIcon.Hand);
                ProjectData.ClearProjectError();
            }
            return Ret;
        }

        /// 関数名：　　IsOptionLicensed
        /// 機能　：　　取得しているオプションに指定IDがあるかを判定
        /// 戻り値：　　オプションあり ： TRUE
        /// 　　　　　　オプションなし ： FALSE
        internal static bool IsOptionLicensed(int optionId, bool Message = false)
        {
            bool Ret;
            int i;

            // オプションを検索
            for (i = OptionCount; i >= 1; i--)
            {
                if (OptionIds[i] == optionId)
                {
                    break;
                }
            }
            // The loop stops with i at the matching slot, or at 0 when nothing matched, because
            // slot 0 is never searched. For example, OptionIds {0, 5, 7} with OptionCount 2 gives
            // i = 2 for ID 7 and i = 0 for ID 9. With OptionCount 0 the result is false.
            Ret = i > 0;

            if (Message && !Ret)
            {
                string optionName = "";
                // Looks up the name from index 1 on, skipping the default entry. An option never
                // added, or added without a name, gets the generic message.
                for (i = 1; i <= AppOptions.Length - 1; i++)
                {
                    if (AppOptions[i].appOptionID == optionId)
                    {
                        optionName = AppOptions[i].appOptionName;
                        break;
                    }
                }

                if (Operators.CompareString(optionName, "", false) == 0)
                {
                    MessageBox.Show("取得しているライセンスでは、このオプションはご利用できません！！！", appInfo.Name, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                }
                else
                {
                    MessageBox.Show("取得しているライセンスでは 『 " + optionName + " 』 をご利用できません！！！", appInfo.Name, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                }
            }
            return Ret;
        }

        /// 関数名：　　　GetUserName
        /// 機能　：　　　ライセンス ユーザ名の取得
        internal static string GetUserName()
        {
            // Empty after a ClientDll check that did not return result code 1, and null before
            // GetWibuInfo has run at all.
            return Cs_UserName;
        }

        /// 関数名：　 GetExpirationDate
        /// 機能　：　 ソフトウェアの使用期限を取得
        internal static DateTime GetExpirationDate()
        {
            // DateTime.MinValue unless the last completed GetWibuInfo call returned result code 1.
            return Cs_ExpirationDate;
        }

        internal static bool IsMaintenanceLicense()
        {
            // True only for form code 2, and false after any ClientDll check that did not return
            // result code 1, since prmType is then 0.
            if (prmType == 2)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        internal static bool IsAgencyLicense()
        {
            // True only for form code 4; prmType follows the same reset rules as in
            // IsMaintenanceLicense.
            if (prmType == 4)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        // ClientDll からオプション数を取得する
        internal static int GetOptionCountFromLicense(int prmProgramID)
        {
            // Uses a fresh instance with no application properties set, so the call depends only
            // on prmProgramID. Exceptions from ClientDll propagate to the caller.
            ClientDll.ClientDllIf cla_Method = new ClientDll.ClientDllIf();
            int Ret = 0;

            string[] str = Enumerable.Repeat("", 11).ToArray();
            bool[] flg = new bool[10];
            DateTime[] date = Enumerable.Repeat(DateTime.MinValue, 10).ToArray();
            int[] num = new int[10];
            double[] val = new double[10];
            // prmProgramID goes in and Ret comes back through by-ref slots. prmProgramID is a
            // local copy, so any write-back to it stays inside this method.
            cla_Method.CallFunction(12,
                ref str[0], ref str[1], ref str[2], ref str[3], ref str[4], ref str[5], ref str[6], ref str[7], ref str[8], ref str[9],
                ref flg[0], ref flg[1], ref flg[2], ref flg[3], ref flg[4], ref flg[5], ref flg[6], ref flg[7], ref flg[8], ref flg[9],
                ref date[0], ref date[1], ref date[2], ref date[3], ref date[4], ref date[5], ref date[6], ref date[7], ref date[8], ref date[9],
                ref prmProgramID, ref Ret,
                ref num[0], ref num[1], ref num[2], ref num[3], ref num[4], ref num[5], ref num[6], ref num[7],
                ref val[0], ref val[1], ref val[2], ref val[3], ref val[4], ref val[5], ref val[6], ref val[7], ref val[8], ref val[9],
                ref str[10]);

            // The second call is made only when the first sets Ret to 1, and that call's write to
            // Ret becomes the result. Any other first result, e.g. 0, is returned as it is.
            if (Ret == 1)
            {
                str = Enumerable.Repeat("", 11).ToArray();
                flg = new bool[10];
                date = Enumerable.Repeat(DateTime.MinValue, 10).ToArray();
                num = new int[10];
                val = new double[10];
                cla_Method.CallFunction(11,
                    ref str[0], ref str[1], ref str[2], ref str[3], ref str[4], ref str[5], ref str[6], ref str[7], ref str[8], ref str[9],
                    ref flg[0], ref flg[1], ref flg[2], ref flg[3], ref flg[4], ref flg[5], ref flg[6], ref flg[7], ref flg[8], ref flg[9],
                    ref date[0], ref date[1], ref date[2], ref date[3], ref date[4], ref date[5], ref date[6], ref date[7], ref date[8], ref date[9],
                    ref prmProgramID, ref Ret,
                    ref num[0], ref num[1], ref num[2], ref num[3], ref num[4], ref num[5], ref num[6], ref num[7],
                    ref val[0], ref val[1], ref val[2], ref val[3], ref val[4], ref val[5], ref val[6], ref val[7], ref val[8], ref val[9],
                    ref str[10]);
            }
            return Ret;
        }

        // ClientDll からライセンスフォームのコードを取得する
        internal static int GetLicenseFormCode(int prmProgramID)
        {
            ClientDll.ClientDllIf cla_Method = new ClientDll.ClientDllIf();
            int Ret = 0;

            string[] str = Enumerable.Repeat("", 11).ToArray();
            bool[] flg = new bool[10];
            DateTime[] date = Enumerable.Repeat(DateTime.MinValue, 10).ToArray();
            int[] num = new int[10];
            double[] val = new double[10];
            // Makes the same code-12 call that GetOptionCountFromLicense begins with, and returns
            // its Ret directly without the follow-up call.
            cla_Method.CallFunction(12,
                ref str[0], ref str[1], ref str[2], ref str[3], ref str[4], ref str[5], ref str[6], ref str[7], ref str[8], ref str[9],
                ref flg[0], ref flg[1], ref flg[2], ref flg[3], ref flg[4], ref flg[5], ref flg[6], ref flg[7], ref flg[8], ref flg[9],
                ref date[0], ref date[1], ref date[2], ref date[3], ref date[4], ref date[5], ref date[6], ref date[7], ref date[8], ref date[9],
                ref prmProgramID, ref Ret,
                ref num[0], ref num[1], ref num[2], ref num[3], ref num[4], ref num[5], ref num[6], ref num[7],
                ref val[0], ref val[1], ref val[2], ref val[3], ref val[4], ref val[5], ref val[6], ref val[7], ref val[8], ref val[9],
                ref str[10]);
            return Ret;
        }

        // 指定フォルダにハスプのコードファイルがあるかを判定する
        [MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
        public static bool HaspFileExist(string HaspFolder)
        {
            // Dir returns the first file name in the folder matching e.g. "10010.code*", or an
            // empty string when nothing matches.
            string codeFile = FileSystem.Dir(Path.Combine(HaspFolder, Conversions.ToString(AppId) + ".code*"), FileAttribute.Normal);
            // With an empty name, Path.Combine returns the folder path itself, and FileExists is
            // false for a directory, so no match gives false.
            string codePath = Path.Combine(HaspFolder, codeFile);
            if (MyProject.Computer.FileSystem.FileExists(codePath))
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        // ハスプキーによるライセンスチェック
        internal static bool ValidateHaspLicense(FileVersionInfo prmFileInfo, bool message = false)
        {
            bool Ret = false;

            // Without a code file in the current directory, this returns false without a message
            // and leaves licenseUseType unchanged.
            if (HaspFileExist(Environment.CurrentDirectory))
            {
                try
                {
                    // ハスプのアプリケーション情報を設定する
                    HaspLicense.ah(AppId, ProductCode, prmFileInfo.FileMajorPart, prmFileInfo.FileMinorPart,
                     prmFileInfo.ProductPrivatePart, true, Environment.CurrentDirectory);

                    // オプション取得する
                    Ret = HaspLicense.ah(message);

                    // Set only when both HaspLicense calls finish without an exception, even when
                    // the result is false, so later dispatch uses the HaspLicense branch.
                    licenseUseType = 0;
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Ret = false;
                    // appInfo.Name is used as the caption although this path does not call
                    // RegisterApplication, so the caption is whatever name the last registration
                    // stored.
                    MessageBox.Show(ex.Message, appInfo.Name, MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    ProjectData.ClearProjectError();
                }
            }
            // 処理終了
            return Ret;
        }

        // ハスプキーによるライセンスチェック（ハスプの準備を行う）
        internal static bool ValidateHaspLicenseWithReset(FileVersionInfo prmFileInfo, bool message = false)
        {
            bool Ret = false;

            if (HaspFileExist(Environment.CurrentDirectory))
            {
                try
                {
                    // ハスプのアプリケーション情報を設定する
                    HaspLicense.ah(AppId, ProductCode,
                         prmFileInfo.FileMajorPart, prmFileInfo.FileMinorPart,
                         prmFileInfo.ProductPrivatePart, true, Environment.CurrentDirectory);
                    // Called between setting the application information and the final ah call;
                    // this extra step is the only difference from ValidateHaspLicense.
                    HaspLicense.bl();                // ハスプの準備

                    // オプション取得する
                    Ret = HaspLicense.ah(message);

                    licenseUseType = 0;
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Ret = false;
                    MessageBox.Show(ex.Message, appInfo.Name, MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    ProjectData.ClearProjectError();
                }
            }

            return Ret;
        }

        // ハスプキーによるライセンスチェック（バージョン番号を直接指定）
        internal static bool ValidateHaspLicenseCodes(int prmAppVersion1, int prmAppVersion2, int prmAppVersion3, bool message = false)
        {
            bool Ret = false;
            // Same steps as ValidateHaspLicenseWithReset, with the version parts taken from the
            // arguments instead of a FileVersionInfo.
            if (HaspFileExist(Environment.CurrentDirectory))
            {
                try
                {
                    // ハスプのアプリケーション情報を設定する
                    HaspLicense.ah(AppId, ProductCode,
                         prmAppVersion1, prmAppVersion2,
                        prmAppVersion3, true, Environment.CurrentDirectory);

                    HaspLicense.bl();                // ハスプの準備

                    // オプション取得する
                    Ret = HaspLicense.ah(message);

                    licenseUseType = 0;
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Ret = false;
                    MessageBox.Show(ex.Message, appInfo.Name, MessageBoxButtons.OK, MessageBoxIcon.Hand);
                    ProjectData.ClearProjectError();
                }
            }

            return Ret;
        }

        // 使用しているライセンス方式でライセンスの有無を確認する
        internal static bool CheckHaspLicense(bool Message = false)
        {
            bool Ret = false;

            try
            {
                // Re-checks through whichever path last completed: HaspLicense.ai for 0,
                // FetchLicenseLegacy for 1. Any other value leaves Ret false.
                switch (licenseUseType)
                {
                    case 0:
                        Ret = HaspLicense.ai(Message);
                        break;
                    case 1:
                        Ret = FetchLicenseLegacy(Message);
                        break;
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Ret = false;
                MessageBox.Show(ex.Message, appInfo.Name, MessageBoxButtons.OK, MessageBoxIcon.Hand);
                ProjectData.ClearProjectError();
            }
            // 処理終了
            return Ret;
        }

        // 使用しているライセンス方式でユーザ名を取得する
        internal static string GetHaspUserName()
        {
            string Ret = "";
            // Has no exception handling, so errors from HaspLicense.bm reach the caller. Any
            // licenseUseType other than 0 or 1 gives an empty string.
            switch (licenseUseType)
            {
                case 0:
                    Ret = HaspLicense.bm();
                    break;
                case 1:
                    Ret = GetUserName();
                    break;
            }
            return Ret;
        }
    }
}
