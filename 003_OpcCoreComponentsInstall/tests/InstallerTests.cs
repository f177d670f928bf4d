using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

/// <summary>
/// The installer run as a user runs it: with mono and MONO_IOMAP=all (test.sh sets it), from a
/// folder of files named like the proxies, against the stand-in regsvr32 that test.sh installs at
/// /Windows/system32.
/// </summary>
public sealed class InstallerTests : IDisposable
{
	static readonly string[] Proxies = { "opccomn_ps.dll", "opcproxy.dll", "opc_aeps.dll", "opchda_ps.dll", "opcsec_ps.dll", "opcbc_ps.dll", "opcCmdPs.dll", "opcDxPs.dll" };
	static readonly string[] All = Proxies.Concat(Proxies.Select(p => @"X64\" + p)).ToArray();
	const string Registry = "/Windows/system32/regsvr32.registry";
	readonly string folder = Path.Combine(Path.GetTempPath(), "proxies-" + Guid.NewGuid().ToString("N"));

	public InstallerTests()
	{
		Directory.CreateDirectory(folder);
		Shell("touch " + string.Join(" ", All.Select(p => "'" + p + "'")));
		File.Delete(Registry);
	}

	/// <summary>A command in the proxies' folder; MONO_IOMAP would turn the backslash of X64\ in this process.</summary>
	void Shell(string command)
	{
		using (Process p = Process.Start(new ProcessStartInfo("bash", "-c \"" + command + "\"") { UseShellExecute = false, WorkingDirectory = folder }))
			p.WaitForExit();
	}

	public void Dispose() => Directory.Delete(folder, true);

	Process Start(string arguments)
	{
		string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OpcCoreComponentsInstall.exe");
		return Process.Start(new ProcessStartInfo("mono", "'" + exe + "' " + arguments)
			{ UseShellExecute = false, WorkingDirectory = folder, RedirectStandardInput = true, RedirectStandardOutput = true });
	}

	/// <summary>Runs the installer to its end; the regsvr32 it started write into the same output.</summary>
	string Run(string arguments)
	{
		using (Process p = Start(arguments))
		{
			string output = p.StandardOutput.ReadToEnd();
			p.WaitForExit();
			return output;
		}
	}

	/// <summary>The installer does not wait for regsvr32, so the registry is read once it has the expected count.</summary>
	static string[] Registered(int count)
	{
		for (DateTime until = DateTime.Now.AddSeconds(20); DateTime.Now < until; Thread.Sleep(100))
		{
			string[] lines = File.Exists(Registry) ? File.ReadAllLines(Registry) : new string[0];
			if (lines.Length == count) { Thread.Sleep(500); return File.ReadAllLines(Registry).OrderBy(l => l).ToArray(); }
		}
		throw new TimeoutException(Registry);
	}

	string[] Paths(params string[] proxies) => proxies.Select(p => Path.Combine(folder, p)).OrderBy(l => l).ToArray();

	[Fact]
	public void InstallRegistersEveryProxySilently()
	{
		Assert.Equal(8, IntPtr.Size);
		Assert.Equal("OPC Proxies installed.\n", Run(""));
		Assert.Equal(Paths(All), Registered(16));
	}

	[Fact]
	public void MissingProxiesAreNamedAndTheProgramWaitsForEnter()
	{
		Shell(@"rm opcproxy.dll 'X64\opcDxPs.dll'");
		using (Process p = Start(""))
		{
			Assert.Equal("opcproxy.dll not found.", p.StandardOutput.ReadLine());
			Assert.Equal(@"X64\opcDxPs.dll not found.", p.StandardOutput.ReadLine());
			Assert.Equal("Press 'Enter' to exit.", p.StandardOutput.ReadLine());
			Assert.False(p.WaitForExit(1000));
			p.StandardInput.WriteLine();
			Assert.True(p.WaitForExit(5000));
		}
		Assert.Equal(Paths(All.Where(p => p != "opcproxy.dll" && p != @"X64\opcDxPs.dll").ToArray()), Registered(14));
	}

	[Fact]
	public void UninstallRemovesTheSameListWhicheverWayItIsWritten()
	{
		foreach (string uninstall in new[] { "/Uninstall", "-uninstall", "-REMOVE" })
		{
			Run("");
			Registered(16);
			Assert.Equal("OPC Proxies removed.\n", Run(uninstall));
			Assert.Empty(Registered(0));
		}
	}

	[Fact]
	public void NonsilentLetsRegsvr32SayWhatItDid()
	{
		string[] lines = Run("-nonsilent").Split('\n');
		Registered(16);
		Assert.Equal(Paths(All).Select(p => "Registered " + p), lines.Where(l => l.StartsWith("Registered ")).OrderBy(l => l));
		Assert.Contains("OPC Proxies installed.", lines);
	}

	[Fact]
	public void WithoutRegsvr32TheProgramSaysSoAndWaitsForEnter()
	{
		File.Move("/Windows/system32/regsvr32.exe", "/Windows/system32/regsvr32.aside");
		try
		{
			using (Process p = Start(""))
			{
				Assert.Equal(@"c:\Windows\system32\regsvr32.exe not found.", p.StandardOutput.ReadLine());
				string line;
				while ((line = p.StandardOutput.ReadLine()) == @"c:\Windows\system32\regsvr32.exe not found.") { }
				Assert.Equal("Press 'Enter' to exit.", line);
				Assert.False(p.WaitForExit(1000));
				p.StandardInput.WriteLine();
				Assert.True(p.WaitForExit(5000));
			}
		}
		finally
		{
			File.Move("/Windows/system32/regsvr32.aside", "/Windows/system32/regsvr32.exe");
		}
	}
}
