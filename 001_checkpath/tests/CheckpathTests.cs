/*
 * Runs checkpath.exe as a separate mono process in a fresh temporary folder and checks its exit
 * code, standard output and standard error. Each test first builds files and shortcut files with
 * MakeFile, then calls Run with a semicolon-separated Path list, a PATHEXT list and command-line
 * arguments. Run answers the closing prompt, collects both output streams and normalizes line
 * endings, so the expected strings use plain "\n". Run puts a stubs folder first on PATH. The
 * tests compare standard error against the lines expected when the program opens a folder or a
 * properties dialog.
 */
using System;
using System.Diagnostics;
using System.IO;
using Xunit;

namespace checkpath.Tests
{
	// Each test runs checkpath.exe under mono in a new folder, with Path and PATHEXT set, as its
	// users run it, and answers its closing key press.
	public class CheckpathTests : IDisposable
	{
		/// <summary>
		/// xUnit builds a new instance for each test, so every test gets its own uniquely named
		/// folder, and Dispose removes it.
		/// </summary>
		private readonly string work = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "checkpath-" + Guid.NewGuid().ToString("N"))).FullName;

		public void Dispose()
		{
			// The second argument makes the delete recursive, so nested folders such as "a" and
			// "t" go too.
			Directory.Delete(work, true);
		}

		// A shortcut is made in the WScript.Shell stand-in's format: its target path as plain text.
		private string MakeFile(string relativePath, string text = "")
		{
			string full = Path.Combine(work, relativePath);
			// Creates missing parent folders, so a name like "a/tool.exe" works without a separate
			// setup step.
			Directory.CreateDirectory(Path.GetDirectoryName(full));
			File.WriteAllText(full, text);
			return full;
		}

		private (int exitCode, string output, string reports) Run(string pathList, string pathExt, params string[] args)
		{
			string baseDir = AppDomain.CurrentDomain.BaseDirectory;
			// Climbs five levels up from the test output folder to reach the stubs folder.
			string stubs = Path.GetFullPath(Path.Combine(baseDir, "..", "..", "..", "..", "..", "stubs"));
			var start = new ProcessStartInfo("mono", "\"" + Path.Combine(baseDir, "checkpath.exe") + "\" " + string.Join(" ", args))
			{
				WorkingDirectory = work,
				UseShellExecute = false,
				RedirectStandardInput = true,
				RedirectStandardOutput = true,
				RedirectStandardError = true,
			};
			// On Unix, environment names are case-sensitive, so this "Path" list is kept apart
			// from the real "PATH" set below.
			start.Environment["Path"] = pathList;
			start.Environment["PATHEXT"] = pathExt;
			// Joins with ':' because this is the Unix PATH that mono uses to find programs, not
			// the semicolon-separated list given to checkpath.
			start.Environment["PATH"] = stubs + ":" + Environment.GetEnvironmentVariable("PATH");
			using (var process = Process.Start(start))
			{
				process.StandardInput.WriteLine();
				// Closing input means any further read gets end of stream instead of waiting
				// forever.
				process.StandardInput.Close();
				string output = process.StandardOutput.ReadToEnd();
				string reports = process.StandardError.ReadToEnd();
				// The test fails if the process is still running after 30 seconds.
				Assert.True(process.WaitForExit(30000));
				return (process.ExitCode, output.Replace("\r\n", "\n"), reports);
			}
		}

		[Fact]
		public void NoArgumentOrHelpOption_ShowsUsageAndExitsZero()
		{
			MakeFile("tool.exe");
			// Both an empty argument list and "tool /?" must print usage without searching, so
			// tool.exe never appears.
			foreach (var args in new[] { new string[0], new[] { "tool", "/?" } })
			{
				var (exitCode, output, _) = Run("", ".exe", args);
				Assert.Equal(0, exitCode);
				Assert.StartsWith("Usage: checkpath [<options>] filename[.ext]\n", output);
				Assert.DoesNotContain("tool.exe", output);
			}
		}

		[Fact]
		public void BareName_FindsEachMatchOverCurrentFolderAndPathWithPathext_Once()
		{
			string here = MakeFile("tool.exe");
			string aExe = MakeFile("a/tool.exe");
			string aBat = MakeFile("a/tool.bat");
			string bExe = MakeFile("b/tool.exe");
			MakeFile("b/tool.txt");

			// "a" comes again as a full path, and an empty entry is skipped.
			var (exitCode, output, _) = Run("a;;b;" + Path.Combine(work, "a") + ";", ".exe;.bat", "tool");

			Assert.Equal(0, exitCode);
			// Current folder first, then Path entries in order, with .exe before .bat as listed in
			// PATHEXT. The second "a" adds nothing, and tool.txt is left out.
			Assert.Equal(string.Join("\n", here, aExe, aBat, bExe) + "\n", output);
		}

		[Fact]
		public void NameNotFound_SaysSoAndExitsOne()
		{
			MakeFile("a/tool.exe");

			// PATHEXT holds only .bat, so a/tool.exe is not a match.
			var (exitCode, output, _) = Run("a", ".bat", "tool");

			Assert.Equal(1, exitCode);
			Assert.Equal("File not found.\n", output);
		}

		[Fact]
		public void NameWithExtension_IsFoundWithoutPathext()
		{
			string bat = MakeFile("a/tool.bat");
			MakeFile("a/tool.bat.exe");

			var (exitCode, output, _) = Run("a", ".exe", "tool.bat");

			Assert.Equal(0, exitCode);
			// The given extension is used as is; tool.bat.exe is not reported.
			Assert.Equal(bat + "\n", output);
		}

		[Fact]
		public void Shortcut_ShowsTargetWithArrow_AndMarksAMissingTarget()
		{
			string target = MakeFile("t/real.exe");
			string link = MakeFile("a/tool.lnk", target);
			string gone = MakeFile("b/tool.lnk", Path.Combine(work, "t", "gone.exe"));

			var (exitCode, output, _) = Run("a;b", ".lnk", "tool");

			Assert.Equal(0, exitCode);
			// The arrow is " -> " when the target exists and " *> " when it does not.
			Assert.Equal(link + " -> " + target + "\n" + gone + " *> " + Path.Combine(work, "t", "gone.exe") + "\n", output);
		}

		[Fact]
		public void OpenDirectory_SelectsTheFile_OrWithTargetOptionTheShortcutTarget()
		{
			string file = MakeFile("a/tool.exe");
			MakeFile("t/real.exe");
			MakeFile("b/go.lnk", Path.Combine(work, "t", "real.exe"));

			var (exitCode, output, reports) = Run("a", ".exe", "/D", "tool");
			Assert.Equal(0, exitCode);
			Assert.Equal(file + "\nOpening directory ... success!\n", output);
			Assert.Equal("explorer: folder \"" + Path.Combine(work, "a") + "\", select \"tool.exe\"\n", reports);

			(exitCode, output, reports) = Run("b", ".lnk", "/L", "/T", "go");
			Assert.Equal(0, exitCode);
			Assert.EndsWith("\nOpening directory ... success!\n", output);
			// With /T, the target's folder opens and the target file is selected.
			Assert.Equal("explorer: folder \"" + Path.Combine(work, "t") + "\", select \"real.exe\"\n", reports);
		}

		[Fact]
		public void Properties_OpenOnTheShortcut_OrWithTargetOptionOnAnExistingTarget()
		{
			string target = MakeFile("t/real.exe");
			string link = MakeFile("a/go.lnk", target);
			string broken = MakeFile("a/broken.lnk", Path.Combine(work, "t", "gone.exe"));

			var (exitCode, output, reports) = Run("a", ".lnk", "/P", "go");
			Assert.Equal(0, exitCode);
			Assert.EndsWith("\nOpening properties dialog ... success!\n", output);
			Assert.Equal("shell32: properties \"" + link + "\"\n", reports);

			(_, _, reports) = Run("a", ".lnk", "/P", "/T", "go");
			Assert.Equal("shell32: properties \"" + target + "\"\n", reports);

			// A shortcut whose target is gone is acted on itself, even with /T.
			(_, _, reports) = Run("a", ".lnk", "/T", "/P", "broken");
			Assert.Equal("shell32: properties \"" + broken + "\"\n", reports);
		}
	}
}
