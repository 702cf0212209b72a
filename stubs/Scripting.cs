// Stand-in for the Windows Script Runtime (Scripting.FileSystemObject): CreateObject finds it by
// its ProgId. Only the members the project calls are here, done with System.IO.
using System.IO;
using System.Runtime.InteropServices;

namespace Scripting
{
    [ComVisible(true), ProgId("Scripting.FileSystemObject")]
    public class FileSystemObject
    {
        public string GetAbsolutePathName(string Path) => System.IO.Path.GetFullPath(Path);
        public bool FolderExists(string FolderSpec) => Directory.Exists(FolderSpec);
    }
}
