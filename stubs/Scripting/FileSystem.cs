// Stand-in for the scripting runtime's file system objects (ProgId "Scripting.FileSystemObject"): files, folders, text streams.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;

namespace Scripting
{
    public enum IOMode
    {
        ForReading = 1,
        ForWriting = 2,
        ForAppending = 8,
    }

    public interface IFileSystem
    {
        bool FileExists(string FileSpec);
        bool FolderExists(string FolderSpec);
        Folder GetFolder(string FolderPath);
        string GetAbsolutePathName(string Path);
        string GetParentFolderName(string Path);
        string GetFileName(string Path);
        string GetBaseName(string Path);
        string GetDriveName(string Path);
        string GetExtensionName(string Path);
        void DeleteFile(string FileSpec, bool Force = false);
        void CopyFile(string Source, string Destination, bool OverWriteFiles = true);
        TextStream OpenTextFile(string FileName, IOMode IOMode = IOMode.ForReading, bool Create = false);
    }

    /// <summary>
    /// Files and folders of the local disk. Paths may use either '\' or '/' between their parts (the
    /// callers join paths with '\'); the names handed back use the system's separator.
    /// </summary>
    [ComVisible(true)]
    [ProgId("Scripting.FileSystemObject")]
    public class FileSystemObject : IFileSystem
    {
        internal static string Native(string path) =>
            string.IsNullOrEmpty(path) ? path ?? "" : path.Replace('\\', System.IO.Path.DirectorySeparatorChar).Replace('/', System.IO.Path.DirectorySeparatorChar);

        public bool FileExists(string FileSpec) => System.IO.File.Exists(Native(FileSpec));

        public bool FolderExists(string FolderSpec) => Directory.Exists(Native(FolderSpec));

        public Folder GetFolder(string FolderPath)
        {
            string path = Native(FolderPath);
            if (!Directory.Exists(path))
                throw new DirectoryNotFoundException("Path not found: " + FolderPath);
            return new Folder(System.IO.Path.GetFullPath(path));
        }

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

        public TextStream OpenTextFile(string FileName, IOMode IOMode = IOMode.ForReading, bool Create = false)
        {
            string path = Native(FileName);
            if (!System.IO.File.Exists(path) && !Create)
                throw new FileNotFoundException("File not found: " + FileName, FileName);
            switch (IOMode)
            {
                case IOMode.ForReading:
                    if (!System.IO.File.Exists(path))
                        System.IO.File.WriteAllText(path, "");
                    return new TextStream(new StreamReader(path));
                case IOMode.ForAppending:
                    return new TextStream(new StreamWriter(path, true));
                default:
                    return new TextStream(new StreamWriter(path, false));
            }
        }
    }

    public class Folder
    {
        internal Folder(string path)
        {
            Path = path;
        }

        public string Path { get; }

        public string Name => System.IO.Path.GetFileName(Path.TrimEnd(System.IO.Path.DirectorySeparatorChar));

        /// <summary>The files of the folder, by name.</summary>
        public Files Files => new Files(Directory.GetFiles(Path).OrderBy(f => f, StringComparer.Ordinal).Select(f => new File(f)));

        public Folders SubFolders => new Folders(Directory.GetDirectories(Path).OrderBy(f => f, StringComparer.Ordinal).Select(d => new Folder(d)));
    }

    public class File
    {
        internal File(string path)
        {
            Path = path;
        }

        public string Path { get; }

        public string Name => System.IO.Path.GetFileName(Path);
    }

    public class Files : IEnumerable
    {
        private readonly List<File> _files;

        internal Files(IEnumerable<File> files)
        {
            _files = files.ToList();
        }

        public int Count => _files.Count;

        public IEnumerator GetEnumerator() => _files.GetEnumerator();
    }

    public class Folders : IEnumerable
    {
        private readonly List<Folder> _folders;

        internal Folders(IEnumerable<Folder> folders)
        {
            _folders = folders.ToList();
        }

        public int Count => _folders.Count;

        public IEnumerator GetEnumerator() => _folders.GetEnumerator();
    }

    /// <summary>A text file opened for reading or for writing.</summary>
    public class TextStream
    {
        private readonly StreamReader _reader;
        private readonly StreamWriter _writer;

        internal TextStream(StreamReader reader)
        {
            _reader = reader;
        }

        internal TextStream(StreamWriter writer)
        {
            _writer = writer;
        }

        public bool AtEndOfStream => Reader.Peek() < 0;

        public string ReadLine() => Reader.ReadLine() ?? throw new EndOfStreamException("Input past end of file.");

        public void SkipLine() => ReadLine();

        public void WriteLine(string Text = "") => Writer.WriteLine(Text);

        public void Close()
        {
            _reader?.Dispose();
            _writer?.Dispose();
        }

        private StreamReader Reader => _reader ?? throw new IOException("The file is not open for reading.");

        private StreamWriter Writer => _writer ?? throw new IOException("The file is not open for writing.");
    }
}
