using System;
using System.Runtime.InteropServices;
using Nit.Pelsario.Comm.Core;
using Nit.Pelsario.Comm.SessionManager;
using Nit.Pelsario.Comm.Command;
using Nit.Pelsario.Comm.CommandManager;

namespace Nit.Pelsario.UploadLib
{
    /// <summary>
    /// Interfaccia per i comandi
    /// </summary>
    [Guid("6A4B99D3-7983-4aae-83E7-7237D0BA05D8")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IUploadHelperEvents
    {
        /// <summary>
        /// Evento generato quando l'upload è terminato ( anche con errori )
        /// </summary>
        /// <param name="error">L'eventuale errore.</param>
        /// <param name="additional">Messaggio aggiuntivo.</param>
        /// <param name="responseSession">Eventuali risposte ricevute durante l'invio dei dati.</param>
        [DispId(1)]
        void OnUploadResult(Uploader.UploadError error, String additional, Session responseSession);
    }
}
