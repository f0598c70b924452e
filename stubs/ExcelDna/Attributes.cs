// Stand-in for Excel-DNA's function and argument attributes and IExcelAddIn.
using System;

namespace ExcelDna.Integration
{
    [AttributeUsage(AttributeTargets.Method)]
    public class ExcelFunctionAttribute : Attribute
    {
        public string Name { get; set; }
        public string Description { get; set; }
    }

    [AttributeUsage(AttributeTargets.Parameter | AttributeTargets.ReturnValue)]
    public class ExcelArgumentAttribute : Attribute
    {
        public string Name { get; set; }
        public string Description { get; set; }
        /// <summary>When true, a range argument comes as an ExcelReference instead of its values.</summary>
        public bool AllowReference { get; set; }
    }

    /// <summary>Excel-DNA runs AutoOpen when the add-in loads and AutoClose when it unloads.</summary>
    public interface IExcelAddIn
    {
        void AutoOpen();
        void AutoClose();
    }
}
