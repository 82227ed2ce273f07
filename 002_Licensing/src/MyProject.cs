using Microsoft.VisualBasic.ApplicationServices;
using Microsoft.VisualBasic.Devices;

namespace Licensing
{
    /// <summary>
    /// Visual Basic's My in C#: the running application's assembly information and the computer's
    /// file system.
    /// </summary>
    internal static class MyProject
    {
        internal static ApplicationBase Application { get; } = new ApplicationBase();

        internal static Computer Computer { get; } = new Computer();
    }
}
