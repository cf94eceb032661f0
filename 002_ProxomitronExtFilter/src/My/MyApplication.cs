namespace ProxomitronExtFilter.My
{
    using Microsoft.VisualBasic.ApplicationServices;

    [System.CodeDom.Compiler.GeneratedCodeAttribute("MyTemplate", "8.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)]
    class MyApplication : ConsoleApplicationBase
    {
        [System.Diagnostics.DebuggerNonUserCodeAttribute]
        public MyApplication()
        {
        }
    }
}
