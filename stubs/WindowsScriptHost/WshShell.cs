// Stand-in for Windows Script Host's "WScript.Shell" (Windows only), which VB's CreateObject finds by
// its ProgId here: a shortcut is a symbolic link.
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;

namespace WindowsScriptHost
{
    [ProgId("WScript.Shell")]
    public partial class WshShell
    {
        public WshShortcut CreateShortcut(string pathLink) => new WshShortcut(pathLink);
    }

    /// <summary>A shortcut: here a symbolic link, whose target is read with readlink.</summary>
    public partial class WshShortcut
    {
        [DllImport("libc", SetLastError = true)]
        static extern int readlink(string path, byte[] buf, int bufsize);

        public WshShortcut(string fullName) { FullName = fullName; }
        public string FullName { get; }
        /// <summary>The absolute target, or "" when the file is not a link.</summary>
        public string TargetPath
        {
            get
            {
                var buf = new byte[4096];
                var n = readlink(FullName, buf, buf.Length);
                if (n <= 0) return "";
                var target = Encoding.UTF8.GetString(buf, 0, n);
                return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(Path.GetFullPath(FullName)), target));
            }
        }
    }
}
