/*
 * Declares internal delegates for reporting log messages and exceptions to subscribers.
 */
using System;

namespace CalraVia.GalviVex
{
    internal delegate void LogExceptionRequiredEventHandler(object sender, String sourceDescription, Exception ex);
    internal delegate void LogRequiredEventHandler(object sender, String message);
}
