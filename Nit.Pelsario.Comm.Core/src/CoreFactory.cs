/*
 * Hands out one process-wide Core, built lazily on first request, to COM clients through
 * GetCoreObject and to .NET code through the static GetCore.
 */
using System;
using Nit.Pelsario.Comm.CommandManager;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Core
{
    [Guid("FC097EAD-A763-4840-9D52-2B343976E5F0"), ClassInterface(ClassInterfaceType.AutoDual)]
    public class CoreFactory
    {
        /// <summary>
        /// Static, so every factory instance returns the same Core.
        /// </summary>
        [ComVisible(false)]
        private static Core core = null;

        public CoreFactory()
        {
        }

        [DispId(1)]
        public Core GetCoreObject()
        {
            return GetCore();
        }

        [ComVisible(false)]
        public static Core GetCore()
        {
            if (core == null)
                core = new Core();
            return core;
        }
    }
}
