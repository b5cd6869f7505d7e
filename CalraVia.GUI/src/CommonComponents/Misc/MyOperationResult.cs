using System;

namespace CalraVia.GUI.CommonComponents.Misc
{
    /// <summary>
    /// Outcome of a background operation run by a ProgressForm
    /// </summary>
    public class MyOperationResult
    {
        /// <summary>
        /// What the operation gave back
        /// </summary>
        public object Value { get; set; }

        /// <summary>
        /// The exception that stopped the operation, null when it ended
        /// </summary>
        public Exception Error { get; set; }
    }
}
