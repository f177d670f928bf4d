// Stand-in for Windows' regsvr32, which this machine lacks; not part of the kit. stubs/start.sh and
// test.sh install it as /Windows/system32/regsvr32.exe, where Mono looks for
// c:\Windows\system32\regsvr32.exe. regsvr32 [/u] [/s] [/c] <file> registers the file by recording
// its full path in regsvr32.registry beside this program, or with /u removes it; it says what it did
// unless /s is given, and fails with a message and exit code 3 when the file does not exist or is
// not a DLL (does not start with MZ).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

static class Regsvr32
{
	static int Main(string[] args)
	{
		bool unregister = args.Any(a => a.ToLowerInvariant() == "/u");
		bool silent = args.Any(a => a.ToLowerInvariant() == "/s");
		string file = args.LastOrDefault(a => !a.StartsWith("/"));
		if (file == null || !File.Exists(file) || !IsDll(file))
		{
			Console.Error.WriteLine("regsvr32: " + file + " could not be loaded.");
			return 3;
		}
		string path = Path.GetFullPath(file);
		// Started by its Windows path, it is reported behind the working folder
		// ("/run/c:\Windows\system32\regsvr32.exe"); MONO_IOMAP found it with the drive dropped and
		// the backslashes turned, so that is where it lies.
		string me = typeof(Regsvr32).Assembly.Location;
		int drive = me.IndexOf(":\\", StringComparison.Ordinal);
		if (drive > 0) me = me.Substring(drive + 1).Replace('\\', '/');
		string home = Path.GetDirectoryName(me);
		string registry = Path.Combine(home, "regsvr32.registry");
		var entries = new List<string>(File.Exists(registry) ? File.ReadAllLines(registry) : new string[0]);
		entries.Remove(path);
		if (!unregister) entries.Add(path);
		File.WriteAllLines(registry, entries);
		if (!silent) Console.WriteLine((unregister ? "Unregistered " : "Registered ") + path);
		return 0;
	}

	// Read by its literal name, which MONO_IOMAP would turn where it holds a backslash (X64\...).
	static bool IsDll(string file)
	{
		var head = new byte[2];
		using (var stream = new Mono.Unix.UnixFileInfo(file).OpenRead()) stream.Read(head, 0, 2);
		return head[0] == 'M' && head[1] == 'Z';
	}
}
