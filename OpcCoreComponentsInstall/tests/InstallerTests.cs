using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

/// <summary>
/// The installer run as a user runs it: with mono and MONO_IOMAP=all (test.sh sets it), from a
/// folder of files named like the proxies (each starts with MZ, as a DLL does), against the
/// stand-in regsvr32 that test.sh installs at /Windows/system32.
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
		Shell("printf MZ | tee " + string.Join(" ", All.Select(p => "'" + p + "'")) + " >/dev/null");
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

	/// <summary>The installer waits for each regsvr32, so the registry is complete when it has ended.</summary>
	static string[] Registered() => File.Exists(Registry) ? File.ReadAllLines(Registry).OrderBy(l => l).ToArray() : new string[0];

	string[] Paths(params string[] proxies) => proxies.Select(p => Path.Combine(folder, p)).OrderBy(l => l).ToArray();

	[Fact]
	public void InstallRegistersEveryProxySilently()
	{
		Assert.Equal(8, IntPtr.Size);
		Assert.Equal("OPC Proxies installed.\n", Run(""));
		Assert.Equal(Paths(All), Registered());
	}

	[Fact]
	public void MissingAndRefusedProxiesAreNamedAndTheProgramWaitsForEnter()
	{
		Shell(@"rm opcproxy.dll 'X64\opcDxPs.dll'; echo text > opc_aeps.dll");
		using (Process p = Start(""))
		{
			Assert.Equal("opcproxy.dll not found.", p.StandardOutput.ReadLine());
			Assert.Equal("RegSvr32 failed for: opc_aeps.dll", p.StandardOutput.ReadLine());
			Assert.Equal(@"X64\opcDxPs.dll not found.", p.StandardOutput.ReadLine());
			Assert.Equal("Press 'Enter' to exit.", p.StandardOutput.ReadLine());
			Assert.False(p.WaitForExit(1000));
			p.StandardInput.WriteLine();
			Assert.True(p.WaitForExit(5000));
		}
		Assert.Equal(Paths(All.Where(p => p != "opcproxy.dll" && p != "opc_aeps.dll" && p != @"X64\opcDxPs.dll").ToArray()), Registered());
	}

	[Fact]
	public void UninstallRemovesTheSameListWhicheverWayItIsWritten()
	{
		foreach (string uninstall in new[] { "/Uninstall", "-uninstall", "-REMOVE" })
		{
			Run("");
			Assert.Equal("OPC Proxies removed.\n", Run(uninstall));
			Assert.Empty(Registered());
		}
	}

	[Fact]
	public void NonsilentLetsRegsvr32SayWhatItDid()
	{
		string[] lines = Run("-nonsilent").Split('\n');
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
