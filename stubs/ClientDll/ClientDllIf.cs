// Stand-in for the client library of the licence server (ClientDll), which can't be had here.
// It holds only the members that LicenseManager calls, and it always refuses: every licence call
// answers "no licence" (return code 0, false, no options, no user, no date, form 0).
using System;

namespace ClientDll
{
    public class ClientDllIf
    {
        public string ApplicationName { get; set; }
        public int ApplicationID { get; set; }
        public short ApplicationVersion { get; set; }
        public short ApplicationRevision { get; set; }
        public string ApplicationInstallationDir { get; set; }
        public bool OptionExist { get; set; }
        public bool SilentOption { get; set; }

        public string UserName => "";
        public DateTime ExpirationDate => DateTime.MinValue;
        public byte LicenseForm => 0;

        public int GetOptionNum() => 0;

        public long GetOptionId(int index) => throw new ArgumentOutOfRangeException(nameof(index), "no options are licensed");

        /// <summary>
        /// Function 1 (check) and 3 (state) answer their return code in the first number, 11 and
        /// 12 (option count, form code) in the second; each is set to 0. Function 6 (register an
        /// option) is taken as it is.
        /// </summary>
        public bool CallFunction(int function,
            ref string s0, ref string s1, ref string s2, ref string s3, ref string s4, ref string s5, ref string s6, ref string s7, ref string s8, ref string s9,
            ref bool f0, ref bool f1, ref bool f2, ref bool f3, ref bool f4, ref bool f5, ref bool f6, ref bool f7, ref bool f8, ref bool f9,
            ref DateTime d0, ref DateTime d1, ref DateTime d2, ref DateTime d3, ref DateTime d4, ref DateTime d5, ref DateTime d6, ref DateTime d7, ref DateTime d8, ref DateTime d9,
            ref int n0, ref int n1, ref int n2, ref int n3, ref int n4, ref int n5, ref int n6, ref int n7, ref int n8, ref int n9,
            ref double v0, ref double v1, ref double v2, ref double v3, ref double v4, ref double v5, ref double v6, ref double v7, ref double v8, ref double v9,
            ref string s10)
        {
            switch (function)
            {
                case 1:
                case 3:
                    n0 = 0;
                    break;
                case 11:
                case 12:
                    n1 = 0;
                    break;
            }
            return false;
        }
    }
}
