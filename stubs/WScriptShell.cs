// Stand-in for Windows Script Host's WScript.Shell COM object, which is not on this machine.
// CreateObject("wscript.shell") finds this class by its ProgId. Only the shortcut members that
// checkpath and WinR call are here; a shortcut is saved as a plain text file holding its target
// path, not as a Windows .lnk binary.
using System.IO;
using System.Runtime.InteropServices;

namespace Stubs
{
	[ProgId("WScript.Shell")]
	public class WScriptShell
	{
		public WshShortcut CreateShortcut(string PathLink)
		{
			return new WshShortcut(PathLink);
		}
	}

	public class WshShortcut
	{
		private readonly string mstrPath;

		public string TargetPath { get; set; } = "";

		public WshShortcut(string PathLink)
		{
			mstrPath = PathLink;
			if (File.Exists(PathLink))
			{
				TargetPath = File.ReadAllText(PathLink);
			}
		}

		public void Save()
		{
			File.WriteAllText(mstrPath, TargetPath);
		}
	}
}
