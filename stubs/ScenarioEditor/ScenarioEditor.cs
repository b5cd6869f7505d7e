// Stand-in for the COM interop assemblies OEditor40 and ODesigner40: the external scenario editors,
// Windows programs reached through COM. They are not available here: creating an editor throws
// NotSupportedException saying so. Only the members this program calls are declared.
using System;

namespace OEditor40
{
    public interface Edit
    {
        string FileToOpen { get; set; }
        string ParentEXEname { get; set; }
        bool TEXTID { get; set; }
        string ParentLang { get; set; }
        bool Modal { get; set; }
        string ProjectName { get; set; }
        int GotoBusIN { get; set; }
        string MHZProjectFile { get; set; }
        int KOGateway { get; set; }
        int SysAddressGateway { get; set; }
        bool EnabledBabelfish { get; set; }
        void Reset();
        void Show();
        int MAKECSV(ref string osj, ref string csv);
    }

    public enum MAKECVSERRORS
    {
        NoError = 0,
        CollectionNotFound = 1,
        CollectionIncomplete = 2,
        CollectionIncomplete_1 = 3,
        ErrorExportFile = 4
    }

    public class EditClass : EditorNotAvailable, Edit
    {
        public EditClass() : base("OEditor40") { }
    }

    /// <summary>Members of an editor that cannot be created: the constructor throws.</summary>
    public abstract class EditorNotAvailable
    {
        protected EditorNotAvailable(string name)
        {
            throw new NotSupportedException(string.Format("The scenario editor {0} is a Windows program and is not available here.", name));
        }

        public string FileToOpen { get; set; }
        public string ParentEXEname { get; set; }
        public bool TEXTID { get; set; }
        public string ParentLang { get; set; }
        public bool Modal { get; set; }
        public string ProjectName { get; set; }
        public int GotoBusIN { get; set; }
        public string MHZProjectFile { get; set; }
        public int KOGateway { get; set; }
        public int SysAddressGateway { get; set; }
        public bool EnabledBabelfish { get; set; }
        public void Reset() { }
        public void Show() { }
        public int MAKECSV(ref string osj, ref string csv) { return -1; }
    }
}

namespace ODesigner40
{
    public interface Edit : OEditor40.Edit
    {
    }

    public class EditClass : OEditor40.EditorNotAvailable, Edit
    {
        public EditClass() : base("ODesigner40") { }
    }
}
