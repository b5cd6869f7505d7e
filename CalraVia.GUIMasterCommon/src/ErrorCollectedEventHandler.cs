using System;

namespace CalraVia.GUIMasterCommon
{   
    /// <summary>
    /// Event handler for error in GUIMaster extension modules
    /// </summary>
    public delegate void ErrorCollectedEventHandler(object sender, System.Exception exception);
}
