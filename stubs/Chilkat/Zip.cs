// Stand-in for Chilkat.Zip and Chilkat.ZipEntry (ChilkatDotNet4.dll): zip archives on disk and in
// memory, with WinZip AES or classic passwords. SharpZipLib reads and writes the archives.
// Like the library, every call leaves a report in LastErrorText that ends in "Success." or
// "Failed.", and a wrong password is reported as "Invalid password.": the callers read those words.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using ICSharpCode.SharpZipLib.Zip;

namespace Chilkat
{
    public class Zip : IDisposable
    {
        private readonly List<ZipEntry> _entries = new List<ZipEntry>();
        private ZipFile _source;
        private string _password;
        private string _fileName;   // where WriteZipAndClose writes

        /// <summary>
        /// TempDir is kept in this stub but never read. WriteZip puts its temporary file beside the
        /// target archive instead. Chilkat uses TempDir for the temporary files it makes while
        /// writing a zip.
        /// </summary>
        public string TempDir { get; set; }
        public string Comment { get; set; } = "";
        /// <summary>0 none, 4 WinZip AES, 5 classic (PKZip) encryption: what the opened archive uses, or what the next write uses.</summary>
        public int Encryption { get; set; }
        public int EncryptKeyLength { get; set; } = 128;
        public string LastErrorText { get; internal set; } = "";
        public int NumEntries => _entries.Count;

        // Any code, the placeholders included, unlocks the component.
        public bool UnlockComponent(string unlockCode) => Report("UnlockComponent", true, null);

        public void SetPassword(string password) => _password = string.IsNullOrEmpty(password) ? null : password;

        public bool NewZip(string zipPath)
        {
            CloseZip();
            _fileName = zipPath;
            return Report("NewZip", true, null);
        }

        public bool OpenZip(string zipPath)
        {
            try
            {
                byte[] data = File.ReadAllBytes(zipPath);
                bool ok = Open(data, "OpenZip");
                if (ok) _fileName = zipPath;
                return ok;
            }
            catch (Exception ex) { return Report("OpenZip", false, ex.Message); }
        }

        public bool OpenFromMemory(byte[] data) => Open(data, "OpenFromMemory");

        private bool Open(byte[] data, string method)
        {
            CloseZip();
            try
            {
                _source = new ZipFile(new MemoryStream(data));
                Comment = _source.ZipFileComment ?? "";
                Encryption = 0;
                foreach (ICSharpCode.SharpZipLib.Zip.ZipEntry e in _source)
                {
                    _entries.Add(new ZipEntry(this, e.Name, e.IsDirectory, e));
                    if (e.IsCrypted && Encryption == 0) Encryption = e.AESKeySize > 0 ? 4 : 5;
                    if (e.AESKeySize > 0) EncryptKeyLength = e.AESKeySize;
                }
                return Report(method, true, null);
            }
            catch (Exception ex)
            {
                CloseZip();
                return Report(method, false, ex.Message);
            }
        }

        /// <summary>
        /// This stub's AppendData returns nothing. Chilkat's AppendData returns the ZipEntry it
        /// adds, so a caller here has to find the new entry some other way, such as by its index or
        /// by FirstMatchingEntry.
        /// </summary>
        public void AppendData(string fileName, byte[] data)
        {
            _entries.Add(new ZipEntry(this, fileName, false, (byte[])data.Clone()));
            Report("AppendData", true, null);
        }

        /// <summary>Adds a file, or a directory with all it holds; saveExtraPath keeps the path as given.</summary>
        public bool AppendOneFileOrDir(string fileOrDirPath, bool saveExtraPath)
        {
            string path = fileOrDirPath.TrimEnd('\\', '/');
            string name = saveExtraPath ? EntryName(path) : Path.GetFileName(path.Replace('\\', Path.DirectorySeparatorChar));
            if (File.Exists(path))
                _entries.Add(new ZipEntry(this, name, false, path));
            else if (Directory.Exists(path))
                AppendDirectory(path, name, true, false, true, true);
            else
                return Report("AppendOneFileOrDir", false, "File or directory not found: " + fileOrDirPath);
            return Report("AppendOneFileOrDir", true, null);
        }

        /// <summary>Adds the files that match a pattern such as C:\dir\*.qdv, names relative to that directory.</summary>
        public bool AppendFilesEx(string filePattern, bool recurse, bool saveExtraPath, bool archiveOnly, bool includeHidden, bool includeSystem)
        {
            string pattern = filePattern.Replace('\\', Path.DirectorySeparatorChar);
            string dir = Path.GetDirectoryName(pattern);
            if (string.IsNullOrEmpty(dir)) dir = ".";
            string mask = Path.GetFileName(pattern);
            if (!Directory.Exists(dir))
                return Report("AppendFilesEx", false, "Directory not found: " + dir);
            int before = _entries.Count;
            foreach (string file in Directory.GetFiles(dir, mask, recurse ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly))
            {
                if (!Wanted(file, archiveOnly, includeHidden, includeSystem)) continue;
                string name = saveExtraPath ? EntryName(file) : EntryName(file.Substring(dir.Length).TrimStart(Path.DirectorySeparatorChar));
                _entries.Add(new ZipEntry(this, name, false, file));
            }
            return Report("AppendFilesEx", true, (_entries.Count - before) + " file(s) added");
        }

        private void AppendDirectory(string dir, string name, bool recurse, bool archiveOnly, bool includeHidden, bool includeSystem)
        {
            _entries.Add(new ZipEntry(this, name + "/", true, (byte[])null));
            foreach (string file in Directory.GetFiles(dir))
                if (Wanted(file, archiveOnly, includeHidden, includeSystem))
                    _entries.Add(new ZipEntry(this, name + "/" + Path.GetFileName(file), false, file));
            if (recurse)
                foreach (string sub in Directory.GetDirectories(dir))
                    AppendDirectory(sub, name + "/" + Path.GetFileName(sub), true, archiveOnly, includeHidden, includeSystem);
        }

        private static bool Wanted(string file, bool archiveOnly, bool includeHidden, bool includeSystem)
        {
            FileAttributes a = File.GetAttributes(file);
            if (!includeHidden && (a & FileAttributes.Hidden) != 0) return false;
            if (!includeSystem && (a & FileAttributes.System) != 0) return false;
            // Only Windows keeps an archive bit; elsewhere every file counts as changed.
            if (archiveOnly && Path.DirectorySeparatorChar == '\\' && (a & FileAttributes.Archive) == 0) return false;
            return true;
        }

        private static string EntryName(string path) => path.Replace('\\', '/').TrimStart('/');

        public ZipEntry FirstEntry => _entries.Count > 0 ? _entries[0] : null;

        public ZipEntry GetEntryByIndex(int index) => index >= 0 && index < _entries.Count ? _entries[index] : null;

        /// <summary>The first entry whose full name matches the pattern; '*' stands for any characters.</summary>
        public ZipEntry FirstMatchingEntry(string pattern)
        {
            var re = new Regex("^" + Regex.Escape(pattern).Replace(@"\*", ".*").Replace(@"\?", ".") + "$", RegexOptions.IgnoreCase);
            foreach (ZipEntry e in _entries)
                if (re.IsMatch(e.FileName)) return e;
            return null;
        }

        public byte[] WriteToMemory()
        {
            try
            {
                var ms = new MemoryStream();
                Write(ms);
                return Report("WriteToMemory", true, null) ? ms.ToArray() : null;
            }
            catch (Exception ex) { Report("WriteToMemory", false, Describe(ex)); return null; }
        }

        private bool WriteZip()
        {
            try
            {
                string tmp = _fileName + ".tmp" + Guid.NewGuid().ToString("N");
                using (var fs = File.Create(tmp)) Write(fs);
                // The source archive is in memory, so the file it came from can be overwritten.
                if (File.Exists(_fileName)) File.Delete(_fileName);
                File.Move(tmp, _fileName);
                return Report("WriteZip", true, null);
            }
            catch (Exception ex) { return Report("WriteZip", false, Describe(ex)); }
        }

        public bool WriteZipAndClose()
        {
            bool ok = WriteZip();
            CloseZip();
            return ok;
        }

        private void Write(Stream output)
        {
            using (var zos = new ZipOutputStream(output) { IsStreamOwner = false })
            {
                zos.SetLevel(6);
                bool encrypt = Encryption != 0 && _password != null;
                if (encrypt) zos.Password = _password;
                if (!string.IsNullOrEmpty(Comment)) zos.SetComment(Comment);
                foreach (ZipEntry e in _entries)
                {
                    var ze = new ICSharpCode.SharpZipLib.Zip.ZipEntry(e.FileName) { DateTime = e.LastModified };
                    if (encrypt && !e.IsDirectory && Encryption == 4) ze.AESKeySize = EncryptKeyLength >= 256 ? 256 : EncryptKeyLength >= 192 ? 192 : 128;
                    zos.PutNextEntry(ze);
                    if (!e.IsDirectory)
                    {
                        byte[] data = e.ReadData();
                        zos.Write(data, 0, data.Length);
                    }
                    zos.CloseEntry();
                }
                zos.Finish();
            }
        }

        internal byte[] ReadSourceEntry(ICSharpCode.SharpZipLib.Zip.ZipEntry entry)
        {
            _source.Password = _password;
            using (Stream s = _source.GetInputStream(entry))
            using (var ms = new MemoryStream())
            {
                s.CopyTo(ms);
                return ms.ToArray();
            }
        }

        /// <summary>
        /// The stub sees a wrong password only through the exception's message. Any message that
        /// contains "password", in any case, becomes "Invalid password. (message)". Every other
        /// failure keeps its message as it is. Chilkat's own LastErrorText is a fuller log of the
        /// call.
        /// </summary>
        internal static string Describe(Exception ex)
        {
            string m = ex.Message ?? "";
            return m.IndexOf("password", StringComparison.OrdinalIgnoreCase) >= 0 ? "Invalid password. (" + m + ")" : m;
        }

        internal bool Report(string method, bool success, string detail)
        {
            var sb = new StringBuilder();
            sb.Append(method).Append(":\r\n");
            if (!string.IsNullOrEmpty(detail)) sb.Append("  ").Append(detail).Append("\r\n");
            sb.Append(success ? "Success.\r\n" : "Failed.\r\n");
            LastErrorText = sb.ToString();
            return success;
        }

        public void CloseZip()
        {
            _entries.Clear();
            _source?.Close();
            _source = null;
            Comment = "";
        }

        public void Dispose() => CloseZip();
    }

    public class ZipEntry
    {
        private readonly Zip _zip;
        private readonly byte[] _data;
        private readonly string _diskFile;
        private readonly ICSharpCode.SharpZipLib.Zip.ZipEntry _sourceEntry;

        private ZipEntry(Zip zip, string fileName, bool isDirectory)
        {
            _zip = zip;
            FileName = fileName;
            IsDirectory = isDirectory;
        }

        internal ZipEntry(Zip zip, string fileName, bool isDirectory, byte[] data) : this(zip, fileName, isDirectory)
        {
            _data = data;
            LastModified = DateTime.Now;
        }

        internal ZipEntry(Zip zip, string fileName, bool isDirectory, string diskFile) : this(zip, fileName, isDirectory)
        {
            _diskFile = diskFile;
            LastModified = File.GetLastWriteTime(diskFile);
        }

        internal ZipEntry(Zip zip, string fileName, bool isDirectory, ICSharpCode.SharpZipLib.Zip.ZipEntry sourceEntry) : this(zip, fileName, isDirectory)
        {
            _sourceEntry = sourceEntry;
            LastModified = sourceEntry.DateTime;
        }

        /// <summary>The name inside the archive, with '/' between folders; setting it renames the entry.</summary>
        public string FileName { get; set; }
        public bool IsDirectory { get; }
        public DateTime LastModified { get; }

        internal byte[] ReadData()
        {
            if (_data != null) return _data;
            if (_diskFile != null) return File.ReadAllBytes(_diskFile);
            if (_sourceEntry != null) return _zip.ReadSourceEntry(_sourceEntry);
            return new byte[0];
        }

        /// <summary>The entry's content, uncompressed (and decrypted with the zip's password); Nothing when it can't be read.</summary>
        public byte[] Inflate()
        {
            try
            {
                byte[] data = ReadData();
                _zip.Report("Inflate", true, null);
                return data;
            }
            catch (Exception ex)
            {
                _zip.Report("Inflate", false, Zip.Describe(ex));
                return null;
            }
        }

        /// <summary>Writes the entry into a directory, keeping the folders of its name.</summary>
        public bool Extract(string dirPath)
        {
            try
            {
                string relative = FileName.Replace('/', Path.DirectorySeparatorChar).TrimStart(Path.DirectorySeparatorChar);
                string dir = string.IsNullOrEmpty(dirPath) ? "." : dirPath.TrimEnd('\\', '/');
                string target = dir + Path.DirectorySeparatorChar + relative;
                if (IsDirectory)
                {
                    Directory.CreateDirectory(target);
                    return _zip.Report("Extract", true, target);
                }
                byte[] data = ReadData();
                string parent = Path.GetDirectoryName(target);
                if (!string.IsNullOrEmpty(parent)) Directory.CreateDirectory(parent);
                File.WriteAllBytes(target, data);
                File.SetLastWriteTime(target, LastModified);
                return _zip.Report("Extract", true, target);
            }
            catch (Exception ex) { return _zip.Report("Extract", false, Zip.Describe(ex)); }
        }
    }
}
