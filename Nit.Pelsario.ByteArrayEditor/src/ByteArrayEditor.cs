using System;
using System.ComponentModel.Design;

namespace Nit.Pelsario.ByteArrayEditor
{
    /// <summary>
    /// Edits a frame field (<c>byte[]</c>) in a PropertyGrid, one byte a row.
    /// </summary>
    public class ByteArrayEditor : ArrayEditor
    {
        public ByteArrayEditor() : base(typeof(byte[]))
        {
        }
    }
}
