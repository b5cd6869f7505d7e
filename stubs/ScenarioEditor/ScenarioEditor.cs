// Stand-in for the COM interop assemblies OEditor40 and ODesigner40: the external scenario editors,
// Windows programs reached through COM, which are not rebuilt here. Only the members this program calls.
// The scenario file (FileToOpen) is plain XML, <scenarios><scenario name="..." .../></scenarios>: Show()
// saves an empty one where there is none (the user edits the scenarios in the real editor), MAKECSV
// writes one CSV line per scenario, its attribute values separated by ';'.
using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;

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

    public class EditClass : Edit
    {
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

        /// <summary>The modal editor, edited and closed by the user: the scenario file is saved, empty when new.</summary>
        public void Show()
        {
            if (File.Exists(FileToOpen))
                return;
            Directory.CreateDirectory(Path.GetDirectoryName(FileToOpen));
            new XElement("scenarios").Save(FileToOpen);
        }

        /// <summary>The CSV of the scenario file osj.</summary>
        public int MAKECSV(ref string osj, ref string csv)
        {
            if (!File.Exists(osj))
                return (int)MAKECVSERRORS.CollectionNotFound;

            string[] lines = XElement.Load(osj).Elements("scenario").Select(s => string.Join(";", s.Attributes().Select(a => a.Value))).ToArray();
            try
            {
                File.WriteAllLines(csv, lines);
            }
            catch (Exception)
            {
                return (int)MAKECVSERRORS.ErrorExportFile;
            }
            return (int)MAKECVSERRORS.NoError;
        }
    }
}

namespace ODesigner40
{
    public interface Edit : OEditor40.Edit
    {
    }

    public class EditClass : OEditor40.EditClass, Edit
    {
    }
}
