/*
 * Holds the editing options for tab pages. The defaults allow drag and drop, disallow renaming and
 * its shortcut, and require between 1 and int.MaxValue items per page. Assigning an instance to
 * Editing.TabPages turns tab management on.
 */
namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// definisco la logica 
    /// di editing delle tabPages di DynamicEditor
    /// </summary>
    class TabPagesEditing
    {
        internal bool AllowDragDrop { get; set; }
        internal bool AllowRename { get; set; }
        internal bool EnableRenameShortcut { get; set; }
        internal int MinItemsInPage { get; set; }
        internal int MaxItemsInPage { get; set; }

        internal TabPagesEditing()
        {
            AllowDragDrop = true;
            AllowRename = false;
            EnableRenameShortcut = false;
            MinItemsInPage = 1;
            MaxItemsInPage = int.MaxValue;
        }


    }
}
