/*
 * Registers the proxy DLLs found in the executable's folder with regsvr32, or unregisters them
 * when asked. Main reads the switches into a local uninstall flag and the static silent field. It
 * then calls executeRegSvr for eight DLLs and, in a 64-bit process, for the same eight under the
 * X64 subfolder. executeRegSvr builds the full path, runs regsvr32 and waits for it, so the calls
 * run one at a time in list order. Each failure sets the shared hasError field, which Main checks
 * only after the last call to choose between a success line and a wait for Enter.
 */
using System;
using System.IO;
using System.Diagnostics;
using System.Reflection;

namespace OpcCoreComponentsInstall
{
    /// <summary>
    /// Registers or unregisters each proxy DLL found beside this executable by running regsvr32
    /// once per file, then reports the result. Missing files, launch failures and regsvr32 failures
    /// set hasError, which makes the program wait for Enter before it exits.
    /// </summary>
    class Program
    {
        /// <summary>
        /// Win32 error codes compared with Win32Exception.NativeErrorCode when regsvr32 cannot be
        /// started.
        /// </summary>
        private const int ERROR_FILE_NOT_FOUND = 0x2;
        private const int ERROR_ACCESS_DENIED = 0x5;

        /// <summary>
        /// While true, /s is added to every regsvr32 call; only the -nonsilent switch clears it.
        /// </summary>
        private static bool silent = true;
        /// <summary>
        /// Set by any failed call and never cleared, so one failure anywhere in the run is enough
        /// to bring up the Enter prompt.
        /// </summary>
        private static bool hasError = false;
        static void Main(string[] args)
        {
            bool UNINSTALL = false;

            foreach (string a in args)
            {
                // Switches are matched case-insensitively, and a leading slash is rewritten to a
                // dash, so "/Remove" becomes "-remove". Unknown or empty arguments are ignored,
                // and the order of switches does not matter.
                string arg = a.Trim().ToLower();
                if (arg.Length > 0)
                {
                    if (arg[0] == '/')
                    {
                        arg = "-" + arg.Substring(1);
                    }
                    if (arg == "-uninstall" || arg == "-remove")
                    {
                        UNINSTALL = true;
                    }
                    if(arg == "-nonsilent")
                    {
                        silent = false;
                    }                    
                }
            }

            if (UNINSTALL)
            {
                executeRegSvr("/u", "opccomn_ps.dll");
                executeRegSvr("/u", "opcproxy.dll");
                executeRegSvr("/u", "opc_aeps.dll");
                executeRegSvr("/u", "opchda_ps.dll");
                executeRegSvr("/u", "opcsec_ps.dll");
                executeRegSvr("/u", "opcbc_ps.dll");
                executeRegSvr("/u", "opcCmdPs.dll");
                executeRegSvr("/u", "opcDxPs.dll");

                // IntPtr.Size is 8 in a 64-bit process, so the X64 copies are handled only then; a
                // 32-bit process skips them.
                if (IntPtr.Size > 4)
                {
                    executeRegSvr("/u", @"X64\opccomn_ps.dll");
                    executeRegSvr("/u", @"X64\opcproxy.dll");
                    executeRegSvr("/u", @"X64\opc_aeps.dll");
                    executeRegSvr("/u", @"X64\opchda_ps.dll");
                    executeRegSvr("/u", @"X64\opcsec_ps.dll");
                    executeRegSvr("/u", @"X64\opcbc_ps.dll");
                    executeRegSvr("/u", @"X64\opcCmdPs.dll");
                    executeRegSvr("/u", @"X64\opcDxPs.dll");
                }

                if (hasError)
                {
                    Console.WriteLine("Press 'Enter' to exit.");
                    Console.ReadLine();
                }
                else
                {
                    Console.WriteLine("OPC Proxies removed.");
                }
                // Returning here keeps the install calls below from running after an uninstall.
                return;
            }

            executeRegSvr("/c", "opccomn_ps.dll");
            executeRegSvr("/c", "opcproxy.dll");
            executeRegSvr("/c", "opc_aeps.dll");
            executeRegSvr("/c", "opchda_ps.dll");
            executeRegSvr("/c", "opcsec_ps.dll");
            executeRegSvr("/c", "opcbc_ps.dll");
            executeRegSvr("/c", "opcCmdPs.dll");
            executeRegSvr("/c", "opcDxPs.dll");

            if(IntPtr.Size > 4)
            {
                executeRegSvr("/c", @"X64\opccomn_ps.dll");
                executeRegSvr("/c", @"X64\opcproxy.dll");
                executeRegSvr("/c", @"X64\opc_aeps.dll");
                executeRegSvr("/c", @"X64\opchda_ps.dll");
                executeRegSvr("/c", @"X64\opcsec_ps.dll");
                executeRegSvr("/c", @"X64\opcbc_ps.dll");
                executeRegSvr("/c", @"X64\opcCmdPs.dll");
                executeRegSvr("/c", @"X64\opcDxPs.dll");
            }

            if (hasError)
            {
                Console.WriteLine("Press 'Enter' to exit.");
                Console.ReadLine();
            }
            else
            {
                Console.WriteLine("OPC Proxies installed.");
            }
        }

        private static void executeRegSvr(string cmd, string dllName)
        {
            // Created before the try so that the catch can report StartInfo.FileName and finally
            // can dispose it.
            Process p = new Process();

            string assemblyLocation = Assembly.GetExecutingAssembly().Location;
            // The trailing backslash is kept: for C:\Tools\Install.exe the prefix is C:\Tools\. If
            // the path has no backslash, index is -1 and the prefix is empty, so dllName is
            // resolved against the current directory.
            int index = assemblyLocation.LastIndexOf('\\');
            assemblyLocation = assemblyLocation.Substring(0,index + 1);

            try
            {
                string fileName = assemblyLocation + dllName;
                if (File.Exists(fileName))
                {
                    string silent_str = " /s ";
                    if (!silent)
                    {
                        silent_str = " ";
                    }
                    p.StartInfo.FileName = Environment.ExpandEnvironmentVariables(@"%SystemRoot%\system32\regsvr32.exe");
                    // With silent set, uninstalling opcproxy.dll from C:\Tools\ gives the
                    // arguments /u /s "C:\Tools\opcproxy.dll"; the quotes keep a path with spaces
                    // as one argument.
                    p.StartInfo.Arguments = cmd + silent_str + "\"" + fileName + "\"";
                    p.StartInfo.CreateNoWindow = true;
                    // regsvr32 is waited for, and a non-zero exit code counts as an error.
                    if (!p.Start())
                    {
                        hasError = true;
                        Console.WriteLine("RegSvr32 not started for: " + fileName);
                    }
                    else
                    {
                        p.WaitForExit();
                        if (p.ExitCode != 0)
                        {
                            hasError = true;
                            Console.WriteLine("RegSvr32 failed for: " + fileName);
                        }
                    }
                }
                else
                {
                    hasError = true;
                    Console.WriteLine(fileName + " not found.");
                }
            }
            catch (System.ComponentModel.Win32Exception win32ExceptionObject)
            {
                hasError = true;
                if (win32ExceptionObject.NativeErrorCode == ERROR_FILE_NOT_FOUND)
                {
                    Console.WriteLine(p.StartInfo.FileName + " not found.");
                }
                else if (win32ExceptionObject.NativeErrorCode == ERROR_ACCESS_DENIED)
                {
                    Console.WriteLine("Access denied for " + p.StartInfo.FileName);
                }
            }
            finally
            {
                // Runs on every path, including a missing file, where the process was never
                // started.
                p.Dispose();
            }
        }
    }
}
