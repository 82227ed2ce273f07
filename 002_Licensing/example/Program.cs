/*
 * Gets the running program's file version, passes it to the licence checks, and prints each
 * answer: the alternative check with the return code read after it, the key check, whether option
 * 1 is licensed, and the key's user name.
 */
using System;
using System.Diagnostics;
using System.Reflection;
using Licensing;

// Runs the licence check the way a product's start would, and prints each answer.
internal static class Program
{
    private static void Main()
    {
        FileVersionInfo fileInfo = FileVersionInfo.GetVersionInfo(Assembly.GetEntryAssembly().Location);

        Console.WriteLine("CheckLicenseAlt: " + LicenseManager.CheckLicenseAlt(fileInfo));
        Console.WriteLine("  return code: " + LicenseManager.GetLicenseRetCode);
        Console.WriteLine("ValidateHaspLicense: " + LicenseManager.ValidateHaspLicense(fileInfo));
        Console.WriteLine("CheckOptionLicensed(1): " + LicenseManager.CheckOptionLicensed(1));
        Console.WriteLine("GetHaspUserName: \"" + LicenseManager.GetHaspUserName() + "\"");
    }
}
