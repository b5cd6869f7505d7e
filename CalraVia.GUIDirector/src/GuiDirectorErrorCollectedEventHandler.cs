using System;

namespace CalraVia.GUIDirector
{
    /// <summary>
    /// Handler to notify that, based on an exception, something didn't work as intended in a method of the GUIDirector.
    /// </summary>
    /// <param name="sender">the object who raised the event</param>
    /// <param name="exception">The exception that requested the view of an error message</param>
    /// <param name="exit">If true, GUIDirector considers the error fatal and closes the GUI</param>
    internal delegate void GuiDirectorErrorCollectedEventHandler(object sender, Exception exception, bool exit);
}
