/*
 * Declares the dispatch-only COM event interface through which SessionController sends a finished
 * Session (DispId 1) or an Error (DispId 2) to client sinks.
 */
using System;
using System.Runtime.InteropServices;

using static Nit.Pelsario.Comm.Core.Core;

namespace Nit.Pelsario.Comm.SessionManager
{
    [Guid("3769316F-0C8A-44f1-B44B-8673FF3EF097")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface ISessionControllerEvents
    {
        [DispId(1)]
        void OnSessionResult(Session sessionResult);
        [DispId(2)]
        void OnSessionError(Error error);
    }
}
