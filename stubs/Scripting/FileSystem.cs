// Stand-in for the scripting runtime's file system objects (ProgId "Scripting.FileSystemObject"): files, folders, text streams.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;

namespace Scripting
{
    public enum IOMode
    {
        ForReading = 1,
    }

    /// <summary>
    /// Files and folders of the local disk. Paths may use either '\' or '/' between their parts (the
    /// callers join paths with '\'); the names handed back use the system's separator.
    /// </summary>
    [ProgId("Scripting.FileSystemObject")]
    public class FileSystemObject
    {
        private static string Native(string path) =>
            string.IsNullOrEmpty(path) ? path ?? "" : path.Replace('\\', System.IO.Path.DirectorySeparatorChar).Replace('/', System.IO.Path.DirectorySeparatorChar);

        public bool FileExists(string FileSpec) => System.IO.File.Exists(Native(FileSpec));

        public bool FolderExists(string FolderSpec) => Directory.Exists(Native(FolderSpec));

        public Folder GetFolder(string FolderPath) => new Folder(System.IO.Path.GetFullPath(Native(FolderPath)));

        public string GetAbsolutePathName(string Path) => System.IO.Path.GetFullPath(string.IsNullOrEmpty(Path) ? "." : Native(Path));

        public string GetParentFolderName(string Path)
        {
            string path = Native(Path).TrimEnd(System.IO.Path.DirectorySeparatorChar);
            return path.Length == 0 ? "" : System.IO.Path.GetDirectoryName(path) ?? "";
        }

        public string GetFileName(string Path) => System.IO.Path.GetFileName(Native(Path).TrimEnd(System.IO.Path.DirectorySeparatorChar));

        public string GetBaseName(string Path) => System.IO.Path.GetFileNameWithoutExtension(GetFileName(Path));

        /// <summary>The drive letter and colon ("C:") of a path that has one, else "".</summary>
        public string GetDriveName(string Path) =>
            Path != null && Path.Length >= 2 && Path[1] == ':' && char.IsLetter(Path[0]) ? Path.Substring(0, 2) : "";

        public string GetExtensionName(string Path) => System.IO.Path.GetExtension(GetFileName(Path)).TrimStart('.');

        /// <summary>Without Force a read-only file is not deleted (an error).</summary>
        public void DeleteFile(string FileSpec, bool Force = false)
        {
            string path = Native(FileSpec);
            if (!System.IO.File.Exists(path))
                throw new FileNotFoundException("File not found: " + FileSpec, FileSpec);
            var info = new FileInfo(path);
            if (info.IsReadOnly)
            {
                if (!Force)
                    throw new UnauthorizedAccessException("Permission denied: " + FileSpec);
                info.IsReadOnly = false;
            }
            info.Delete();
        }

        public void CopyFile(string Source, string Destination, bool OverWriteFiles = true) =>
            System.IO.File.Copy(Native(Source), Native(Destination), OverWriteFiles);

        /// <summary>Opens an existing file for reading (the callers neither write nor create).</summary>
        public TextStream OpenTextFile(string FileName, IOMode IOMode = IOMode.ForReading, bool Create = false) =>
            new TextStream(new StreamReader(Native(FileName)));
    }

    public class Folder
    {
        internal Folder(string path)
        {
            Path = path;
        }

        public string Path { get; }

        /// <summary>The files of the folder, by name.</summary>
        public List<File> Files => Directory.GetFiles(Path).OrderBy(f => f, StringComparer.Ordinal).Select(f => new File(f)).ToList();

        public List<Folder> SubFolders => Directory.GetDirectories(Path).OrderBy(f => f, StringComparer.Ordinal).Select(d => new Folder(d)).ToList();
    }

    public class File
    {
        internal File(string path)
        {
            Name = System.IO.Path.GetFileName(path);
        }

        public string Name { get; }
    }

    /// <summary>A text file opened for reading.</summary>
    public class TextStream
    {
        private readonly StreamReader _reader;

        internal TextStream(StreamReader reader)
        {
            _reader = reader;
        }

        public bool AtEndOfStream => _reader.Peek() < 0;

        public string ReadLine() => _reader.ReadLine() ?? throw new EndOfStreamException("Input past end of file.");

        public void SkipLine() => ReadLine();
    }
}
