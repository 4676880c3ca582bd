namespace SystemBackup.My {
    using System.ComponentModel;
    
    
    // What the VB compiler makes as My.MyProject: here only the Computer that the files call.
    [global::Microsoft.VisualBasic.HideModuleNameAttribute()]
    [global::Microsoft.VisualBasic.CompilerServices.StandardModuleAttribute()]
    internal sealed class MyProject {
        
        private static readonly MyComputer m_Computer = new MyComputer();
        
        [global::System.ComponentModel.Design.HelpKeywordAttribute("My.Computer")]
        internal static MyComputer Computer {
            get {
                return m_Computer;
            }
        }
    }
}
