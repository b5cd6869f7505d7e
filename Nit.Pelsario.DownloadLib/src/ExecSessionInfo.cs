namespace Nit.Pelsario.DownloadLib
{
	using System;
	using System.Timers;
	using System.Runtime.InteropServices;

	/// <summary>
	/// Useful information for an executed session
	/// </summary>
	[Guid("4B475266-EB02-4f5e-BBED-FBF5C1F0789E")]
	[ClassInterfaceAttribute(ClassInterfaceType.AutoDual)]
	public class ExecSessionInfo
	{
		public String Name;
		public int	Number;
		public int	TotalSessions;
	}
}
