' Shared helpers for an installer run, kept in one module. The nested CommandArgs class parses the
' process command line once, on first use, into shared settings that acLog, FnTrataTags and the
' uninstaller paths read. CurrentConfig must be set before FnTrataTags or the path helpers are
' called. FnTrataTags expands {tag} placeholders into folders, hashes and settings, and also
' rewrites CommandArgs.ExtraPath. COM registration through regsvr32 and the registry reference
' count of shared files both leave their outcome in m_LastResult, read through
' nLastResultRegSharedDll. Other members query .NET runtimes by running dotnet, build error
' reports, compress byte arrays behind a length prefix, and convert sizes and icons for the WPF
' UI.
Imports System.ComponentModel
Imports System.ServiceProcess
Imports System.IO
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports System.Security.Cryptography
Imports System.Security.Principal
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.IO.Compression
Imports Microsoft.Win32

Public Module mShared
	Private Const regsvr32 As String = "regsvr32.exe"
	''' <summary>
	''' Both regsvr32 paths are built once, when the module is first used. On a 64-bit OS the
	''' SystemX86 copy is the 32-bit one. TryRegOrUnRegCom tries that copy first and the native copy
	''' second.
	''' </summary>
	Private sPathSystem As String = Environment.GetFolderPath(Environment.SpecialFolder.System)
	Private sPathSystem86 As String = Environment.GetFolderPath(Environment.SpecialFolder.SystemX86)
	Private sPathReg As String = sPathSystem & "\" & regsvr32
	Private sPathReg86 As String = sPathSystem86 & "\" & regsvr32
	''' <summary>
	''' Relative to HKEY_LOCAL_MACHINE. IncrementSharedFilesOrDLL keeps one DWORD counter per shared
	''' file name under this key.
	''' </summary>
	Private SharedFilesKey As String = "Software\Jallavel\Installed\SharedFiles\"
	Public Const vbNewL2 As String = vbCrLf & vbCrLf
	Public Property GeneratedAsm As Reflection.Assembly
	Public Property bUninstalling As Boolean
	''' <summary>
	''' Read back by FnTrataConditions when a condition string contains {InstallSucess}.
	''' </summary>
	Public Property bInstallSucess As Boolean
	Private Property sFileLog As String
	Public Property MyMainWindow As MainWindow
	''' <summary>
	''' Writes only in debug mode. Reading CommandArgs.bDebug runs the CommandArgs shared
	''' constructor, and that constructor sets sFileLog, so the second test already sees the log
	''' path. Each call opens the file, appends one "date : text" line and closes it again.
	''' </summary>
	Friend Sub acLog(sTexto As String)
		If Not CommandArgs.bDebug OrElse sFileLog = Nothing OrElse sTexto = Nothing Then Exit Sub
		'Log em txt
		Using Sw As StreamWriter = File.AppendText(sFileLog)
			Sw.WriteLine(Date.Now & " : " & sTexto)
		End Using '>Log em txt
	End Sub
	''' <summary>
	''' Expects an even number of hex digits, with two digits per byte. For example, "0AFF" gives a
	''' 2-element array holding 10 and 255. CommandArgs uses it to turn the RunAfterList value into
	''' bytes before deserialising.
	''' </summary>
	Public Function HexStringToByteArray(ByVal hex As String) As Byte()
		Dim NumberChars As Integer = hex.Length
		Dim Bytes(CInt(NumberChars / 2 - 1)) As Byte
		For i As Integer = 0 To NumberChars - 1 Step 2
			' i is always even here, so i / 2 is a whole number even though it is computed as a
			' Double.
			Bytes(i / 2) = Convert.ToByte(hex.Substring(i, 2), 16)
		Next
		Return Bytes
	End Function
	''' <summary>
	''' Returns Nothing when the file does not exist. Otherwise the 16-byte MD5 digest is returned
	''' as a 24-character Base64 string. FnTrataTags uses it for {GetLocalHash} and
	''' {GetFileHash:...}.
	''' </summary>
	Public Function RetMd5FileHashBase64(sPathFile As String) As String
		Dim sRet As String
		'Hash MD5 arquivo - Inicio
		If File.Exists(sPathFile) Then
			Using oMd5 = MD5.Create
				Using oStream = File.OpenRead(sPathFile)
					Dim aHash = oMd5.ComputeHash(oStream)
					sRet = Convert.ToBase64String(aHash)
				End Using 'stream
			End Using 'md5
		Else
			sRet = Nothing
		End If
		Return sRet
	End Function
	Public Sub InitApp(bInstallingMode As Boolean)
		IDEMode = True
		' Install mode and uninstall mode are two sides of one flag, so passing False marks the
		' run as an uninstall.
		bUninstalling = Not bInstallingMode
		Dim NewSetupApp As New SetupApp
		NewSetupApp.Run()
	End Sub
	''' <summary>
	''' Nothing means not yet checked. The first call to IsAdministrator stores the role test, and
	''' later calls reuse it.
	''' </summary>
	Private bIsAdmin As Boolean?
	Public Function IsAdministrator() As Boolean
		If bIsAdmin Is Nothing Then
			Dim identity = WindowsIdentity.GetCurrent()
			Dim principal = New WindowsPrincipal(identity)
			bIsAdmin = principal.IsInRole(WindowsBuiltInRole.Administrator)
		End If
		Return bIsAdmin
	End Function
	Public Property IDEMode As Boolean
	Public Property CurrentConfig As BrinerenSetupConfig
	Public ReadOnly Property IsInDesignMode As Boolean
		Get
			' Reads the default value of the design-mode property for DependencyObject. A visual
			' designer overrides that default to True, while at run time it stays False.
			Return CBool(DesignerProperties.IsInDesignModeProperty.GetMetadata(GetType(DependencyObject)).DefaultValue)
		End Get
	End Property
	Private m_Disp As Dispatcher
	Public ReadOnly Property Disp As Dispatcher
		Get
			' Cached on first use. A WPF Application must already be running at that point, or
			' Application.Current is Nothing.
			If m_Disp Is Nothing Then m_Disp = Windows.Application.Current.Dispatcher
			Return m_Disp
		End Get
	End Property
	''' <summary>
	''' Builds a path under the public documents folder, keyed by app version and by the setup name
	''' without ".exe". For example, "Setup.exe" becomes "Setup". The ".exe" test is case-sensitive,
	''' so "Setup.EXE" keeps its extension.
	''' </summary>
	Public Function GetUninstallerDirectoryPath() As String
		Dim sSetupName As String = CurrentConfig.SetupName
		If sSetupName.EndsWith(".exe") Then
			sSetupName = sSetupName.Substring(0, sSetupName.Length - 4)
		End If
		If CommandArgs.ExtraPath <> Nothing Then
			' FnTrataTags may already have rewritten ExtraPath to "\Client\" form. The slashes are
			' trimmed to "Client" because a segment starting with a backslash would make
			' Path.Combine drop every earlier part.
			Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments), "Prodigy", CurrentConfig.AppVersion, "BrinerenSetup", "Uninstall", CommandArgs.ExtraPath.TrimStart("\"c).TrimEnd("\"c), sSetupName)
		Else
			Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments), "Prodigy", CurrentConfig.AppVersion, "BrinerenSetup", "Uninstall", sSetupName)
		End If
	End Function
	Public Function GetBrinerenSetupTempFolder() As String
		' One temp folder per setup Guid. DeleteBrinerenSetupTempFolder removes it recursively and
		' does nothing when it is missing.
		Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments), "Prodigy", CurrentConfig.AppVersion, "BrinerenSetup", "Temp", CurrentConfig.Guid.ToString())
	End Function
	Public Sub DeleteBrinerenSetupTempFolder()
		Dim sTempFolder As String = GetBrinerenSetupTempFolder()
		If Directory.Exists(sTempFolder) Then
			Directory.Delete(sTempFolder, True)
		End If
	End Sub
	''' <summary>
	''' Cached result of the {InstallUtil} lookup, computed on the first string that contains that
	''' tag.
	''' </summary>
	Private InstallUtilPath As String
	''' <summary>
	''' Expands placeholders in setup text and returns Nothing for blank input. All matches ignore
	''' case because CompareMethod.Text is used. Values come from CurrentConfig, CommandArgs, the
	''' special folders and file hashes.
	''' </summary>
	Public Function FnTrataTags(sInput As String) As String
		If String.IsNullOrWhiteSpace(sInput) Then Return Nothing
		Dim sRet As String = sInput
		'<Tratamentos
		'<{app}
		If InStr(sRet, "{app}", CompareMethod.Text) > 0 Then
			sRet = Replace(sRet, "{app}", CurrentConfig.App, 1, -1, CompareMethod.Text)
		End If
		'{app}>
		'<{group}
		If InStr(sRet, "{group}", CompareMethod.Text) > 0 AndAlso CurrentConfig.Group <> Nothing Then
			Dim sPath As String = Environment.GetFolderPath(Environment.SpecialFolder.StartMenu)
			If Directory.Exists(sPath & "\Programs") Then
				sPath = sPath & "\Programs"
			End If
			sPath = sPath & "\" & CurrentConfig.Group
			If Not Directory.Exists(sPath) Then Directory.CreateDirectory(sPath)
			sRet = Replace(sRet, "{group}", sPath, 1, -1, CompareMethod.Text)
		End If
		'{group}>
		'<{SetupVersion}
		If InStr(sRet, "{SetupVersion}", CompareMethod.Text) > 0 Then
			sRet = Replace(sRet, "{SetupVersion}", CurrentConfig.SetupVersion, 1, -1, CompareMethod.Text)
		End If
		'{SetupVersion}>
		'<{ExtraPath}
		If Not String.IsNullOrWhiteSpace(CommandArgs.ExtraPath) Then
			Dim sExtraPath As String = CommandArgs.ExtraPath.Trim
			If sExtraPath.First <> "\" Then
				sExtraPath = "\" & sExtraPath
			End If
			If sExtraPath.Last <> "\" Then
				sExtraPath = sExtraPath & "\"
			End If
			CommandArgs.ExtraPath = sExtraPath
		End If
		'{ExtraPath}>
		'<{Datetime}
		sRet = Replace(sRet, "{Datetime}", Date.Now.ToString("yyyy-MM-dd HH:mm:ss"), 1, -1, CompareMethod.Text)
		'{Datetime}>
		'<{pf}
		sRet = Replace(sRet, "{pf}", Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), 1, -1, CompareMethod.Text)
		'{pf}>
		'<{ProgramFiles}
		sRet = Replace(sRet, "{ProgramFiles}", Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86), 1, -1, CompareMethod.Text)
		'{ProgramFiles}>
		'<{ProgramFiles86}
		sRet = Replace(sRet, "{ProgramFiles86}", Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86), 1, -1, CompareMethod.Text)
		'{ProgramFiles86}>
		'<{commonappdata}
		sRet = Replace(sRet, "{commonappdata}", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), 1, -1, CompareMethod.Text)
		'{commonappdata}>
		'<{ProgramData}
		sRet = Replace(sRet, "{ProgramData}", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), 1, -1, CompareMethod.Text)
		'{ProgramData}>
		'<{ProgramDataUser}
		sRet = Replace(sRet, "{ProgramDataUser}", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), 1, -1, CompareMethod.Text)
		'{ProgramDataUser}>
		'<{ProgramDataLocal}
		sRet = Replace(sRet, "{ProgramDataLocal}", Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), 1, -1, CompareMethod.Text)
		'{ProgramDataLocal}>
		'<{Desktop}
		sRet = Replace(sRet, "{Desktop}", Environment.GetFolderPath(Environment.SpecialFolder.Desktop), 1, -1, CompareMethod.Text)
		'{Desktop}>
		'<{CommonDocuments}
		sRet = Replace(sRet, "{CommonDocuments}", Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments), 1, -1, CompareMethod.Text)
		'{CommonDocuments}>
		'<{Documents}
		sRet = Replace(sRet, "{Documents}", Environment.GetFolderPath(Environment.SpecialFolder.Personal), 1, -1, CompareMethod.Text)
		'{Documents}>
		'<{CommonMusic}
		sRet = Replace(sRet, "{CommonMusic}", Environment.GetFolderPath(Environment.SpecialFolder.CommonMusic), 1, -1, CompareMethod.Text)
		'{CommonMusic}>
		'<{Music}
		sRet = Replace(sRet, "{Music}", Environment.GetFolderPath(Environment.SpecialFolder.MyMusic), 1, -1, CompareMethod.Text)
		'{Music}>
		'<{CommonVideos}
		sRet = Replace(sRet, "{CommonVideos}", Environment.GetFolderPath(Environment.SpecialFolder.CommonVideos), 1, -1, CompareMethod.Text)
		'{CommonVideos}>
		'<{Videos}
		sRet = Replace(sRet, "{Videos}", Environment.GetFolderPath(Environment.SpecialFolder.MyVideos), 1, -1, CompareMethod.Text)
		'{Videos}>
		'<{CommonPictures}
		sRet = Replace(sRet, "{CommonPictures}", Environment.GetFolderPath(Environment.SpecialFolder.CommonPictures), 1, -1, CompareMethod.Text)
		'{CommonPictures}>
		'<{Pictures}
		sRet = Replace(sRet, "{Pictures}", Environment.GetFolderPath(Environment.SpecialFolder.MyPictures), 1, -1, CompareMethod.Text)
		'{Pictures}>
		'<{System}
		sRet = Replace(sRet, "{System}", Environment.GetFolderPath(Environment.SpecialFolder.System), 1, -1, CompareMethod.Text)
		'{System}>
		'<{SystemX86}
		sRet = Replace(sRet, "{SystemX86}", Environment.GetFolderPath(Environment.SpecialFolder.SystemX86), 1, -1, CompareMethod.Text)
		'{SystemX86}>
		'<{Windows}
		sRet = Replace(sRet, "{Windows}", Environment.GetFolderPath(Environment.SpecialFolder.Windows), 1, -1, CompareMethod.Text)
		'{Windows}>
		'<{ExtraPath}
		sRet = Replace(sRet, "{ExtraPath}", CommandArgs.ExtraPath, 1, -1, CompareMethod.Text)
		'{ExtraPath}>
		'<{GetLocalHash}
		If InStr(sRet, "{GetLocalHash}", CompareMethod.Text) > 0 Then
			' Hashes the running executable itself, through RetMd5FileHashBase64.
			sRet = Replace(sRet, "{GetLocalHash}", RetMd5FileHashBase64(Assembly.GetEntryAssembly.Location), 1, -1, CompareMethod.Text)
		End If
		'{GetLocalHash}>
		'<{GetSetupPath}
		If InStr(sRet, "{GetSetupPath}", CompareMethod.Text) > 0 Then
			sRet = Replace(sRet, "{GetSetupPath}", Assembly.GetEntryAssembly.Location, 1, -1, CompareMethod.Text)
		End If
		'{GetSetupPath}>
		'<{Password}
		If InStr(sRet, "{Password}", CompareMethod.Text) > 0 Then
			' With a password, the tag becomes its AES encryption keyed by the setup name. Without
			' one, the tag is removed.
			If CommandArgs.Password = Nothing Then
				sRet = Replace(sRet, "{Password}", String.Empty, 1, -1, CompareMethod.Text)
			Else
				sRet = Replace(sRet, "{Password}", clsCrypto.AES.AES_Encrypt(CommandArgs.Password, CurrentConfig.SetupName), 1, -1, CompareMethod.Text)
			End If
		End If
		'{Password}>
		'<{SetupName}
		If InStr(sRet, "{SetupName}", CompareMethod.Text) > 0 Then
			sRet = Replace(sRet, "{SetupName}", CurrentConfig.SetupName, 1, -1, CompareMethod.Text)
		End If
		'{SetupName}>
		'<{UninstallPath}
		If InStr(sRet, "{UninstallPath}", CompareMethod.Text) > 0 Then
			sRet = Replace(sRet, "{UninstallPath}", String.Format("{0}\Uninstaller.exe", GetUninstallerDirectoryPath.TrimEnd("\"c)), 1, -1, CompareMethod.Text)
		End If
		'{UninstallPath}>
		'<{InstallUtil}
		If InStr(sRet, "{InstallUtil}", CompareMethod.Text) > 0 Then
			' Picks Framework64 on a 64-bit OS when that folder exists, and falls back to
			' Framework otherwise.
			If InstallUtilPath = Nothing Then
				Dim sWinRoot As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Windows), "Microsoft.NET")
				If Environment.Is64BitOperatingSystem Then
					sWinRoot = IO.Path.Combine(sWinRoot, "Framework64")
					If Not Directory.Exists(sWinRoot) Then sWinRoot = IO.Path.Combine(IO.Path.GetDirectoryName(sWinRoot), "Framework")
				Else
					sWinRoot = IO.Path.Combine(sWinRoot, "Framework")
				End If
				InstallUtilPath = IO.Path.Combine(sWinRoot, "v4.0.30319", "InstallUtil.exe")
			End If
			sRet = Replace(sRet, "{InstallUtil}", InstallUtilPath, 1, -1, CompareMethod.Text)
		End If
		'{InstallUtil}>
		'<{GetFileHash}
		If InStr(sRet, "{GetFileHash:", CompareMethod.Text) > 0 Then
			' Only the first {GetFileHash:path} tag is located, and every copy of that exact tag
			' is replaced. For "{GetFileHash:C:\a}", nStart is 1+13-1=13, the 0-based index of
			' "C". nEnd is 18, the 1-based position of "}". Substring(13, 4) then gives "C:\a".
			Dim nStart As Integer = InStr(sRet, "{GetFileHash:", CompareMethod.Text) + Len("{GetFileHash:") - 1
			Dim nEnd As Integer = InStr(nStart, sRet, "}", CompareMethod.Text)
			Dim sHashFile As String = sRet.Substring(nStart, nEnd - nStart - 1)
			' When the file is missing, the tag is left in the text as it was.
			If File.Exists(sHashFile) Then
				sRet = Replace(sRet, "{GetFileHash:" & sHashFile & "}", RetMd5FileHashBase64(sHashFile), 1, -1, CompareMethod.Text)
			End If
		End If
		'{GetFileHash}>
		'Tratamentos>
		Return sRet
	End Function
	''' <summary>
	''' {InstallSucess} is the only condition recognised. It returns the current bInstallSucess
	''' flag, and any other text gives False.
	''' </summary>
	Public Function FnTrataConditions(sInput As String) As Boolean
		If InStr(sInput, "{InstallSucess}", CompareMethod.Text) > 0 Then
			Return bInstallSucess
		End If
		Return False
	End Function
	''' <summary>
	''' Builds one report in this order: "Method: Title", the exception message, its stack lines,
	''' then the inner and second-inner messages, the inner stack and ExtraMsg. The report always
	''' goes to the console. A message box is shown only when bShowMsgBox is True. With no
	''' exception, only the title and ExtraMsg appear.
	''' </summary>
	Public Sub MsgErr(Title As String, ex As Exception, Optional ExtraMsg As String = Nothing, Optional bShowMsgBox As Boolean = True)
		Dim sMsgBoxMsg As String = Nothing
		Dim sStackTrace As String = Nothing
		Dim sInnerStackTrace As String = Nothing
		If ex IsNot Nothing Then
			sMsgBoxMsg = ex.Message & vbNewL2
			sStackTrace = GetExceptionInfo(ex)
			If sStackTrace <> Nothing Then
				sMsgBoxMsg = sMsgBoxMsg & sStackTrace & vbNewLine
			End If
			If ex.InnerException IsNot Nothing Then
				sInnerStackTrace = GetExceptionInfo(ex.InnerException)
				If sInnerStackTrace <> Nothing Then
					sInnerStackTrace = "InnerEx:" & vbNewLine & sInnerStackTrace
				End If
				sMsgBoxMsg = sMsgBoxMsg & ex.InnerException.Message & vbNewLine
				If ex.InnerException.InnerException IsNot Nothing Then
					sMsgBoxMsg = sMsgBoxMsg & ex.InnerException.InnerException.Message & vbNewLine
				End If
				If sInnerStackTrace <> Nothing Then
					sMsgBoxMsg = sMsgBoxMsg & sInnerStackTrace & vbNewLine
				End If
			End If
		End If
		If ExtraMsg <> Nothing Then
			sMsgBoxMsg = sMsgBoxMsg & ExtraMsg & vbNewL2
		End If
		sMsgBoxMsg = "Method: " & Title & vbNewLine & sMsgBoxMsg
		Console.WriteLine(sMsgBoxMsg)
		If bShowMsgBox Then MsgError(sMsgBoxMsg, "Erro", Nothing, Nothing)
	End Sub
	Public Function GetExceptionInfo(ex As Exception) As String
		Try
			Dim sRet As String = Nothing
			Dim code As Integer = Marshal.GetHRForException(ex)
			Dim st As StackTrace
			' For an AggregateException, the stack of its first inner exception is used.
			If TypeOf ex Is AggregateException Then
				st = New StackTrace(TryCast(ex, AggregateException).InnerException, True)
			Else
				st = New StackTrace(ex, True)
			End If
			Dim n As Integer = 0
			For Each sf As StackFrame In st.GetFrames
				' Only frames that carry file and line information are kept. Each kept frame adds
				' "Doc:" and "Lin:" lines and ends with a "¢" marker.
				If sf.GetFileLineNumber > 0 Then
					Dim FI As IO.FileInfo = New IO.FileInfo(sf.GetFileName)
					n = n + 1
					sRet = sRet & "Doc:" & vbTab & FI.Name.Replace(".vb", "") & vbNewLine
					Dim nLinha As Long = sf.GetFileLineNumber
					If nLinha > 0 Then
						sRet = sRet & "Lin:" & vbTab & CStr(nLinha) & vbNewLine & "¢"
					Else
						sRet = sRet & "¢"
					End If
				End If
			Next
			' With more than five frames, the text is split on the markers and only the first five
			' frames are kept. For example, seven frames give seven chunks plus an empty tail, the
			' tail is dropped, and chunks 0 to 4 are joined. With five or fewer frames, the
			' markers are simply removed.
			If n > 5 Then
				'<Volta PilhaDest
				Dim sLinha() As String = Split(sRet, "¢")
				If sLinha(sLinha.Length - 1) = Nothing Then
					Array.Resize(sLinha, sLinha.Length - 1)
				End If
				If sLinha.Length >= 5 Then
					sRet = Nothing
					For i = 0 To 4
						sRet = sRet & sLinha(i)
					Next
				End If
				'Volta PilhaDest>
			Else
				sRet = Replace(sRet, "¢", "")
			End If
			Return sRet
		Catch ex1 As Exception
			' A failure here is shown in a box and the function returns Nothing, so MsgErr then
			' leaves the stack part out.
			MsgError("Erro ao retornar Linha: " & ex1.Message, "Erro", Nothing, Nothing)
		End Try
		Return Nothing
	End Function

	''' <summary>
	''' Output layout: four bytes holding the original length as written by BitConverter, followed
	''' by the GZip data. For example, 100 input bytes give a buffer whose first four bytes decode
	''' to 100. UnZip reads this prefix to size its buffer.
	''' </summary>
	Public Function Zip(ByVal inData() As Byte) As Byte()
		Dim outMemoryStream As New MemoryStream()
		' leaveOpen is True, so the memory stream can still be read after the GZip stream is
		' disposed. Disposing the GZip stream flushes its final block.
		Using outZStream As New GZipStream(outMemoryStream, CompressionMode.Compress, True)
			outZStream.Write(inData, 0, inData.Length)
		End Using
		outMemoryStream.Position = 0
		Dim compressedData As Byte() = New [Byte](outMemoryStream.Length - 1) {}
		outMemoryStream.Read(compressedData, 0, compressedData.Length)
		Dim gZipBuffer As Byte() = New Byte(compressedData.Length + 3) {}
		Buffer.BlockCopy(compressedData, 0, gZipBuffer, 4, compressedData.Length)
		Buffer.BlockCopy(BitConverter.GetBytes(inData.Length), 0, gZipBuffer, 0, 4)
		Return gZipBuffer
	End Function
	Public Function UnZip(ByVal gZipBuffer() As Byte) As Byte()
		Using memstream As New MemoryStream()
			' The prefix written by Zip sets the exact size of the result. Decompressed data
			' longer than that prefix will not fit into the fixed-size MemoryStream.
			Dim dataLength As Integer = BitConverter.ToInt32(gZipBuffer, 0)
			memstream.Write(gZipBuffer, 4, gZipBuffer.Length - 4)
			Dim aBuffer = New Byte(dataLength - 1) {}
			memstream.Position = 0
			Using inZipStream As New GZipStream(memstream, CompressionMode.Decompress)
				' One Read may return less than the whole; CopyTo reads to the end of the data.
				Using outStream As New MemoryStream(aBuffer)
					inZipStream.CopyTo(outStream)
				End Using
			End Using
			Return aBuffer
		End Using
	End Function

	''' <summary>
	''' Pushes a nested dispatcher frame and queues ExitFrame at Background priority. Everything
	''' already queued at a higher priority, such as input and rendering, runs before the frame
	''' ends. It must be called on a thread that has a dispatcher.
	''' </summary>
	Public Sub DoEvents()
		Dim fr As New DispatcherFrame()
		Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Background, DirectCast(AddressOf ExitFrame, DispatcherOperationCallback), fr)
		Dispatcher.PushFrame(fr)
	End Sub
	Public Function ExitFrame(ByVal f As Object) As Object
		CType(f, DispatcherFrame).Continue = False
		Return Nothing
	End Function
	''' <summary>
	''' DBNull and blank or whitespace-only strings become Nothing. Every other value is returned
	''' unchanged.
	''' </summary>
	Public Function FnNulo(StrArg) As Object
		If IsDBNull(StrArg) OrElse String.IsNullOrWhiteSpace(StrArg) Then Return Nothing
		Return StrArg
	End Function
	''' <summary>
	''' DBNull, blank or non-numeric input gives 0. Numeric text is converted with the current
	''' culture, so "12.5" gives 12.5 where "." is the decimal separator.
	''' </summary>
	Public Function FnNuloZero(StrArg) As Double
		If IsDBNull(StrArg) OrElse String.IsNullOrWhiteSpace(StrArg) Then
			Return 0
		ElseIf IsNumeric(StrArg) Then
			Return CType(StrArg, Double)
		End If
		Return 0
	End Function
	Public Function ToPrettySize(value As Integer, Optional ByVal decimalPlaces As Integer = 0, Optional WithSpace As Boolean = False) As String
		Return ToPrettySize(CType(value, Long), decimalPlaces, WithSpace)
	End Function
	Private Const OneKb As Long = 1024
	Private Const OneMb As Long = OneKb * 1024
	Private Const OneGb As Long = OneMb * 1024
	Private Const OneTb As Long = OneGb * 1024
	Private Const OnePb As Long = OneTb * 1024
	''' <summary>
	''' Each as* variable holds the value in the unit it names. The thresholds are strictly greater
	''' than 1, so 1024 gives "1024B", while 1536 with one decimal gives "1.5KB" in the current
	''' culture's format.
	''' </summary>
	Public Function ToPrettySize(ByVal value As Long, Optional ByVal decimalPlaces As Integer = 0, Optional WithSpace As Boolean = False) As String
		Dim asPb = Math.Round(CDbl(value) / OnePb, decimalPlaces)
		Dim asTb = Math.Round(CDbl(value) / OneTb, decimalPlaces)
		Dim asGb = Math.Round(CDbl(value) / OneGb, decimalPlaces)
		Dim asMb = Math.Round(CDbl(value) / OneMb, decimalPlaces)
		Dim asKb = Math.Round(CDbl(value) / OneKb, decimalPlaces)

		' The two branches differ only in the space before the unit. For example, 1048576 gives
		' asMb = 1, which is not above 1, so the result is "1024KB", or "1024 KB" with WithSpace.
		If WithSpace Then
			Return If(asPb > 1, String.Format("{0} PB", asPb),
			If(asTb > 1, String.Format("{0} TB", asTb),
			If(asGb > 1, String.Format("{0} GB", asGb),
			If(asMb > 1, String.Format("{0} MB", asMb),
			If(asKb > 1, String.Format("{0} KB", asKb),
			String.Format("{0} B", Math.Round(CDbl(value), decimalPlaces)))))))
		Else
			Return If(asPb > 1, String.Format("{0}PB", asPb),
			If(asTb > 1, String.Format("{0}TB", asTb),
			If(asGb > 1, String.Format("{0}GB", asGb),
			If(asMb > 1, String.Format("{0}MB", asMb),
			If(asKb > 1, String.Format("{0}KB", asKb),
			String.Format("{0}B", Math.Round(CDbl(value), decimalPlaces)))))))
		End If
	End Function
	Public Function ToImageSource(icon As System.Drawing.Icon) As ImageSource
		' Builds a WPF bitmap from the icon's handle at its own size. The icon must not be
		' disposed before this call.
		Return System.Windows.Interop.Imaging.CreateBitmapSourceFromHIcon(icon.Handle, Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions())
	End Function
	''' <summary>
	''' Removes the nine characters that Windows forbids in file names. For example, "a:b?.txt"
	''' becomes "ab.txt".
	''' </summary>
	Public Function FnTrataName(sInput As String) As String
		Dim aInvalidChars() = "\/:*?""<>|".ToCharArray
		For Each cInvalid As Char In aInvalidChars
			sInput = Replace(sInput, cInvalid, "", 1, -1, CompareMethod.Text)
		Next
		Return sInput
	End Function

	''' <summary>
	''' Holds whichever ran last: the regsvr32 exit code set by TryRegOrUnRegCom, or the new count
	''' set by IncrementSharedFilesOrDLL.
	''' </summary>
	Public ReadOnly Property nLastResultRegSharedDll As Integer
		Get
			Return m_LastResult
		End Get

	End Property
	Private m_LastResult As Integer
	''' <summary>
	''' sFileName is ByRef, so the caller gets back the name with slashes normalised. The result is
	''' True only when the last regsvr32 run exited with 0. When neither regsvr32 exists, the result
	''' stays -1 and the function returns False.
	''' </summary>
	Public Function TryRegOrUnRegCom(ByRef sFileName As String, Optional bReg As Boolean = True) As Boolean
		Try
			m_LastResult = -1
			sFileName = Replace(sFileName, "/", "\", 1, -1, CompareMethod.Text)
			sFileName = Replace(sFileName, "\\", "\", 1, -1, CompareMethod.Text)
			' The quotes keep paths with spaces intact. "/s" suppresses regsvr32's dialogs, and
			' "/u" asks it to unregister.
			Dim sIn As String = """" & Trim(sFileName) & """" & IIf(bReg, " /s", " /u /s")
			If File.Exists(sPathReg86) Then
				m_LastResult = ProcStartRegsvr32(sPathReg86, sIn)
				' A nonzero exit from the first regsvr32 makes the function try the other one. Its
				' exit code then replaces the first.
				If nLastResultRegSharedDll <> 0 AndAlso File.Exists(sPathReg) Then
					m_LastResult = ProcStartRegsvr32(sPathReg, sIn)
				End If
			ElseIf File.Exists(sPathReg) Then
				m_LastResult = ProcStartRegsvr32(sPathReg, sIn)
				If nLastResultRegSharedDll <> 0 AndAlso File.Exists(sPathReg86) Then
					m_LastResult = ProcStartRegsvr32(sPathReg86, sIn)
				End If
			End If
			Return nLastResultRegSharedDll = 0
		Catch ex As Exception
			' Unless running silently, the user is asked whether to retry. A Yes calls the whole
			' function again with the same arguments.
			If Not mShared.CommandArgs.bSilent AndAlso MsgQuestion("Erro ao registrar: " & IO.Path.GetFileName(sFileName) & vbNewL2 & ex.Message & vbNewLine & vbNewLine & "Deseja tentar novamente?", "Registro com erro", Nothing, Nothing) = MessageBoxResult.Yes Then
				Return TryRegOrUnRegCom(sFileName, bReg)
			End If
		End Try
		Return False
	End Function
	''' <summary>
	''' Starts regsvr32 with no window and blocks until it exits, returning its exit code.
	''' </summary>
	Private Function ProcStartRegsvr32(sReg As String, args As String) As Integer
		Using OC As Process = Process.Start(New ProcessStartInfo(sReg, args) With {
							.UseShellExecute = False, .CreateNoWindow = True, .RedirectStandardOutput = True
						})
			OC.WaitForExit()
			Return OC.ExitCode
		End Using
	End Function
	''' <summary>
	''' Keeps a per-file reference count in the registry. The key is opened for writing once and
	''' cached in RegKeySharedDll. Every exception is swallowed, so a failure leaves the count
	''' unchanged and m_LastResult as it was.
	''' </summary>
	Public Sub IncrementSharedFilesOrDLL(sFileName As String, nValue As Integer)
		Try
			If RegKeySharedDll Is Nothing Then
				RegKeySharedDll = Registry.LocalMachine.OpenSubKey(SharedFilesKey, True)
				If RegKeySharedDll Is Nothing Then
					RegKeySharedDll = Registry.LocalMachine.CreateSubKey(SharedFilesKey)
				End If
			End If
			If RegKeySharedDll IsNot Nothing Then
				' "NOVAL" is the default returned when the value is absent. A new counter is
				' written only for a positive nValue. Otherwise the result is 0 and nothing is
				' stored.
				If CStr(RegKeySharedDll.GetValue(sFileName, "NOVAL")) = "NOVAL" Then
					If nValue > 0 Then
						RegKeySharedDll.SetValue(sFileName, nValue, RegistryValueKind.DWord)
						m_LastResult = nValue
					Else
						m_LastResult = 0
					End If
				Else
					' Stored and new totals are both clamped at 0. For example, a stored 2 with
					' nValue -1 gives 1, which is written back. A stored 1 with -1 gives 0, and
					' the value is deleted.
					Dim n As Long = FnNuloZero(RegKeySharedDll.GetValue(sFileName, 0))
					If n < 0 Then n = 0
					n = n + nValue
					If n < 0 Then n = 0
					m_LastResult = CInt(n)
					If n < 1 Then
						Try
							RegKeySharedDll.DeleteValue(sFileName)
						Catch ex As Exception

						End Try
					Else
						RegKeySharedDll.SetValue(sFileName, n, RegistryValueKind.DWord)
					End If
				End If
			End If

		Catch ex As Exception

		End Try
	End Sub
	Private RegKeySharedDll As RegistryKey
	''' <summary>
	''' Runs "dotnet --list-runtimes" and looks for a line containing "NETCore" whose major version
	''' equals major. When dotnet cannot be started, Process.Start throws. That particular HResult
	''' gives False without a message, and any other error shows a box.
	''' </summary>
	Public Function CheckDotNetCoreVersionExists(major As Integer) As Boolean
		Try
			Dim oProc As Process = Process.Start(New ProcessStartInfo("dotnet", "--list-runtimes") With {
							.UseShellExecute = False, .RedirectStandardOutput = True
						})
			' The output is read before waiting, so a full pipe cannot block dotnet.
			Dim sOutput As String = oProc.StandardOutput.ReadToEnd
			oProc.WaitForExit()
			If oProc.ExitCode = 0 Then
				Using oReader As StreamReader = oProc.StandardOutput
					If sOutput <> Nothing AndAlso sOutput.Length > 0 Then
						' Splitting on both CR and LF with empty entries removed yields one line
						' per runtime.
						Dim sLines() As String = sOutput.Split(Environment.NewLine.ToArray, StringSplitOptions.RemoveEmptyEntries)
						For Each sLine As String In sLines
							If sLine.Contains("NETCore") Then
								' The major number at the first digit of a matching line is
								' compared. For "Microsoft.NETCore.App 10.0.1 [...]" it is 10.
								' When it differs, the next line is tried.
								For Each [cChar] As Char In sLine
									If Char.IsDigit([cChar]) Then
										If Integer.Parse(sLine.Substring(sLine.IndexOf([cChar])).Split("."c)(0)) <> major Then
											Exit For
										End If
										Return True
									End If
								Next
							End If
						Next
					End If
				End Using
			End If
		Catch ex As Exception
			If ex.HResult = -2147467259 Then
				Return False
			End If
			MsgError("Erro ao verificar .Net Core Version" & vbNewL2 & ex.Message & vbNewL2 & CStr(ex.HResult) & vbNewL2 & ex.StackTrace, "CheckDotNetCoreVersionExists", Nothing, Nothing)
		End Try
		Return False
	End Function
	''' <summary>
	''' Returns the whole raw runtime list, but only when it mentions "NETCore". Otherwise it
	''' returns Nothing. CheckRequiredDotNetCoreVersion shows this list to the user.
	''' </summary>
	Public Function ReturnExistingDotNetCoreVersion() As String
		Try
			Dim oProc As Process = Process.Start(New ProcessStartInfo("dotnet", "--list-runtimes") With {
							.UseShellExecute = False, .RedirectStandardOutput = True, .CreateNoWindow = True
						})
			' The output is read before waiting, so a full pipe cannot block dotnet.
			Dim sOutput As String = oProc.StandardOutput.ReadToEnd
			oProc.WaitForExit()
			If oProc.ExitCode = 0 Then
				Using oReader As StreamReader = oProc.StandardOutput
					If sOutput <> Nothing AndAlso sOutput.Length > 0 AndAlso sOutput.Contains("NETCore") Then
						Return sOutput
					End If
				End Using
			End If
		Catch ex As Exception
			If ex.HResult = -2147467259 Then
				Return Nothing
			End If
			MsgError("Erro ao verificar .Net Core Version" & vbNewL2 & ex.Message & vbNewL2 & CStr(ex.HResult), "ReturnExistingDotNetCoreVersion", Nothing, Nothing)
		End Try
		Return Nothing
	End Function
	''' <summary>
	''' versions is a comma list of majors such as "6,8". Each is checked in turn and the first one
	''' found gives True. Entries that are not numeric become 0 and are skipped, while "6.0" counts
	''' as 6. When none is found, the user is told "6 ou 8" is required and shown the installed
	''' list, or "Nenhuma", and the result is False.
	''' </summary>
	Public Function CheckRequiredDotNetCoreVersion(versions As String) As Boolean
		Try
			Dim aVersions() As String = versions.Split(","c)
			Dim sInstalled As String
			For Each sVersion As String In aVersions
				Dim nVersion As Double = FnNuloZero(sVersion)
				If nVersion > 0 AndAlso CheckDotNetCoreVersionExists(CInt(nVersion)) Then
					Return True
				End If
			Next
			sInstalled = ReturnExistingDotNetCoreVersion()
			If sInstalled = Nothing Then
				sInstalled = "Nenhuma"
			End If
			If aVersions.Length > 1 Then
				versions = String.Join(" ou ", aVersions)
			End If
			MsgExclamation(String.Format("A versão do .NET Core {0} é requerida.{1}Versões instaladas atualmente:{2}{3}", versions, vbNewL2, vbNewLine, sInstalled), Nothing, Nothing, Nothing)
			Return False
		Catch ex As Exception
			If ex.HResult = -2147467259 Then
				Return CBool(CStr(Nothing))
			End If
			MsgError("Erro ao verificar .Net Core Version" & vbNewL2 & ex.Message & vbNewL2 & CStr(ex.HResult), "CheckRequiredDotNetCoreVersion", Nothing, Nothing)
		End Try
		Return False
	End Function

	''' <summary>
	''' Every property is filled by the shared constructor on the first access to any member. Later
	''' changes, such as the ExtraPath rewrite in FnTrataTags, are seen by all readers.
	''' </summary>
	Public NotInheritable Class CommandArgs
		Public Shared Property bSilent As Boolean
		Public Shared Property Password As String
		Public Shared Property MasterMode As Boolean
		Public Shared Property ExtraPath As String
		Public Shared Property bDebug As Boolean
		Public Shared Property DelPath As String
		Public Shared Property NoWin As Boolean
		Public Shared Property WaitTime As Integer
		Public Shared Property RunAfterSetup As String
		Public Shared Property RunAfterSetupArgs As String
		Public Shared Property RunAfterSetup2 As String
		Public Shared Property RunAfterSetup2Args As String
		Public Shared Property DebugInstaller As Boolean
		Public Shared Property PIDWait As Integer
		Public Shared Property RunAfterList As List(Of clsRunAfter)
		Shared Sub New()
			' The raw command line is split on "/", so no value can contain a slash. One leading
			' and one trailing quote around the whole line are removed first.
			Dim sCommand As String = Command()
			If Left(sCommand, 1) = """" Then
				sCommand = Right(sCommand, sCommand.Length - 1)
			End If
			If Right(sCommand, 1) = """" Then
				sCommand = Left(sCommand, sCommand.Length - 1)
			End If
			If sCommand <> Nothing Then
				Dim sArgLower As String
				For Each sArg As String In Split(sCommand, "/")
					sArg = Trim(sArg)
					sArgLower = LCase(sArg)
					If sArgLower = "silent" Then
						bSilent = True
					ElseIf InStr(sArgLower, "Password=", CompareMethod.Text) > 0 Then
						Password = Right(sArg, sArg.Length - "Password=".Length)
					ElseIf InStr(sArgLower, "PIDWait=", CompareMethod.Text) > 0 Then
						PIDWait = CInt(FnNuloZero(Right(sArg, sArg.Length - "PIDWait=".Length)))
					ElseIf InStr(sArgLower, "ExtraPath=", CompareMethod.Text) > 0 Then
						ExtraPath = Right(sArg, sArg.Length - "ExtraPath=".Length)
					ElseIf sArgLower = "debug" Then
						bDebug = True
					ElseIf sArgLower = "DebugInstaller".ToLower Then
						DebugInstaller = True
					ElseIf sArgLower = "nowin" Then
						NoWin = True
					ElseIf InStr(sArgLower, "DelPath=", CompareMethod.Text) > 0 Then
						DelPath = Right(sArg, sArg.Length - "DelPath=".Length)
					ElseIf InStr(sArgLower, "WaitTime=", CompareMethod.Text) > 0 Then
						WaitTime = CInt(FnNuloZero(Right(sArg, sArg.Length - "WaitTime=".Length)))
						' An explicit 0, or text that is not a number, becomes 1. WaitTime is 0
						' only when the argument is absent.
						If WaitTime = 0 Then
							WaitTime = 1
						End If
					ElseIf InStr(sArgLower, "RunAfterSetup=", CompareMethod.Text) > 0 Then
						RunAfterSetup = CStr(FnNulo(Right(sArg, sArg.Length - "RunAfterSetup=".Length)))
					ElseIf InStr(sArgLower, "RunAfterSetupArgs=", CompareMethod.Text) > 0 Then
						RunAfterSetupArgs = CStr(FnNulo(Right(sArg, sArg.Length - "RunAfterSetupArgs=".Length)))
					ElseIf InStr(sArgLower, "RunAfterSetup2=", CompareMethod.Text) > 0 Then
						RunAfterSetup2 = CStr(FnNulo(Right(sArg, sArg.Length - "RunAfterSetup2=".Length)))
					ElseIf InStr(sArgLower, "RunAfterSetup2Args=", CompareMethod.Text) > 0 Then
						RunAfterSetup2Args = CStr(FnNulo(Right(sArg, sArg.Length - "RunAfterSetup2Args=".Length)))
					ElseIf InStr(sArgLower, "RunAfterList=", CompareMethod.Text) > 0 Then
						Dim sRunAfterList As String = CStr(FnNulo(Right(sArg, sArg.Length - "RunAfterList=".Length)))
						If Not String.IsNullOrWhiteSpace(sRunAfterList) Then
							Try
								' The value is hex-encoded XML for a list of clsRunAfter. Bad hex
								' or bad XML leaves RunAfterList as Nothing.
								RunAfterList = XML.NewDeSerialize(Of List(Of clsRunAfter))(HexStringToByteArray(sRunAfterList.Trim))
							Catch ex As Exception

							End Try
						End If
					End If
				Next
			End If
			' The log sits next to the running executable. In debug mode any old log is deleted,
			' so each run starts a fresh file for acLog.
			sFileLog = IO.Path.Combine(IO.Path.GetDirectoryName(Assembly.GetEntryAssembly.Location), "_LogSetup.txt")
			If bDebug AndAlso File.Exists(sFileLog) Then
				File.Delete(sFileLog)
			End If
		End Sub
	End Class

	''' <summary>
	''' One program to run after setup, with its arguments, as deserialised from the RunAfterList
	''' argument.
	''' </summary>
	Public Class clsRunAfter
		Public Property File As String
		Public Property Args As String
	End Class
End Module
