/*
 * Lets a COM client run a list of sessions one after another on a background thread, and reports
 * progress and errors through two event delegates. Init stores the sessions and, optionally, a
 * buffer size. Execute then builds the run list, creates a session controller, and subscribes to
 * its result and error events. It starts ExecSessionThread only if the given core reports a
 * connection. The thread polls the controller and starts each session in turn, while the
 * controller callbacks use the shared currentExecSession index to say which session finished.
 * Close unsubscribes, aborts and joins the thread, and closes the session last started.
 */
namespace Nit.Pelsario.DownloadLib
{
	using System;
	using System.Timers;
	using System.Runtime.CompilerServices;
	using System.Runtime.InteropServices;
	using Nit.Pelsario.Comm.SessionManager;
	using Nit.Pelsario.Comm.Core;
	using System.Threading;
	using Nit.CalraVia.Common.Logger;

	/// <summary>
	/// The downloader class is the COM interface to the session manager dll
	/// </summary>
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[ComSourceInterfaces(typeof(IDownloadLibEvents))]
	[Guid("BFD2AD11-9B44-4ea2-8405-7C48DF76DB16")]
	public class Downloader
	{
		/// <summary>
		/// Started is raised by Execute and SessionStarted by the worker thread for each session
		/// run. SessionCompleted comes from the result callback. Completed is raised at the end of
		/// the thread, also after an abort or exception.
		/// </summary>
		[Guid("EF1306C6-0ABA-4485-B5F6-A5C2BFCE7265")]
		public enum DownloadState
		{
			Started,
			SessionStarted,
			SessionCompleted,
			Completed
		}

		public delegate void OnDownloadStateEventHandler(DownloadState downloadState,
														ExecSessionInfo session,
														String msg);

		/// <summary>
		/// Backing field for OnDownloadState; every raise checks it for null and uses BeginInvoke,
		/// so the raising code does not wait for the handler.
		/// </summary>
		private OnDownloadStateEventHandler downloadStateHandler;


		/// <summary>
		/// DataError means no sessions, FormatError a negative buffer size, and CommunicationError
		/// an unconnected core. SessionError comes from the controller's error event; DownloadError
		/// covers caught exceptions, including a thread abort.
		/// </summary>
		[Guid("3B8205F5-4F7E-4add-8D41-C58A0AA452AF")]
		public enum DownloadError
		{
			SessionError,
			DownloadError,
			DataError,
			CommunicationError,
			FormatError
		}

		public delegate void OnDownloadErrorEventHandler(DownloadError downloadError,
														ExecSessionInfo session,
														String msg,
														String exMsg);

		private OnDownloadErrorEventHandler downloadErrorHandler;
		
		

		// Private members
		[ComVisible(false)]
		private SessionController Sc = null;
		[ComVisible(false)]
		private SessionHelper Sh = null;

		/// <summary>
		/// execute_sessions is what actually runs: either this same array or the array returned by
		/// ConvertSession.
		/// </summary>
		[ComVisible(false)]
		private Session[] download_sessions = null;	// Store current sessions for download
		[ComVisible(false)]
		private Session[] execute_sessions = null ;	//Store downloaded sessions for execute
		/// <summary>
		/// One-based count of sessions started: 0 means none, and the session in progress is
		/// execute_sessions[currentExecSession - 1]. The callbacks and Close rely on this to find
		/// the current session.
		/// </summary>
		[ComVisible(false)]
		private int currentExecSession = 0;			//Execute session number
		[ComVisible(false)]
		private System.Threading.Thread t = null ;		//Thread for execution
		/// <summary>
		/// 0 means run the sessions as given and a positive value means convert them with
		/// ConvertSession. A negative value is reported by Execute and reset to 0.
		/// </summary>
		[ComVisible(false)]
		private int bufferSize = 0;

		public Downloader()
		{
			// Empty constructor
		}
	
		/// <summary>
		/// Same as the empty constructor followed by Init.
		/// </summary>
		public Downloader(Session[] download_sessions)
		{
			Init(download_sessions) ;
		}

		public Downloader(Session[] download_sessions, int bufferSize)
		{
			Init(download_sessions, bufferSize) ;
		}


		/// <summary>
		/// The Synchronized accessors lock on the instance, so two threads subscribing at once
		/// cannot lose each other's change to the delegate field.
		/// </summary>
		public event Nit.Pelsario.DownloadLib.Downloader.OnDownloadStateEventHandler OnDownloadState
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				downloadStateHandler += value ;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				downloadStateHandler -= value ;
			}
		}

		public event Nit.Pelsario.DownloadLib.Downloader.OnDownloadErrorEventHandler OnDownloadError
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				downloadErrorHandler += value ;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				downloadErrorHandler -= value ;
			}
		}



		/// <summary>
		/// Only stores the values; they are checked in Execute.
		/// </summary>
		[DispId(3)]
		public void Init(Session[] download_sessions, int bufferSize)
		{
			this.download_sessions = download_sessions ;	
			this.bufferSize = bufferSize ;
		}

		[DispId(4)]
		public void Init(Session[] download_sessions)
		{
			this.download_sessions = download_sessions ;	
		}


		/// <summary>
		/// Returns as soon as the worker thread is started; core is only read for IsConnected.
		/// Failures are reported through OnDownloadError rather than thrown.
		/// </summary>
		[DispId(5)]
		public void Execute(ref Core core)
		{
			try
			{

				// With no sessions nothing is created or started; only DataError is raised.
				if (download_sessions == null || download_sessions.Length <= 0)
				{
					if (downloadErrorHandler != null)
						downloadErrorHandler.BeginInvoke(DownloadError.DataError, null, "DownloadLib: There are no Sessions to run", "", null, null) ;
				}
				else
				{
					Sh							= new SessionHelper();

					// Update buffer size if bufferSize was previously initialized
					if (bufferSize > 0)
						execute_sessions = Sh.ConvertSession(download_sessions, bufferSize);
					else
					{
						// Example: bufferSize -5 raises FormatError with "-5 is not a valid buffer
						// size value", then the field is set to 0 and the sessions run
						// unconverted.
						if (bufferSize == 0)
							execute_sessions = download_sessions;
						else
						{
							if (downloadErrorHandler != null)
								downloadErrorHandler.BeginInvoke(DownloadError.FormatError, null, "DownloadLib: " + bufferSize.ToString()  + " is not a valid buffer size value. It must be an integer positive number.", "", null, null) ;
																		
							bufferSize = 0;
							execute_sessions = download_sessions;
						}

					}
					
					// A new controller is made on every Execute; the handlers below are attached
					// to it only when the core is connected.
					Sc							= new SessionController();

					if (core.IsConnected)
					{
						//Subscribe session controller events 
						Sc.OnSessionResult			+= new SessionController.OnSessionResultEventHandler(Sc_OnSessionResult) ;
						Sc.OnSessionError			+= new SessionController.OnSessionErrorEventHandler(Sc_OnSessionError) ;
					
						// The thread is started before Started is raised, and both are
						// asynchronous, so listeners may see SessionStarted before Started.
						ThreadStart thread			= new ThreadStart(ExecSessionThread) ;

						t							= new Thread(thread) ;
						t.Start() ;					
						Log.WriteMessage("Nit.Pelsario.DownloadLib", "Execute", "Download started");

						if (downloadStateHandler != null)
						{
							downloadStateHandler.BeginInvoke(DownloadState.Started, null, "Download Started.", null, null) ;
						}
					}
					else
					{
						if (downloadErrorHandler != null)
							downloadErrorHandler.BeginInvoke(DownloadError.CommunicationError, null, "DownloadLib: Error opening connection ", "", null, null) ;
					}
				}
			}
			catch (System.Exception e)
			{
				// Detaches the controller handlers so a half-set-up controller can no longer call
				// back into this object.
				Log.WriteMessage("Nit.Pelsario.DownloadLib", "Execute", "Download exception: " + e.Message);
				if (Sc != null)
				{
					Sc.OnSessionResult -= new SessionController.OnSessionResultEventHandler(Sc_OnSessionResult) ;
					Sc.OnSessionError -= new SessionController.OnSessionErrorEventHandler(Sc_OnSessionError) ;
				}

				if (downloadErrorHandler != null)
					downloadErrorHandler.BeginInvoke(DownloadError.DownloadError, null, "DownloadLib: Session creation error.", e.Message, null, null) ;
				
			}
		}

		[DispId(6)]
		public void Close()
		{
			// Handlers are removed first so no callback arrives while the thread is being torn
			// down.
			if (Sc != null)
			{
				Sc.OnSessionResult -= new SessionController.OnSessionResultEventHandler(Sc_OnSessionResult) ;
				Sc.OnSessionError -= new SessionController.OnSessionErrorEventHandler(Sc_OnSessionError) ;
			}

			if (t != null)
			{
				// Join waits for the abort handler in ExecSessionThread, which raises
				// DownloadError and then Completed. If the thread had already finished normally,
				// currentExecSession is 0 and no session is closed here.
				t.Abort();
				t.Join();
				if (currentExecSession > 0)
					Sc.Close(execute_sessions[currentExecSession - 1]);
				currentExecSession = 0;
			}

		}

		#region Private methods

		/// <summary>Thread that supervises the session execution</summary>
		[ComVisible(false)]
		private void ExecSessionThread()
		{
			try
			{
				// Polling interval in milliseconds for both wait loops.
				int delay  = 100;
				SessionHelper	Shl = new SessionHelper();

				// Example with three sessions where the second is void. The first pass starts #1.
				// Once the controller is idle, #1 is closed and #2 is found void; continue skips
				// the sleep. The next pass closes #2 and starts #3, after which the loop exits
				// because the count equals the length.
				while (currentExecSession < execute_sessions.Length)
				{
					if (!Sc.SessionInExecution)
					{
						if (currentExecSession > 0)
						{
							Sc.Close(execute_sessions[currentExecSession - 1]);
						}
						currentExecSession++;

						// A void session is skipped without Execute or a SessionStarted event, but
						// it is still passed to Close on the next pass.
						if (Shl.SessionIsVoid(execute_sessions[currentExecSession-1]))
						{
							continue;
						}
						else
						{
							Sc.Execute(execute_sessions[currentExecSession-1]);
							if (this.downloadStateHandler != null)
							{
								ExecSessionInfo	sessionInfo = new ExecSessionInfo() ;
								// Number is one-based, so the message reads for example "session 2
								// of 3".
								sessionInfo.Number			= currentExecSession;
								sessionInfo.Name			= execute_sessions[currentExecSession-1].Name;
								sessionInfo.TotalSessions	= execute_sessions.Length;
						
								downloadStateHandler.BeginInvoke(DownloadState.SessionStarted, 
												sessionInfo,
												"Session " + sessionInfo.Name + 
												" started ( session " +
												sessionInfo.Number + " of " + sessionInfo.TotalSessions + " )",
												null, null) ;
							}
						}
					}

					Thread.Sleep(delay);
				}

				// Waits for the last session to finish before unsubscribing, so its result or
				// error callback is still delivered.
				while (Sc.SessionInExecution)
				{
					Thread.Sleep(delay);
				}

				Sc.OnSessionResult -= new SessionController.OnSessionResultEventHandler(Sc_OnSessionResult) ;
				Sc.OnSessionError -= new SessionController.OnSessionErrorEventHandler(Sc_OnSessionError) ;
				//Close last session
				Sc.Close(execute_sessions[currentExecSession - 1]);
				// Resetting to 0 tells Close that no session is left open.
				currentExecSession = 0;
				Log.WriteMessage("Nit.Pelsario.DownloadLib", "ExecSessionThread", "Download completed");

				if (this.downloadStateHandler != null)
				{
					downloadStateHandler.BeginInvoke(DownloadState.Completed, null, "DownloadLib: Download completed. Sessions execute, result OK", null, null) ;
				}
						
			}
			catch (ThreadAbortException e)
			{
				if (downloadErrorHandler != null)
					downloadErrorHandler.BeginInvoke(DownloadError.DownloadError, null, "DownloadLib: Thread aborted. Download incomplete.", e.Message, null, null) ;
				if (downloadStateHandler != null)
					downloadStateHandler.BeginInvoke(DownloadState.Completed, null, "DownloadLib: Thread aborted. Download incomplete. Original error: " + e.Message, null, null) ;


			}
			catch (Exception e)
			{
				if (downloadErrorHandler != null)
					downloadErrorHandler.BeginInvoke(DownloadError.DownloadError, null, "DownloadLib: Thread exception. Download incomplete.", e.Message, null, null) ;

				if (downloadStateHandler != null)
					downloadStateHandler.BeginInvoke(DownloadState.Completed, null, "DownloadLib: Thread exception. Download incomplete. Original error: " + e.Message, null, null) ;

			}
		}

		/// <summary>
		/// Identifies the session by currentExecSession, not by sessionResult, and builds its
		/// message text from that index.
		/// </summary>
		[ComVisible(false)]
		private void Sc_OnSessionResult(Session sessionResult)
		{
			try
			{
				// Both outcomes raise SessionCompleted; only the log and message text tell an OK
				// result from a NACK.
				if (sessionResult.ExecuteOk)
				{
					Log.WriteMessage("Nit.Pelsario.DownloadLib", "Sc_OnSessionResult", "Session " + execute_sessions[currentExecSession-1].Name + " completed");
					if (downloadStateHandler != null)
					{
						ExecSessionInfo	sessionInfo = new ExecSessionInfo() ;
						sessionInfo.Number			= currentExecSession;
						sessionInfo.Name			= execute_sessions[currentExecSession-1].Name;
						sessionInfo.TotalSessions	= execute_sessions.Length;
						string	result				= "DownloadLib \nSessions Number: " + sessionInfo.Number +
														"\nSessions Name: " + sessionInfo.Name +
														"\nCompleted";

						downloadStateHandler.BeginInvoke(DownloadState.SessionCompleted, sessionInfo, result, null, null) ;
					}
				}
				else
				{
					Log.WriteMessage("Nit.Pelsario.DownloadLib", "Sc_OnSessionResult", "Session " + execute_sessions[currentExecSession-1].Name + " completed with NACK");
					if (downloadStateHandler != null)
					{
						ExecSessionInfo	sessionInfo = new ExecSessionInfo() ;
						sessionInfo.Number			= currentExecSession;
						sessionInfo.Name			= execute_sessions[currentExecSession-1].Name;
						sessionInfo.TotalSessions	= execute_sessions.Length;
						string	result				= "DownloadLib \nSessions Number: " + sessionInfo.Number +
							"\nSessions Name: " + sessionInfo.Name +
							"\nCompleted with NACK";

						downloadStateHandler.BeginInvoke(DownloadState.SessionCompleted, sessionInfo, result, null, null) ;
					}
				}
			}
			catch (Exception e)
			{
				if (downloadErrorHandler != null)
					downloadErrorHandler.BeginInvoke(DownloadError.DownloadError, null, "DownloadLib: download error", e.Message, null, null) ;
			}
		}

		/// <summary>
		/// Reports the controller error as SessionError together with the current session's
		/// details; error.ToString() appears in both the message and exMsg.
		/// </summary>
		[ComVisible(false)]
		private void Sc_OnSessionError(Core.Error error)
		{
			try
			{
				Log.WriteMessage("Nit.Pelsario.DownloadLib", "Sc_OnSessionError", "Error executing session " + execute_sessions[currentExecSession-1].Name + ": " + error.ToString());

				// Notifica l'errore comunicazione
				if (downloadErrorHandler != null)
				{
					ExecSessionInfo	sessionInfo = new ExecSessionInfo() ;
					sessionInfo.Number			= currentExecSession;
					sessionInfo.Name			= execute_sessions[currentExecSession-1].Name;
					sessionInfo.TotalSessions	= execute_sessions.Length;
					string	result				= "DownloadLib \nSessions Number: " + sessionInfo.Number +
						"\nSessions Name: " + sessionInfo.Name +
						"\nExecute Result: NOTOK" +
						"\nSession Error: " + error;

					downloadErrorHandler.BeginInvoke(DownloadError.SessionError, sessionInfo, result, error.ToString(), null, null) ;
				}
			}
			catch (Exception e)
			{
				if (downloadErrorHandler != null)
					downloadErrorHandler.BeginInvoke(DownloadError.DownloadError, null, "DownloadLib: download error", e.Message, null, null) ;
			}
		}

		#endregion
	}
}
