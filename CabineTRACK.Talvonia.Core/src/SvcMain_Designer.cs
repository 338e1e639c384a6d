/*
 * Holds the generated service setup: InitializeComponent creates the container and sets the
 * service name, Dispose releases it, and the constants name the event log source and log.
 */
using System.Diagnostics;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic.CompilerServices;

namespace CabineTRACK.Talvonia.Core
{
	[DesignerGenerated()]
	public partial class SvcMain : System.ServiceProcess.ServiceBase
	{
		[DebuggerNonUserCode()]
		protected override void Dispose(bool disposing)
		{
			try
			{
				if (disposing && components != null)
				{
					components.Dispose();
				}
			}
			finally
			{
				// In finally, so the base class is disposed even if disposing the container
				// throws.
				base.Dispose(disposing);
			}
		}

		//Required by the Component Designer
		private System.ComponentModel.IContainer components;

		[DebuggerStepThrough()]
		private void InitializeComponent()
		{
			components = new System.ComponentModel.Container();
			this.ServiceName = "CabineTRACK.Talvonia.Core";
		}
		public const string EVENTLOGGER_SOURCE = "Talvonia.Core";
		public const string EVENTLOGGER_LOGNAME = "CabineTRACK";
	}

}
