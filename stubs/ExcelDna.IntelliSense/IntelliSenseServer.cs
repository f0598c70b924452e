// Stand-in for Excel-DNA's IntelliSenseServer: there are no in-cell hints here, it records whether it is installed.
namespace ExcelDna.IntelliSense
{
    public static class IntelliSenseServer
    {
        public static bool IsInstalled { get; private set; }

        public static void Install() { IsInstalled = true; }

        public static void Uninstall() { IsInstalled = false; }
    }
}
