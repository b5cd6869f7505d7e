/*
 * Pairs a project name with a file path. IsConfigured checks File.Exists on each read, which
 * returns false rather than throwing for null, empty or inaccessible paths.
 */
using System.IO;

namespace CalraVia.GalviVex.Model
{
    class EditorScenarioInfo
    {
        internal string ProjectName { get; set; }

        internal string FileToOpen { get; set; }

        internal bool IsConfigured
        {
            get
            {
                return File.Exists(FileToOpen);
            }
        }

        internal EditorScenarioInfo(string pname, string ftoopen)
        {
            FileToOpen = ftoopen;
            ProjectName = pname;
        }
    }
}
