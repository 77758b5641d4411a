// Stand-in for the CBFS Filter kernel driver and its .NET API, which this machine does not have.
// It watches real file activity with Linux fanotify (run as root) and raises the callbacks that the
// engine handles, with the originating process, paths written with "\" separators as the Windows
// driver gives them. It is not the vendor's driver: only the members the engine calls are here.
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using Microsoft.Win32;

namespace CBFS_Filter
{
    public delegate void CBFSFltCreateFileCHandler(object sender, string fileName, ref uint desiredAccess,
        ref uint fileAttributes, ref ushort shareMode, ref uint createOptions, ref ushort createDisposition,
        ref bool virtualFile, ref bool processRequest);
    public delegate void CBFSFltRenameOrMoveFileCHandler(object sender, string fileName, string newFileName, ref bool processRequest);
    public delegate void CBFSFltCloseFileNHandler(object sender, string fileName);

    public class CBFSFilter
    {
        const string StateKey = @"SOFTWARE\IxlaLia\CBFSFilterStandIn";
        const uint FAN_CLOSE_WRITE = 0x8, FAN_CREATE = 0x100, FAN_RENAME = 0x10000000, FAN_ONDIR = 0x40000000;
        const uint FAN_REPORT_DFID_NAME = 0xC00, FAN_MARK_ADD = 1, FAN_MARK_FILESYSTEM = 0x100;
        const byte INFO_DFID_NAME = 2, INFO_OLD_DFID_NAME = 10, INFO_NEW_DFID_NAME = 12;

        public event CBFSFltCreateFileCHandler OnCreateFileC;
        public event CBFSFltCreateFileCHandler OnOpenFileC;
        public event CBFSFltRenameOrMoveFileCHandler OnRenameOrMoveFileC;
        public event CBFSFltCloseFileNHandler OnCloseFileN;

        readonly List<Regex> mRules = new List<Regex>();
        readonly List<string> mRoots = new List<string>();
        int mFanFd = -1, mRootFd = -1;
        Thread mReader;
        [ThreadStatic] static int tPid;
        [ThreadStatic] static string tImage;

        public static bool Install(string productGuid)
        {
            using (var key = Registry.LocalMachine.CreateSubKey(StateKey))
                key.SetValue("Driver", productGuid);
            return false; // no reboot needed here
        }

        public static int GetDriverStatus(string productGuid)
        {
            using (var key = Registry.LocalMachine.OpenSubKey(StateKey))
                return key != null && (string)key.GetValue("Driver", "") == productGuid ? 4 : 0; // Running : NotInstalled
        }

        public void AddFilterRule(string mask)
        {
            string m = mask.Replace('/', '\\');
            mRules.Add(new Regex("^" + Regex.Escape(m).Replace(@"\*", ".*").Replace(@"\?", ".") + "$", RegexOptions.IgnoreCase));
            int star = m.IndexOfAny(new[] { '*', '?' });
            string root = (star < 0 ? m : m.Substring(0, star)).Replace('\\', '/');
            mRoots.Add(root.StartsWith("/") ? root.Substring(0, root.LastIndexOf('/') + 1) : "/");
        }

        public bool Active { get { return mFanFd >= 0; } }

        public void AttachFilter(int timeout = 0)
        {
            using (var key = Registry.LocalMachine.OpenSubKey(StateKey))
                if (key == null || key.GetValue("Driver") == null)
                    throw new ECBFSFilterError("The filter driver is not installed");
            int fd = fanotify_init(FAN_REPORT_DFID_NAME, 0);
            if (fd < 0) throw new ECBFSFilterError("fanotify_init failed: " + Marshal.GetLastWin32Error());
            foreach (string root in mRoots.Count > 0 ? mRoots : new List<string> { "/" })
                if (fanotify_mark(fd, FAN_MARK_ADD | FAN_MARK_FILESYSTEM, FAN_CREATE | FAN_RENAME | FAN_CLOSE_WRITE | FAN_ONDIR, -100, root) < 0)
                    throw new ECBFSFilterError("fanotify_mark failed on " + root + ": " + Marshal.GetLastWin32Error());
            mRootFd = open("/", 0x10000, 0); // O_DIRECTORY: the mount that open_by_handle_at resolves handles on
            mFanFd = fd;
            mReader = new Thread(ReadLoop) { IsBackground = true, Name = "CBFSFilter reader" };
            mReader.Start();
        }

        public void DetachFilter()
        {
            int fd = mFanFd;
            mFanFd = -1;
            if (fd >= 0) close(fd);
            if (mRootFd >= 0) { close(mRootFd); mRootFd = -1; }
        }

        public void DetachFilterEx(bool force)
        {
            DetachFilter();
        }

        public bool GetOriginatorProcessId(ref int processId)
        {
            processId = tPid;
            return tPid != 0;
        }

        public bool GetOriginatorProcessName(ref string processName)
        {
            processName = tImage ?? "";
            return processName != "";
        }

        /// <summary>Runs one file event through the rules and callbacks, as the reader does for each kernel event.</summary>
        public void Dispatch(uint mask, int pid, string path, string newPath = null)
        {
            tPid = pid;
            tImage = ImageOf(pid);
            try
            {
                if ((mask & FAN_RENAME) != 0 && newPath != null)
                {
                    if (Matches(path) || Matches(newPath)) Renamed(path, newPath);
                    return;
                }
                if (!Matches(path)) return;
                if ((mask & FAN_CREATE) != 0) Created(path, (mask & FAN_ONDIR) != 0);
                if ((mask & FAN_CLOSE_WRITE) != 0 && OnCloseFileN != null && File.Exists(path)) OnCloseFileN(this, Win(path));
            }
            finally { tPid = 0; tImage = null; }
        }

        bool Matches(string path)
        {
            string p = Win(path);
            foreach (var r in mRules) if (r.IsMatch(p)) return true;
            return false;
        }

        static string Win(string path) { return path.Replace('/', '\\'); }

        static string ImageOf(int pid)
        {
            string exe = ReadLink("/proc/" + pid + "/exe");
            if (exe == "") return "";
            // A managed program runs inside the mono binary: its image is the assembly it was started with.
            if (Path.GetFileName(exe).StartsWith("mono"))
                try
                {
                    foreach (string arg in File.ReadAllText("/proc/" + pid + "/cmdline").Split('\0'))
                        if (arg.EndsWith(".exe", StringComparison.OrdinalIgnoreCase))
                            return Win(Path.GetFullPath(Path.Combine(CwdOf(pid), arg)));
                }
                catch { }
            return Win(exe);
        }

        static string CwdOf(int pid)
        {
            string cwd = ReadLink("/proc/" + pid + "/cwd");
            return cwd == "" ? "/" : cwd;
        }

        static string ReadLink(string link)
        {
            var buf = new byte[4096];
            int n = readlink(link, buf, buf.Length);
            return n > 0 ? Encoding.UTF8.GetString(buf, 0, n) : "";
        }

        void Created(string path, bool isDir)
        {
            if (OnCreateFileC == null && OnOpenFileC == null) return;
            // The driver asks before the entry exists: hide it while the callbacks decide.
            string hold = Path.Combine(Path.GetDirectoryName(path), ".cbfs-hold-" + Guid.NewGuid().ToString("N"));
            try { if (isDir) Directory.Move(path, hold); else File.Move(path, hold); }
            catch { return; }
            uint access = 0, attributes = isDir ? 0x10u : 0x80u, options = isDir ? 1u : 0u;
            ushort share = 0, disposition = 2;
            bool virtualFile = false, allow = true;
            OnCreateFileC?.Invoke(this, Win(path), ref access, ref attributes, ref share, ref options, ref disposition, ref virtualFile, ref allow);
            if (allow) OnOpenFileC?.Invoke(this, Win(path), ref access, ref attributes, ref share, ref options, ref disposition, ref virtualFile, ref allow);
            try
            {
                if (!allow) { if (isDir) Directory.Delete(hold, true); else File.Delete(hold); }
                else if (isDir) Directory.Move(hold, path);
                else File.Move(hold, path);
            }
            catch { }
        }

        void Renamed(string oldPath, string newPath)
        {
            if (OnRenameOrMoveFileC == null) return;
            bool allow = true;
            OnRenameOrMoveFileC(this, Win(oldPath), Win(newPath), ref allow);
            if (!allow)
                try { if (Directory.Exists(newPath)) Directory.Move(newPath, oldPath); else File.Move(newPath, oldPath); }
                catch { }
        }

        void ReadLoop()
        {
            var buf = new byte[65536];
            int self = System.Diagnostics.Process.GetCurrentProcess().Id;
            while (mFanFd >= 0)
            {
                int len = read(mFanFd, buf, buf.Length);
                if (len <= 0) { if (mFanFd < 0) break; Thread.Sleep(10); continue; }
                for (int off = 0; off + 24 <= len;)
                {
                    int eventLen = BitConverter.ToInt32(buf, off);
                    if (eventLen < 24) break;
                    ulong mask = BitConverter.ToUInt64(buf, off + 8);
                    int fd = BitConverter.ToInt32(buf, off + 16), pid = BitConverter.ToInt32(buf, off + 20);
                    if (fd >= 0) close(fd);
                    string path = null, oldPath = null, newPath = null;
                    for (int rec = off + BitConverter.ToUInt16(buf, off + 6); rec + 4 <= off + eventLen;)
                    {
                        byte type = buf[rec];
                        int recLen = BitConverter.ToUInt16(buf, rec + 2);
                        if (recLen < 4) break;
                        string p = null;
                        try { p = RecordPath(buf, rec, recLen); } catch { }
                        if (type == INFO_DFID_NAME) path = p;
                        else if (type == INFO_OLD_DFID_NAME) oldPath = p;
                        else if (type == INFO_NEW_DFID_NAME) newPath = p;
                        rec += recLen;
                    }
                    off += eventLen;
                    if (pid == self) continue;
                    try
                    {
                        if ((mask & FAN_RENAME) != 0 && oldPath != null && newPath != null) Dispatch(FAN_RENAME, pid, oldPath, newPath);
                        if (path != null && (mask & (FAN_CREATE | FAN_CLOSE_WRITE)) != 0)
                        {
                            // A merged create+close-write event is split in that order.
                            if ((mask & FAN_CREATE) != 0) Dispatch((uint)(mask & (FAN_CREATE | FAN_ONDIR)), pid, path);
                            if ((mask & FAN_CLOSE_WRITE) != 0) Dispatch(FAN_CLOSE_WRITE, pid, path);
                        }
                    }
                    catch { }
                }
            }
        }

        // An info record: header (4), fsid (8), file_handle (handle_bytes, handle_type, f_handle), then the name.
        string RecordPath(byte[] buf, int rec, int recLen)
        {
            int handleAt = rec + 12;
            int handleBytes = BitConverter.ToInt32(buf, handleAt);
            int nameAt = handleAt + 8 + handleBytes;
            int nameEnd = Array.IndexOf(buf, (byte)0, nameAt, rec + recLen - nameAt);
            string name = Encoding.UTF8.GetString(buf, nameAt, (nameEnd < 0 ? rec + recLen : nameEnd) - nameAt);
            var handle = new byte[8 + handleBytes];
            Buffer.BlockCopy(buf, handleAt, handle, 0, handle.Length);
            int dirFd = open_by_handle_at(mRootFd, handle, 0x200000);
            if (dirFd < 0) return null;
            try
            {
                string dir = ReadLink("/proc/self/fd/" + dirFd);
                if (dir == "") return null;
                return name == "" || name == "." ? dir : (dir.EndsWith("/") ? dir : dir + "/") + name;
            }
            finally { close(dirFd); }
        }

        [DllImport("libc", SetLastError = true)] static extern int fanotify_init(uint flags, uint eventFlags);
        [DllImport("libc", SetLastError = true)] static extern int fanotify_mark(int fd, uint flags, ulong mask, int dirFd, string path);
        [DllImport("libc", SetLastError = true)] static extern int open_by_handle_at(int mountFd, byte[] handle, int flags);
        [DllImport("libc", SetLastError = true)] static extern int open(string path, int flags, int mode);
        [DllImport("libc", SetLastError = true)] static extern int read(int fd, byte[] buf, int count);
        [DllImport("libc", SetLastError = true)] static extern int close(int fd);
        [DllImport("libc", SetLastError = true)] static extern int readlink(string path, byte[] buf, int size);
    }
}

namespace callback.CBFSFilter
{
    /// <summary>Stand-in for the CBFS process-protection API: it keeps the protected process ids and enforces nothing.</summary>
    public class Cbprocess
    {
        readonly List<int> mPids = new List<int>();
        public bool Active { get; private set; }
        public void AddFilteredProcessById(int processId) { lock (mPids) if (!mPids.Contains(processId)) mPids.Add(processId); }
        public void RemoveFilteredProcessById(int processId) { lock (mPids) { if (processId == -1) mPids.Clear(); else mPids.Remove(processId); } }
        public void StartFilter(int timeout = 0) { Active = true; }
        public void StopFilter() { Active = false; }
    }
}
