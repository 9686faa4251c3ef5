/*
 * Holds the single MyApplication object of the Visual Basic application model and gives it out
 * through the read-only Application property.
 */
namespace LicenseCheck.My
{
    [global::System.CodeDom.Compiler.GeneratedCode("MyTemplate", "11.0.0.0")]
    [global::Microsoft.VisualBasic.HideModuleName()]
    [global::Microsoft.VisualBasic.CompilerServices.StandardModule()]
    internal static class MyProject
    {
        /// <summary>
        /// Set by the static initializer, so each read of Application returns this same object.
        /// </summary>
        private static readonly MyApplication m_Application = new MyApplication();

        internal static MyApplication Application
        {
            get
            {
                return m_Application;
            }
        }
    }
}
