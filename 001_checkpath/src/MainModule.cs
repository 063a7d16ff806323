/*
 * Looks up a file name in the current folder and then in each folder on PATH. When the name has no
 * extension, it also tries each PATHEXT extension. Each distinct match is printed once, and a
 * shortcut's target is resolved and shown after it. Depending on the options, it can also open
 * Explorer on each match or show the match's properties dialog. Main sets the option flags before
 * any match is handled. HandleMatch reads those flags and passes either the match or its resolved
 * target to ShowDirectory or ShowProperties.
 */
using System;
using System.IO;
using System.Linq;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace checkpath
{
	static class MainModule
	{
		#region "Declare SHELLEXECUTEINFO"
		/// <summary>
		/// Fields follow the order of the Win32 structure, because it is passed by reference to
		/// ShellExecuteEx.
		/// </summary>
		public struct SHELLEXECUTEINFO
		{
			public int cbSize;
			public int fMask;
			public IntPtr hwnd;
			public string lpVerb;
			public string lpFile;
			public string lpParameters;
			public string lpDirectory;
			public int nShow;
			public IntPtr hInstApp;
			public IntPtr lpIDList;
			public string lpClass;
			public IntPtr hkeyClass;
			public int dwHotKey;
			public IntPtr hIcon;
			public IntPtr hProcess;
		}
		/// <summary>
		/// Flag values for the fMask field.
		/// </summary>
		private const int SEE_MASK_INVOKEIDLIST = 12;
		private const int SEE_MASK_NOCLOSEPROCESS = 64;
		private const int SEE_MASK_FLAG_NO_UI = 1024;

		[DllImport("shell32.dll", CharSet = CharSet.Ansi, SetLastError = true)]
		public static extern int ShellExecuteEx(ref SHELLEXECUTEINFO SEI);

		[DllImport("kernel32", CharSet = CharSet.Ansi, SetLastError = true)]
		public static extern int GetLastError();
		#endregion

		#region "Module variables"
		/// <summary>
		/// Late-bound WScript.Shell object, created on the first shortcut match and reused for
		/// later ones.
		/// </summary>
		static object objWsShell;

		//更正shortcut的targetpath，传递targetpath给处理函数
		static bool mblnTarget = false;

		//查看文件所在文件夹，不包括shortcut自身，如需则应先使用Target参数
		static bool mblnOpenDir = false;

		//弹窗，仅包括shortcut自身，如需则应先使用Target参数
		static bool mblnOpenProp = false;
		#endregion

		/// <summary>
		/// 主程序
		/// </summary>
		[STAThread]
		public static int Main(string[] args)
        {
			// The non-short-circuit or still gives usage when there are no arguments or any
			// argument is "/?".
			if(!((args.Length == 0) | args.Contains("/?")))
			{

				string strTargetPath = "";
                var currentPath = Environment.GetEnvironmentVariable("Path");
                // Putting "." first makes the current folder win over PATH entries, and splitting
                // yields empty entries from ";;" that are skipped below.
                var pathPart = (@".;" + currentPath).Split(';');

                string allPathExt = Environment.GetEnvironmentVariable("PATHEXT");
                // The trailing ";" adds an empty extension, so the bare name is tried last, e.g.
                // ".COM;.EXE" gives ".COM", ".EXE" and "".
                var pathExtPart =
                    (allPathExt + ";").Split(';');

                bool blnFound = false;
                // Holds lower-cased full paths already handled, so a folder listed twice in PATH
                // prints once.
                var col = new HashSet<string>();

                // 参数解析
                foreach (string strParam in args)
				{
					// Options are case-insensitive, and each non-option argument overwrites the
					// name, so the last one is used.
					switch (Strings.UCase(strParam))
					{
						case "/T":
							mblnTarget = true;
							break;

						case "/D":
						case "/L":
							mblnOpenDir = true;
							break;

						case "/P":
							mblnOpenProp = true;
							break;

						default:
							strTargetPath = strParam;
							break;
					}
				}

                // 获取PATH
				if (System.IO.Path.GetExtension(strTargetPath) == "")
                {
                    foreach (var iPath in pathPart)
                    {
                        if (iPath != "")
                        {
                            foreach (var extItem in pathExtPart)
                            {
                                // GetFullPath turns "." and relative entries into absolute paths,
                                // so duplicates compare equal.
                                string strFilePath = System.IO.Path.GetFullPath(System.IO.Path.Combine(iPath, strTargetPath + extItem));
                                if (System.IO.File.Exists(strFilePath))
                                {
                                    string strLowerPath = Strings.LCase(strFilePath);
                                    if (!col.Contains(strLowerPath))
                                    {
                                        HandleMatch(strFilePath);
                                        col.Add(strLowerPath);
                                    }
                                    // A repeated match still counts as found, even though it is
                                    // not handled again.
                                    blnFound = true;
                                }
                            }
                        }
                    }

                }
                else
                {
                    foreach (var iPath in pathPart)
                    {
                        if (iPath != "")
                        {
                            {
                                string strFilePath = System.IO.Path.GetFullPath(System.IO.Path.Combine(iPath, strTargetPath));
                                if (System.IO.File.Exists(strFilePath))
                                {
                                    string strLowerPath = Strings.LCase(strFilePath);
                                    if (!col.Contains(strLowerPath))
                                    {
                                        HandleMatch(strFilePath);
                                        col.Add(strLowerPath);
                                    }
                                    blnFound = true;
                                }
                            }
                        }
                    }

                }

                int intResult = 0;
				if(!blnFound)
				{
                    Console.WriteLine("File not found.");
                    intResult = 1;
                }
                // Waits for a key before exiting, so the output stays visible in a window that
                // closes on exit.
                Console.ReadKey(false);
                return intResult;
            }
			else
			{
				Console.WriteLine("Usage: checkpath [<options>] filename[.ext]");
				Console.WriteLine("Options:");
				Console.WriteLine("  /T If the file is a shortcut,then operate the shortcut's target file, otherwise operate the file directly;");
				Console.WriteLine("  /D /L Open the folder including the file;");
				Console.WriteLine("  /P Open the file's properties dialog;");
				Console.WriteLine("  /? Show this help;");
                Console.ReadKey();
                return 0;
			}
        }

		/// <summary>
		/// Prints one match, resolving its target if it is a shortcut. It then applies /D and /P to
		/// that target only when /T was given and the target exists; otherwise they apply to the
		/// match itself.
		/// </summary>
		private static void HandleMatch(string strTargetPath)
		{
            Console.Write(strTargetPath);
            string strCurrPath = null;

            // 若文件为 *.lnk 则获取真实指向
            if (Strings.StrComp(Path.GetExtension(strTargetPath), ".LNK", CompareMethod.Text) == 0)
			{
				if (objWsShell == null)
				{
					objWsShell = Interaction.CreateObject("wscript.shell");
				}

				object objShortcut = NewLateBinding.LateGet(objWsShell, null, "createshortcut", new object[] {strTargetPath}, null, null, null);

				// A target that is an existing file or folder gets "->" and is remembered.
				// Otherwise it gets "*>" and strCurrPath stays null, so /T falls back to the
				// shortcut.
				if(File.Exists(Conversions.ToString(NewLateBinding.LateGet(objShortcut, null, "targetpath", new object[0], null, null, null))) | Directory.Exists(Conversions.ToString(NewLateBinding.LateGet(objShortcut, null, "targetpath", new object[0], null, null, null))))
				{
                    strCurrPath = Conversions.ToString(NewLateBinding.LateGet(objShortcut, null, "targetpath", new object[0], null, null, null));
					Console.WriteLine(" -> " + NewLateBinding.LateGet(objShortcut, null, "targetpath", new object[0], null, null, null));
				}
				else
				{
					Console.WriteLine(" *> " + NewLateBinding.LateGet(objShortcut, null, "targetpath", new object[0], null, null, null));
				}
			}
			else
			{
				// Ends the line begun by Console.Write for non-shortcut matches.
				Console.WriteLine();
			}

			if(mblnOpenDir)
			{
                Console.Write("Opening directory ... ");
				if(mblnTarget & (strCurrPath != null))
				{
					ShowDirectory(strCurrPath);
				}
				else
				{
					ShowDirectory(strTargetPath);
				}
			}

			if(mblnOpenProp)
			{
                Console.Write("Opening properties dialog ... ");
				if(mblnTarget & (strCurrPath != null))
				{
					ShowProperties(strCurrPath);
				}
				else
				{
					ShowProperties(strTargetPath);
				}
			}
		}

		private static void ShowDirectory(string strFilePath)
		{
			// The /select switch opens the parent folder with the item highlighted. The quotes
			// keep paths with spaces as one argument.
			Interaction.Shell("explorer.exe /e, /select, \"" + strFilePath + "\"", AppWinStyle.NormalFocus);
            Console.WriteLine("success!");
        }

		public static void ShowProperties(string strFilePath)
		{
			SHELLEXECUTEINFO objShellInfo = new SHELLEXECUTEINFO();
			// ShellExecuteEx needs cbSize set to the structure size before the call.
			objShellInfo.cbSize = Marshal.SizeOf(objShellInfo);
			// SEE_MASK_INVOKEIDLIST together with the "properties" verb opens the shell's
			// properties dialog instead of running the file.
			objShellInfo.fMask = SEE_MASK_INVOKEIDLIST;
			objShellInfo.lpVerb = "properties";
			objShellInfo.lpFile = strFilePath;

			if(ShellExecuteEx(ref objShellInfo) == 0)
			{
                // Zero means failure. Because SetLastError is true on the import,
                // GetLastWin32Error returns that call's error code.
                Console.WriteLine("failed(" + Conversions.ToString(Marshal.GetLastWin32Error()) + ")!");
            }
            else
            {
                Console.WriteLine("success!");
            }
		}
	}
}
