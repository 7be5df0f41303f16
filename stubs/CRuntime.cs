// Stand-in for the C runtime calls that Module1 makes (fopen, fclose, fread, fwrite, fseek, ferror
// and free): the stdio calls work on real files through .NET's FileStream, with an int handle for
// the FILE pointer (0 for none); free releases memory from Marshal.AllocHGlobal.
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;

internal static unsafe class CRuntime
{
    private static readonly Dictionary<int, FileStream> files = new Dictionary<int, FileStream>();
    private static readonly HashSet<int> failed = new HashSet<int>();
    private static int lastHandle;

    private static FileStream Stream(int fp)
    {
        lock (files)
        {
            return files.TryGetValue(fp, out FileStream stream) ? stream : null;
        }
    }

    private static void Fail(int fp)
    {
        lock (files)
        {
            failed.Add(fp);
        }
    }

    /// <summary>
    /// Opens fname with a C access mode ("r", "w" or "a", with "+" and "b"); returns 0 on failure.
    /// </summary>
    internal static int fopen(char* fname, char* access)
    {
        string mode = new string(access);
        bool update = mode.Contains("+");
        FileMode fileMode;
        FileAccess fileAccess;
        switch (mode.Length > 0 ? mode[0] : ' ')
        {
            case 'r': fileMode = FileMode.Open; fileAccess = update ? FileAccess.ReadWrite : FileAccess.Read; break;
            case 'w': fileMode = FileMode.Create; fileAccess = update ? FileAccess.ReadWrite : FileAccess.Write; break;
            case 'a': fileMode = FileMode.OpenOrCreate; fileAccess = update ? FileAccess.ReadWrite : FileAccess.Write; break;
            default: return 0;
        }
        FileStream stream;
        try
        {
            stream = new FileStream(new string(fname), fileMode, fileAccess);
        }
        catch (Exception)
        {
            return 0;
        }
        if (mode[0] == 'a')
        {
            stream.Seek(0, SeekOrigin.End);
        }
        lock (files)
        {
            files[++lastHandle] = stream;
            return lastHandle;
        }
    }

    /// <summary>
    /// Returns 0, or -1 when fp is not an open file.
    /// </summary>
    internal static int fclose(int fp)
    {
        FileStream stream;
        lock (files)
        {
            if (!files.TryGetValue(fp, out stream))
            {
                return -1;
            }
            files.Remove(fp);
            failed.Remove(fp);
        }
        try
        {
            stream.Dispose();
            return 0;
        }
        catch (IOException)
        {
            return -1;
        }
    }

    /// <summary>
    /// Reads up to n items of size bytes; returns the count of whole items read.
    /// </summary>
    internal static uint fread(void* buffer, uint size, uint n, int fp)
    {
        FileStream stream = Stream(fp);
        var bytes = new byte[size * n];
        int total = 0;
        try
        {
            int count;
            while (total < bytes.Length && (count = stream.Read(bytes, total, bytes.Length - total)) > 0)
            {
                total += count;
            }
        }
        catch (Exception)
        {
            Fail(fp);
        }
        Marshal.Copy(bytes, 0, (IntPtr)buffer, total);
        return size == 0 ? 0 : (uint)total / size;
    }

    /// <summary>
    /// Writes n items of size bytes; returns n, or 0 on failure.
    /// </summary>
    internal static uint fwrite(void* buffer, uint size, uint n, int fp)
    {
        var bytes = new byte[size * n];
        Marshal.Copy((IntPtr)buffer, bytes, 0, bytes.Length);
        try
        {
            Stream(fp).Write(bytes, 0, bytes.Length);
            return n;
        }
        catch (Exception)
        {
            Fail(fp);
            return 0;
        }
    }

    /// <summary>
    /// origin 0, 1 or 2 for the start, the current position or the end; returns 0 or -1.
    /// </summary>
    internal static int fseek(int fp, int offset, int origin)
    {
        try
        {
            Stream(fp).Seek(offset, (SeekOrigin)origin);
            return 0;
        }
        catch (Exception)
        {
            return -1;
        }
    }

    /// <summary>
    /// Nonzero when a read or write on fp failed, or fp is not an open file.
    /// </summary>
    internal static int ferror(int fp)
    {
        lock (files)
        {
            return failed.Contains(fp) || !files.ContainsKey(fp) ? 1 : 0;
        }
    }

    internal static void free(void* p)
    {
        Marshal.FreeHGlobal((IntPtr)p);
    }
}
