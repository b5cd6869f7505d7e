namespace Nit.Pelsario.DownloadLib
{
	using System;
	using System.Runtime.InteropServices;

	/// <summary>
	/// The events interface for the Downloader.
	/// These are the events that will be exposed
	/// </summary>
	[Guid("3B030136-2240-4353-B27E-6F16198A5966")]
	[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
	public interface IDownloadLibEvents
	{
		[DispId(1)]
		void OnDownloadState(Downloader.DownloadState downloadState, ExecSessionInfo session, String msg);
		[DispId(2)]
		void OnDownloadError(Downloader.DownloadError downloadError, ExecSessionInfo session, String msg, String exMsg);
	}
}
