// Stand-in for the driver of the hardware key (HaspLicense), which can't be had here. It holds
// only the members that LicenseManager calls, and it answers as when no key is plugged in.

public static class HaspLicense
{
    // Sets the application's information for the key.
    public static void ah(long appId, string productCode, int majorVersion, int minorVersion, int revision, bool optionExist, string installationDir)
    {
    }

    // Readies the key.
    public static void bl()
    {
    }

    // Reads the key's licence and options: no key, no licence.
    public static bool ah(bool message) => false;

    // Is the option on the key: no key, no option.
    public static bool ah(int optionId, bool message) => false;

    // Is the key's licence still there: no key, no licence.
    public static bool ai(bool message) => false;

    // The key's user name: no key, no user.
    public static string bm() => "";
}
