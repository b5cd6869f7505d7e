/*
 * Dispatch-only callback interface for Core events: data received and sent, errors, the end of
 * blocked-message sending, and progress through sending steps.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Core
{
    [Guid("3769316F-0C8A-44f1-B33B-8673FF3EF057"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface ICoreEvents
    {
        [DispId(1)]
        void OnDataReceived(object messageReceived);

        [DispId(2)]
        void OnDataSended(object messageSended);

        [DispId(3)]
        void OnError(Core.Error error);

        [DispId(4)]
        void OnBlockedMessagesEndSending(bool sending);

        /// <summary>
        /// Late-bound clients match callbacks by these DispId numbers, not by declaration order.
        /// </summary>
        [DispId(16)]
        void OnProgressStepsSending(int actualStep, int totalSteps);
    }
}
