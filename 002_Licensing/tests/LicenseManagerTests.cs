/*
 * Tests LicenseManager's static licence state against a licence client and key that always refuse.
 * They check registration, the option list, code-file lookup, and that every licence query answers
 * no, empty or zero. xUnit builds a new class instance for each test, so each test gets its own
 * temporary folder. Dispose puts the current directory back, because the key checks look there.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using Xunit;

// LicenseManager keeps its state in static fields and the key checks look in the current
// directory, so the tests run one after another.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Licensing.Tests
{
    public class LicenseManagerTests : IDisposable
    {
        /// <summary>
        /// The folder has a random name under the temp path and is created when the instance is
        /// built; Dispose deletes it with its contents.
        /// </summary>
        private readonly string folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName;
        private readonly string startDirectory = Environment.CurrentDirectory;

        public void Dispose()
        {
            // The directory is restored before the folder is deleted, so the next test doesn't
            // start inside a folder that no longer exists.
            Environment.CurrentDirectory = startDirectory;
            Directory.Delete(folder, true);
        }

        private static FileVersionInfo OwnVersion => FileVersionInfo.GetVersionInfo(typeof(LicenseManagerTests).Assembly.Location);

        /// <summary>
        /// Reads a private static field by reflection. If the field is renamed, GetField returns
        /// null and GetValue throws.
        /// </summary>
        private static T Private<T>(string field) =>
            (T)typeof(LicenseManager).GetField(field, BindingFlags.NonPublic | BindingFlags.Static).GetValue(null);

        [Fact]
        public void LicenceServerChecks_AreRefused_AndLeaveNoUserOptionsDateOrForm()
        {
            // With the client refusing, this check returns false, and every accessor below reports
            // the empty state: return code 0, no user, DateTime.MinValue, and no maintenance or
            // agency flag.
            Assert.False(LicenseManager.CheckLicenseAlt(OwnVersion));

            Assert.Equal(0, LicenseManager.GetLicenseRetCode);
            Assert.Equal("", LicenseManager.GetUserName());
            Assert.Equal(DateTime.MinValue, LicenseManager.GetExpirationDate());
            Assert.False(LicenseManager.IsMaintenanceLicense());
            Assert.False(LicenseManager.IsAgencyLicense());
            // OptionIds still holds one entry, 0, when no option is licensed.
            Assert.Equal(new long[] { 0 }, LicenseManager.OptionIds);
            Assert.False(LicenseManager.IsOptionLicensed(1));
            Assert.False(LicenseManager.CheckOptionLicensed(1));
            Assert.Equal("", LicenseManager.GetHaspUserName());
            Assert.False(LicenseManager.CheckHaspLicense());

            // The other server checks also answer false and leave the return code at 0.
            Assert.False(LicenseManager.CheckLicense(OwnVersion));
            Assert.False(LicenseManager.CheckLicenseCodes(4, 6, 0));
            Assert.False(LicenseManager.ValidateLicense());
            Assert.False(LicenseManager.ValidateLicenseFallback());
            Assert.Equal(0, LicenseManager.GetLicenseRetCode);
        }

        [Fact]
        public void RegisterApplication_NamesTheVersion_AndFallsBackToTheAssemblysOwnNames()
        {
            // Version 4, minor 6 gives the name ProductCode + " Ver.4.06" and the number 4*100+6 =
            // 406. The minor is padded to two digits, and revision 2 is kept as given.
            Assert.True(LicenseManager.RegisterApplication(LicenseManager.AppId, LicenseManager.ProductCode, 4, 6, 2, true, folder, "Product", "Product.exe"));
            var info = Private<LicenseManager.ScnpApplicationInfo>("appInfo");
            Assert.Equal(LicenseManager.ProductCode + " Ver.4.06", info.Name);
            Assert.Equal(406, info.Version);
            Assert.Equal(2, info.Revision);
            Assert.Equal(new[] { "Product", "Product.exe" }, new[] { info.ProductName, info.OriFileName });

            // Without a product or file name, registration takes the assembly's product name and
            // its assembly name plus ".exe". Here 12.34 gives 1234.
            Assert.True(LicenseManager.RegisterApplication(LicenseManager.AppId, LicenseManager.ProductCode, 12, 34, 0, false, folder));
            info = Private<LicenseManager.ScnpApplicationInfo>("appInfo");
            Assert.Equal(LicenseManager.ProductCode + " Ver.12.34", info.Name);
            Assert.Equal(1234, info.Version);
            Assert.Equal(MyProject.Application.Info.ProductName, info.ProductName);
            Assert.Equal(MyProject.Application.Info.AssemblyName + ".exe", info.OriFileName);
            Assert.NotEqual("", info.ProductName);
        }

        [Fact]
        public void OptionList_TakesEachOptionOnce_AndARegistrationEmptiesIt()
        {
            LicenseManager.RegisterApplication(LicenseManager.AppId, LicenseManager.ProductCode, 4, 6, 0, true, folder);

            Assert.True(LicenseManager.AddAppOption(7, "extra", 1));
            // A second add with id 7 is refused even under another name.
            Assert.False(LicenseManager.AddAppOption(7, "again"));
            Assert.True(LicenseManager.BuildOptionList());
            // A second build adds nothing, so the list stays 0, 7, 1, 2, 3.
            Assert.True(LicenseManager.BuildOptionList());
            // Id 2 is already in the list from the build, so this add is refused as a duplicate.
            Assert.False(LicenseManager.AddAppOption(2, "table's own"));

            Assert.Equal(new long[] { 0, 7, 1, 2, 3 }, LicenseManager.AppOptions.Select(o => o.appOptionID));
            Assert.Equal(new object[] { "extra", 1 }, new object[] { LicenseManager.AppOptions[1].appOptionName, LicenseManager.AppOptions[1].appOptionType });

            LicenseManager.RegisterApplication(LicenseManager.AppId, LicenseManager.ProductCode, 4, 6, 0, true, folder);
            Assert.Single(LicenseManager.AppOptions);
        }

        [Fact]
        public void HaspFileExist_FindsOnlyTheKeysCodeFile()
        {
            Assert.False(LicenseManager.HaspFileExist(folder));

            // Neither file counts: the first has the wrong extension and the second the wrong
            // number. The ".code2" file below is found.
            File.WriteAllText(Path.Combine(folder, "10010.txt"), "");
            File.WriteAllText(Path.Combine(folder, "10011.code"), "");
            Assert.False(LicenseManager.HaspFileExist(folder));

            File.WriteAllText(Path.Combine(folder, "10010.code2"), "");
            Assert.True(LicenseManager.HaspFileExist(folder));
        }

        [Fact]
        public void KeyChecks_AskTheKeyOnlyWithItsCodeFile_AndWithoutAKeyAnswerNo()
        {
            LicenseManager.CheckLicenseAlt(OwnVersion);
            // After the alt check, the current directory becomes the empty folder, so the key
            // checks find no code file there.
            Environment.CurrentDirectory = folder;

            Assert.False(LicenseManager.ValidateHaspLicense(OwnVersion));
            Assert.False(LicenseManager.ValidateHaspLicenseWithReset(OwnVersion));
            Assert.False(LicenseManager.ValidateHaspLicenseCodes(4, 6, 0));
            // Without a code file, all three checks answer false and licenseUseType is 1.
            Assert.Equal(1, Private<int>("licenseUseType"));

            // With the code file, the key is asked and answers no key: licenseUseType becomes 0
            // and the checks still fail.
            File.WriteAllText(Path.Combine(folder, "10010.code"), "");
            Assert.False(LicenseManager.ValidateHaspLicense(OwnVersion));
            Assert.Equal(0, Private<int>("licenseUseType"));
            Assert.False(LicenseManager.ValidateHaspLicenseWithReset(OwnVersion));
            Assert.False(LicenseManager.ValidateHaspLicenseCodes(4, 6, 0));

            Assert.False(LicenseManager.CheckOptionLicensed(1));
            Assert.False(LicenseManager.CheckHaspLicense());
            Assert.Equal("", LicenseManager.GetHaspUserName());
        }

        [Fact]
        public void OptionCountAndFormCode_AreNoneWithoutALicence()
        {
            Assert.Equal(0, LicenseManager.GetOptionCountFromLicense((int)LicenseManager.AppId));
            Assert.Equal(0, LicenseManager.GetLicenseFormCode((int)LicenseManager.AppId));
        }
    }
}
