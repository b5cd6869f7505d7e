using System;

namespace CalraVia.GUIMasterCommon
{
    /// <summary>
    /// Stato di salvataggio di un progetto
    /// </summary>
    [Flags]
    public enum ProjectStatus
    {
        Undefined = 0x00,
        NotSaved = 0x01,
        Saved = 0x2,
        Modified = 0x04,

        // Names used by the GUIMaster status bar
        NotDefined = Undefined,
        undefined = Undefined,
        notSaved = NotSaved,
        saved = Saved,
        saved_modified = Saved | Modified
    }
}
