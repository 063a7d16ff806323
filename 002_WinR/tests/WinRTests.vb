Imports System.Reflection

' WinR runs here as its Sub Main starts it, in this process, with its real input and message boxes
' shown under Xvfb and answered from a Windows Forms timer on the same thread.
Public Class WinRTests
	Implements IDisposable

	Private ReadOnly work As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "winr-" & Guid.NewGuid().ToString("N"))).FullName

	Public Sub Dispose() Implements IDisposable.Dispose
		Directory.Delete(work, True)
	End Sub

	''' <summary>Runs WinR with these arguments and gives each dialog that opens the next answer: the
	''' text for an input box (Nothing cancels it), the button to click in a message box. Returns what
	''' the dialogs offered: an input box's text before the answer, a message box's buttons.</summary>
	Private Shared Function RunAnswering(args As String(), ParamArray answers As String()) As List(Of String)
		Dim pending As New Queue(Of String)(answers)
		Dim seen As New List(Of String)
		Dim answered As New HashSet(Of Form)
		Dim timer As New Timer With {.Interval = 100}
		AddHandler timer.Tick,
			Sub()
				For Each dialog As Form In Application.OpenForms.Cast(Of Form).ToArray()
					If Not dialog.Visible OrElse Not answered.Add(dialog) Then Continue For
					If pending.Count = 0 Then
						seen.Add("unexpected: " & dialog.Text)
						dialog.Close()
						Exit For
					End If
					Dim answer As String = pending.Dequeue()
					Dim box As TextBox = dialog.Controls.OfType(Of TextBox).FirstOrDefault()
					If box IsNot Nothing Then
						seen.Add("input: " & box.Text)
						If answer Is Nothing Then
							dialog.CancelButton.PerformClick()
						Else
							box.Text = answer
							dialog.AcceptButton.PerformClick()
						End If
					Else
						Dim buttons = dialog.Controls.OfType(Of Button)()
						seen.Add("message: " & String.Join(" ", buttons.Select(Function(b) b.Text)))
						buttons.First(Function(b) b.Text = answer).PerformClick()
					End If
					Exit For
				Next
			End Sub
		timer.Start()
		Try
			Assembly.Load("WinR").EntryPoint.Invoke(Nothing, New Object() {args})
		Finally
			timer.Dispose()
		End Try
		Assert.Empty(pending)
		Return seen
	End Function

	Private Shared Function TargetOf(shortcut As String) As String
		Assert.True(File.Exists(shortcut), shortcut)
		Return CreateObject("wscript.shell").CreateShortcut(shortcut).TargetPath
	End Function

	<Fact>
	Public Sub NoArgument_StartsItselfAgainWithInstall()
		Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WinR.exe")
		Dim started As DateTime = DateTime.Now
		Using winR As Process = Process.Start(New ProcessStartInfo("mono", """" & exe & """") With {.UseShellExecute = False})
			Assert.True(winR.WaitForExit(30000))
			Assert.Equal(0, winR.ExitCode)
		End Using
		' The new instance waits at its install folder question; it is found by its command line.
		Dim relaunched As Process = Nothing
		Do While relaunched Is Nothing AndAlso DateTime.Now < started.AddSeconds(30)
			For Each candidate As String In Directory.GetDirectories("/proc")
				Dim commandLine As String = ""
				Try
					commandLine = File.ReadAllText(Path.Combine(candidate, "cmdline"))
				Catch ex As IOException
				Catch ex As UnauthorizedAccessException
				End Try
				If commandLine.EndsWith(exe & vbNullChar & "-install" & vbNullChar) Then
					relaunched = Process.GetProcessById(CInt(Path.GetFileName(candidate)))
				End If
			Next
			Threading.Thread.Sleep(200)
		Loop
		Assert.NotNull(relaunched)
		relaunched.Kill()
	End Sub

	<Fact>
	Public Sub Install_CopiesItselfAndMakesTheFolderAndSendToShortcuts_UnlessCancelled()
		Dim folder As String = Path.Combine(work, "commands")
		Dim installed As String = Path.Combine(folder, "D:\L\自定义Win+R命令.EXE")
		Dim sendTo As String = Path.Combine(Environment.CurrentDirectory, "D:\L\自定义Win+R命令.lnk")
		' Mono keeps the machine's environment key in its own registry, where WinR stores PATH.
		Dim machine As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SYSTEM\CurrentControlSet\Control\Session Manager\Environment")
		Dim machinePath As Object = machine.GetValue("PATH", Nothing, Microsoft.Win32.RegistryValueOptions.DoNotExpandEnvironmentNames)
		Try
			Environment.SetEnvironmentVariable("SystemRoot", "C:\Windows")
			machine.SetValue("PATH", "%SystemRoot%\system32;", Microsoft.Win32.RegistryValueKind.ExpandString)
			Assert.Equal({"input: "}, RunAnswering({"-install"}, CType(Nothing, String)))
			Assert.Equal({"input: "}, RunAnswering({"-install"}, ""))
			Assert.False(Directory.Exists(folder))
			Assert.False(File.Exists(sendTo))

			Assert.Equal({"input: ", "message: OK"}, RunAnswering({"-install"}, folder, "OK"))

			Assert.Equal(File.ReadAllBytes(Application.ExecutablePath), File.ReadAllBytes(installed))
			Assert.Equal(folder, TargetOf(Path.Combine(folder, "commands.lnk")))
			Assert.Equal(installed, TargetOf(sendTo))
			' The folder comes first, and the reference in PATH stays unexpanded.
			Assert.Equal(folder & ";%SystemRoot%\system32;", machine.GetValue("PATH", "", Microsoft.Win32.RegistryValueOptions.DoNotExpandEnvironmentNames))
			Assert.Equal(Microsoft.Win32.RegistryValueKind.ExpandString, machine.GetValueKind("PATH"))
		Finally
			File.Delete(sendTo)
			If machinePath Is Nothing Then
				machine.DeleteValue("PATH", False)
			Else
				machine.SetValue("PATH", machinePath, Microsoft.Win32.RegistryValueKind.ExpandString)
			End If
		End Try
	End Sub

	<Fact>
	Public Sub Files_GetNamedShortcutsBesideTheProgram_AskingBeforeOverwrite()
		Dim name As String = "winr-test-" & Guid.NewGuid().ToString("N")
		Dim files As String() = {name, "second", "third", "fourth"}.Select(Function(f) Path.Combine(work, f & ".txt")).ToArray()
		For Each f As String In files
			File.WriteAllText(f, "")
		Next
		Dim beside As String = Path.GetDirectoryName(Application.ExecutablePath)
		Dim taken As String = Path.Combine(beside, name & ".lnk")
		Dim renamed As String = Path.Combine(beside, name & "-2.lnk")
		Try
			Dim seen = RunAnswering(files,
				name, "OK",
				name, "No", name & "-2", "OK",
				name, "Cancel",
				"")
			Assert.Equal({
				"input: " & name, "message: OK",
				"input: second", "message: Yes No Cancel", "input: " & name, "message: OK",
				"input: third", "message: Yes No Cancel",
				"input: fourth"}, seen)
			Assert.Equal(files(0), TargetOf(taken))
			Assert.Equal(files(1), TargetOf(renamed))
			Assert.Equal(2, Directory.GetFiles(beside, name & "*.lnk").Length)

			' Yes overwrites the shortcut that stands there.
			RunAnswering({files(3)}, name, "Yes", "OK")
			Assert.Equal(files(3), TargetOf(taken))
		Finally
			File.Delete(taken)
			File.Delete(renamed)
		End Try
	End Sub
End Class
