// Stand-in for DirectShow's DVD navigator (a COM object with IDvdControl2 and IDvdInfo2), as DvdControl uses it:
// SetDVDDirectory takes a VIDEO_TS folder (Windows path; backslashes work on any OS), GetDiscID returns a 64-bit ID
// computed from the folder's files (names, sizes and the .IFO files' first 64 KiB): the same for one folder and
// its copies, different for another. Its "interface pointers" are 32-bit handles into a table of live objects.
using System;
using System.Collections.Generic;
using System.IO;

internal sealed class DvdNavigator
{
	internal static readonly Guid Clsid = new Guid("9B8C4620-2C1A-11D0-8493-00A02438AD48");
	internal static readonly Guid IidDvdControl2 = new Guid("33BC7430-EEC0-11D2-8201-00A0C9D74842");
	internal static readonly Guid IidDvdInfo2 = new Guid("34151510-EEC0-11D2-8201-00A0C9D74842");
	static readonly Guid IidUnknown = new Guid("00000000-0000-0000-C000-000000000046");
	static readonly List<DvdNavigator> table = new List<DvdNavigator> { null }; // handle = index; 0 is no object

	int refs = 1;
	string root;

	internal static int Create()
	{
		lock (table) { table.Add(new DvdNavigator()); return table.Count - 1; }
	}

	internal static DvdNavigator Of(int handle)
	{
		lock (table) return table[handle];
	}

	// The object implements IUnknown, IDvdControl2 and IDvdInfo2, all behind its one handle.
	internal static int QueryInterface(int handle, Guid iid, out int itf)
	{
		itf = 0;
		if (iid != IidUnknown && iid != IidDvdControl2 && iid != IidDvdInfo2) return unchecked((int)0x80004002); // E_NOINTERFACE
		lock (table) table[handle].refs++;
		itf = handle;
		return 0;
	}

	internal static void Release(int handle)
	{
		lock (table) if (--table[handle].refs == 0) table[handle] = null;
	}

	internal int SetDVDDirectory(string path)
	{
		path = (path ?? "").Replace('\\', Path.DirectorySeparatorChar);
		if (!File.Exists(Path.Combine(path, "VIDEO_TS.IFO"))) return unchecked((int)0x80070057); // E_INVALIDARG: no DVD-Video volume
		root = path;
		return 0;
	}

	internal int GetDiscID(string path, out ulong id)
	{
		id = 0;
		string dir = path == null ? root : path.Replace('\\', Path.DirectorySeparatorChar);
		if (dir == null || !Directory.Exists(dir)) return unchecked((int)0x8000FFFF); // E_UNEXPECTED: no disc
		string[] files = Directory.GetFiles(dir);
		Array.Sort(files, StringComparer.OrdinalIgnoreCase);
		id = 14695981039346656037UL; // 64-bit FNV-1a
		foreach (string file in files)
		{
			var info = new FileInfo(file);
			foreach (char c in info.Name.ToUpperInvariant() + "|" + info.Length) id = (id ^ c) * 1099511628211UL;
			if (!info.Extension.Equals(".IFO", StringComparison.OrdinalIgnoreCase)) continue;
			byte[] head = new byte[Math.Min(info.Length, 65536)];
			using (var s = info.OpenRead()) s.Read(head, 0, head.Length);
			foreach (byte b in head) id = (id ^ b) * 1099511628211UL;
		}
		return 0;
	}
}
