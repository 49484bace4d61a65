// Stand-in for the Windows Script Host shell (IWshRuntimeLibrary), which can't be had here: its
// shortcut object writes a shell link file (.lnk) in the documented binary layout, with the
// target, working folder, window style, description and icon. Written for the program's
// callers; not the vendor's code.
using System;
using System.IO;
using System.Text;

namespace IWshRuntimeLibrary
{
    public interface WshShell
    {
        object CreateShortcut(string PathLink);
    }

    public class WshShellClass : WshShell
    {
        /// <summary>A shortcut for the .lnk path; nothing is written until Save.</summary>
        public object CreateShortcut(string PathLink)
        {
            // Any path is turned into a .lnk shortcut without a check. The real CreateShortcut
            // fails on a path that does not end in .lnk or .url, and for .url it returns a URL
            // shortcut object instead.
            return new WshShortcut(PathLink);
        }
    }

    /// <summary>
    /// The real IWshShortcut also has Hotkey, RelativePath and Load, which this interface lacks.
    /// </summary>
    public interface IWshShortcut
    {
        string FullName { get; }
        string TargetPath { get; set; }
        string Arguments { get; set; }
        string WorkingDirectory { get; set; }
        int WindowStyle { get; set; }
        string Description { get; set; }
        string IconLocation { get; set; }
        void Save();
    }

    public class WshShortcut : IWshShortcut
    {
        private const int HasLinkInfo = 0x02, HasName = 0x04, HasWorkingDir = 0x10, HasArguments = 0x20, HasIconLocation = 0x40, IsUnicode = 0x80;
        private static readonly Guid ShellLinkClassId = new Guid("00021401-0000-0000-C000-000000000046");

        public WshShortcut(string fullName)
        {
            FullName = fullName;
            WindowStyle = 1;
        }

        public string FullName { get; private set; }
        public string TargetPath { get; set; }
        public string Arguments { get; set; }
        public string WorkingDirectory { get; set; }

        /// <summary>1 normal, 3 maximized, 7 minimized.</summary>
        public int WindowStyle { get; set; }

        public string Description { get; set; }

        /// <summary>"file,index" of the icon.</summary>
        public string IconLocation { get; set; }

        /// <summary>Writes the .lnk file, replacing any file of that name.</summary>
        public void Save()
        {
            string iconFile = null;
            int iconIndex = 0;
            if (!string.IsNullOrEmpty(IconLocation))
            {
                int comma = IconLocation.LastIndexOf(',');
                iconFile = comma > 0 ? IconLocation.Substring(0, comma) : IconLocation;
                if (comma > 0)
                {
                    int.TryParse(IconLocation.Substring(comma + 1), out iconIndex);
                }
            }
            int flags = HasLinkInfo | IsUnicode;
            if (!string.IsNullOrEmpty(Description)) flags |= HasName;
            if (!string.IsNullOrEmpty(WorkingDirectory)) flags |= HasWorkingDir;
            if (!string.IsNullOrEmpty(Arguments)) flags |= HasArguments;
            if (!string.IsNullOrEmpty(iconFile)) flags |= HasIconLocation;

            using (BinaryWriter w = new BinaryWriter(File.Create(FullName)))
            {
                long now = DateTime.Now.ToFileTime();
                w.Write(0x4C);
                w.Write(ShellLinkClassId.ToByteArray());
                w.Write(flags);
                w.Write(0x20);
                w.Write(now);
                w.Write(now);
                w.Write(now);
                w.Write(0);
                w.Write(iconIndex);
                w.Write(WindowStyle == 3 || WindowStyle == 7 ? WindowStyle : 1);
                w.Write((short)0);
                w.Write((short)0);
                w.Write(0);
                w.Write(0);
                WriteLinkInfo(w, TargetPath ?? string.Empty);
                if ((flags & HasName) != 0) WriteString(w, Description);
                if ((flags & HasWorkingDir) != 0) WriteString(w, WorkingDirectory);
                if ((flags & HasArguments) != 0) WriteString(w, Arguments);
                if ((flags & HasIconLocation) != 0) WriteString(w, iconFile);
                w.Write(0);
            }
        }

        /// <summary>The LinkInfo block: a fixed-disk volume and the target's local path.</summary>
        private static void WriteLinkInfo(BinaryWriter w, string target)
        {
            byte[] path = Encoding.Default.GetBytes(target + "\0");
            const int headerSize = 0x1C;
            const int volumeSize = 0x11;
            int size = headerSize + volumeSize + path.Length + 1;
            w.Write(size);
            w.Write(headerSize);
            w.Write(1);
            w.Write(headerSize);
            w.Write(headerSize + volumeSize);
            w.Write(0);
            w.Write(headerSize + volumeSize + path.Length);
            w.Write(volumeSize);
            w.Write(3);
            w.Write(0);
            w.Write(0x10);
            w.Write((byte)0);
            w.Write(path);
            w.Write((byte)0);
        }

        private static void WriteString(BinaryWriter w, string text)
        {
            w.Write((ushort)text.Length);
            w.Write(Encoding.Unicode.GetBytes(text));
        }
    }
}
