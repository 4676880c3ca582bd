using Microsoft.VisualBasic.ApplicationServices;
using Microsoft.VisualBasic;
using System.ComponentModel;
using System.CodeDom.Compiler;
using SystemBackup;
using SystemBackup.My;


namespace SystemBackup.My {
	[EditorBrowsable(EditorBrowsableState.Never)]
	[GeneratedCode("MyTemplate", "8.0.0.0")]
	internal class MyApplication : ConsoleApplicationBase
	{
		public MyApplication()
			: base()
		{
		}
	}
}
