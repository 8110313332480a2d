namespace IOLDT_TCI_Reg.My
{
    using System.CodeDom.Compiler;
    using System.ComponentModel;
    using Microsoft.VisualBasic;
    using Microsoft.VisualBasic.CompilerServices;

    /// <summary>
    /// The My namespace a C# project does not get from the compiler: My.Computer and My.Application.
    /// </summary>
    [StandardModule, HideModuleName, GeneratedCode("MyTemplate", "8.0.0.0")]
    internal sealed class MyProject
    {
        private static MyComputer m_Computer;
        private static MyApplication m_Application;

        internal static MyComputer Computer
        {
            get { return m_Computer ?? (m_Computer = new MyComputer()); }
        }

        internal static MyApplication Application
        {
            get { return m_Application ?? (m_Application = new MyApplication()); }
        }
    }
}
