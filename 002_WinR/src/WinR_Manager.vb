' Installs the running executable as a Win+R command launcher and then turns files sent to it into
' named shortcuts. Started with no arguments, it restarts itself elevated with "-install". That
' copies it into a chosen folder, puts the folder on the machine PATH, adds .LNK to PATHEXT, and
' creates a shortcut to the folder and a SendTo entry. Any other arguments are target paths to
' become shortcuts beside the executable. InstallPath must be set before the derived Install*
' properties are read.
Option Explicit On

Imports System.IO
Imports System.Windows.Forms
Class WinR_Manager

	''' <summary>
	''' Late-bound WScript.Shell object that every shortcut-creating method uses through
	''' CreateShortcut.
	''' </summary>
	Public objshell As Object = CreateObject("wscript.shell")

	Public InstallPath As String
	Public DefaultInstallPath As String = "D:\L\自定义Win+R命令.EXE"
	ReadOnly Property InstallDir As String
		Get
			Return Path.GetDirectoryName(InstallPath)
		End Get
	End Property
	ReadOnly Property InstallDirName As String
		Get
			Return (New DirectoryInfo(InstallDir)).Name
		End Get
	End Property
	ReadOnly Property InstallBase As String
		Get
			Return Path.GetFileNameWithoutExtension(InstallPath)
		End Get
	End Property

	Sub Run(args As String())
		If args.Length = 0 Then
			' The "runas" verb raises the elevation prompt; elevation is needed for the
			' machine-level PATH and registry writes done under "-install".
			Dim ps As New ProcessStartInfo With {
				.FileName = Application.ExecutablePath,
				.UseShellExecute = True,
				.Verb = "runas",
				.Arguments = "-install"
			}
			' Declining the elevation prompt cancels the start (ERROR_CANCELLED), and nothing is installed.
			Try
				Process.Start(ps)
			Catch ex As System.ComponentModel.Win32Exception When ex.NativeErrorCode = 1223
			End Try
			Exit Sub
		End If

		If args.Length > 0 Then

			If args(0) = "-install" Then

				InstallPath = DefaultInstallPath
				' InstallPath was just set to the default, so the dialog is titled with its base
				' name and offers its folder; a cancelled or empty answer installs nothing.
				Dim strPath As String = InputBox("请输入安装路径:", InstallBase, InstallDir)
				If strPath <> "" Then
					' Only the folder changes and the default file name is kept, e.g. entering
					' C:\Tools gives C:\Tools\ plus that name.
					InstallPath = Path.Combine(strPath, Path.GetFileName(DefaultInstallPath))
					' Runs first because it creates the install folder, which CreateInstDirLnk
					' then saves into.
					CopyScriptFile(Application.ExecutablePath)
					AddToSystemEnvironment()
					CreateInstDirLnk()
					CreateSendToLnk()
					MsgBox("'" & InstallPath & "' 安装完成,你现在可以:" & vbCrLf _
					& "* 使用右键菜单中的'发送到'创建自定义命令." & vbCrLf _
					& "* Win+R,输入'" & InstallDirName & "'以打开命令(快捷方式)列表目录." & vbCrLf _
					& "* Win+R,输入'命令(快捷方式名称)'以打开相应的程序或者目录.")
				End If

			Else ' 如果参数不是-Install.则自定义命令程序运行
				PromptToAddLnk(args)
			End If

		End If
	End Sub

	Sub PromptToAddLnk(args As String())
		Dim strLnkName As String
		Dim strLnkPath As String

		For Each strTargetPath As String In args
			strLnkName = Path.GetFileNameWithoutExtension(strTargetPath) '默认名称
			strLnkPath = ""
			Do
				strLnkName = InputBox("请输入'" & Path.GetFileName(strTargetPath) & "'的快捷方式名称(用于运行命令):", _
										DefaultResponse:=strLnkName)
				' Shortcuts go beside the running executable, which after installation is the
				' folder placed on PATH.
				strLnkPath = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), strLnkName & ".lnk")
				' An empty name means the prompt was cancelled, so the target is skipped.
				If Not File.Exists(strLnkPath) Or strLnkName = "" Then Exit Do
				' Yes overwrites, Cancel skips this target, and No repeats the prompt with the
				' last name as default.
				Select Case MsgBox("'" & strLnkPath & "'文件已存在,是否覆盖?", vbYesNoCancel + vbExclamation)
					Case vbCancel
						strLnkName = ""
						Exit Do
					Case vbYes
						Exit Do
				End Select
			Loop
			If strLnkName <> "" Then
				Dim lnk As Object = objshell.createshortcut(strLnkPath)
				lnk.targetpath = strTargetPath
				lnk.save()
				MsgBox("正在创建 '" & strLnkPath & "' ... 完成!")
			End If
		Next

	End Sub

	''' <summary>复制脚本文件到指定目录</summary>
	Sub CopyScriptFile(strPath As String)
		' A case-insensitive match means it is already running from the install location, so there
		' is nothing to copy.
		If StrComp(InstallPath, strPath, CompareMethod.Text) = 0 Then Exit Sub
		If Not Directory.Exists(InstallDir) Then
			Directory.CreateDirectory(InstallDir)
		End If
		File.Copy(strPath, InstallPath, True)
	End Sub

	''' <summary>添加到系统环境变量</summary>
	Public Sub AddToSystemEnvironment()
		' The trailing semicolon lets the folder be prepended ahead of existing entries, and the
		' same string is the substring searched for below.
		Dim c As String = InstallDir & ";"
		' PATH is read as stored, unexpanded, so that references such as %SystemRoot% stay in it.
		Const EnvironmentKey As String = "SYSTEM\CurrentControlSet\Control\Session Manager\Environment"
		Dim p As String = My.Computer.Registry.LocalMachine.CreateSubKey(EnvironmentKey, False).GetValue("PATH", "", Microsoft.Win32.RegistryValueOptions.DoNotExpandEnvironmentNames)
		If InStr(1, p, c, CompareMethod.Text) = 0 Then
			' Setting the variable tells running programs such as Explorer; the stored value then
			' gets its references back.
			Environment.SetEnvironmentVariable("PATH", Environment.ExpandEnvironmentVariables(c & p), EnvironmentVariableTarget.Machine)
			My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\" & EnvironmentKey, "PATH", c & p, Microsoft.Win32.RegistryValueKind.ExpandString)
		End If
		' With .LNK in PATHEXT, Win+R resolves a bare shortcut name such as "notes" to notes.lnk.
		Dim s As String = ";.LNK"
		Dim pg As String = Environment.GetEnvironmentVariable("PATHEXT", EnvironmentVariableTarget.Machine)
		If InStr(1, pg, s, CompareMethod.Text) = 0 Then
			Environment.SetEnvironmentVariable("PATHEXT", pg & s, EnvironmentVariableTarget.Machine)
		End If
	End Sub

	''' <summary>创建'发送到'快捷方式</summary>
	Sub CreateSendToLnk()
		' Files sent through this entry start the installed executable with their paths as
		' arguments, reaching PromptToAddLnk.
		Dim strLnkFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.SendTo), InstallBase & ".lnk")
		Dim lnk As Object = objshell.createshortcut(strLnkFile)
		lnk.targetpath = InstallPath
		lnk.save()
	End Sub

	''' <summary>创建安装目录快捷方式</summary>
	Sub CreateInstDirLnk()
		' Named after the folder itself, so typing the folder name in Win+R opens the command
		' list; an existing one is kept.
		Dim strLnkFile As String = Path.Combine(InstallDir, InstallDirName & ".lnk")
		If Not File.Exists(strLnkFile) Then
			Dim lnk As Object = objshell.createshortcut(strLnkFile)
			lnk.targetpath = InstallDir
			lnk.save()
		End If
	End Sub

	''' <summary>
	''' Single-threaded apartment for the COM shell object and the Windows Forms dialogs.
	''' </summary>
	<STAThread>
	Public Shared Sub Main(args As String())
		Dim manager As New WinR_Manager()
		manager.Run(args)
	End Sub
End Class
