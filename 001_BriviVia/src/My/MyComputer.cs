/*
 * Wraps the Visual Basic Computer class, which gives access to machine services such as the file
 * system and clipboard. Its constructor only calls the base constructor and is hidden from the
 * debugger.
 */
namespace BriviVia.My
{
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("MyTemplate", "11.0.0.0")]
    [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Never)]
    internal class MyComputer : Microsoft.VisualBasic.Devices.Computer
    {
        [global::System.Diagnostics.DebuggerHiddenAttribute()]
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Never)]
        public MyComputer()
            :
                base()
        {
        }
    }
}
