/*
 * Installs the Excel-DNA IntelliSense server when the add-in loads and uninstalls it when the
 * add-in unloads.
 */
using ExcelDna.IntelliSense;
using ExcelDna.Integration;

namespace BriviVia
{
    public class IntelliSenseAddIn : IExcelAddIn
    {
        public void AutoOpen()
        {
            IntelliSenseServer.Install();
        }
        public void AutoClose()
        {
            IntelliSenseServer.Uninstall();
        }
    }
}
