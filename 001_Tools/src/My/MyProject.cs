/*
 * Gives the project's code one shared Computer object of the Visual Basic runtime, handed out by
 * the read-only Computer property.
 */
namespace Tools.My
{
    [global::System.CodeDom.Compiler.GeneratedCode("MyTemplate", "11.0.0.0")]
    [global::Microsoft.VisualBasic.HideModuleName()]
    [global::Microsoft.VisualBasic.CompilerServices.StandardModule()]
    internal static class MyProject
    {
        /// <summary>
        /// Set by the static initializer, so every read of Computer returns this same instance.
        /// </summary>
        private static readonly global::Microsoft.VisualBasic.Devices.Computer m_Computer = new global::Microsoft.VisualBasic.Devices.Computer();

        internal static global::Microsoft.VisualBasic.Devices.Computer Computer
        {
            get
            {
                return m_Computer;
            }
        }
    }
}
