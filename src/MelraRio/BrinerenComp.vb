' Builds an installer or uninstaller executable by generating a small VB launcher as source text
' and compiling it with the VB CodeDOM provider. FnCompile clears a temp folder, fills it with
' resources (MelraRio.dll, a zip of the files to install, a gzipped licence, a zipped icon and a
' zipped serialized configuration), writes the launcher source and compiles it. For an installer,
' FnZipFiles first turns each configured file group into FileOrganizer entries, using
' AddSubDirAndFiles for subfolders. FnCompile then numbers each non-empty entry and stores its
' files under that number in the zip. CurrentConfig is shared state that both functions change,
' and GeneratedAsm links an in-process debug installer run to a later uninstaller build.
Imports System.CodeDom.Compiler
Imports System.IO
Imports System.IO.Compression
''' <summary>
''' Each instance holds one provider pinned to the v4.0 compiler. Set bUninstallCreation before
''' calling FnCompile, because it decides which executable is built and which resources are
''' gathered.
''' </summary>
Public Class BrinerenComp
    Dim CResults As CompilerResults
    Dim CParams As CompilerParameters
    ''' <summary>
    ''' Compiler settings handed to the provider constructor, so they must be filled before the
    ''' provider is created in New.
    ''' </summary>
    Dim providerOptions As New Dictionary(Of String, String)
    Dim CodeProvider As VBCodeProvider
    Public bUninstallCreation As Boolean 'se true, indica que é a geração do programa de desinstalação de um instalador
    ''' <summary>
    ''' Starts empty and is replaced by the result's error collection only when a compile fails, so
    ''' after a successful call it still holds whatever it held before.
    ''' </summary>
    Property CompilerErrors As CompilerErrorCollection = New CompilerErrorCollection
    Public Sub New()
        providerOptions.Add("CompilerVersion", "v4.0")
        CodeProvider = New VBCodeProvider(providerOptions)
    End Sub

    ''' <summary>
    ''' Returns True only after a compile with no errors. It returns False when CurrentConfig is
    ''' missing, when FnZipFiles fails, when the compile reports errors, or when an exception is
    ''' caught. Besides building the output, it changes CurrentConfig (SetupName, SetupVersion, and
    ''' the registration lists through FnZipFiles). Once the Try is entered, the Finally block
    ''' removes the temp folder on every path.
    ''' </summary>
    Function FnCompile() As Boolean
        If CurrentConfig Is Nothing Then
            Console.WriteLine("CurrentConfig não informado!")
            Return False
        End If
        Dim Linha As Integer
        Dim TempDir As String = GetBrinerenSetupTempFolder()
        Dim uninstallDirPath As String = Nothing
        Try
            If bUninstallCreation Then
                ' An uninstaller build works in its own subfolder of the setup temp folder.
                TempDir = Path.Combine(TempDir, "Uninstall")
            End If
            ' The folder is wiped so that files from an earlier build are not embedded again. The
            ' zip below is opened in Update mode, which would add to an existing archive rather
            ' than start a new one.
            If Directory.Exists(TempDir) Then
                Directory.Delete(TempDir, True)
            End If
            If Not Directory.Exists(TempDir) Then
                Directory.CreateDirectory(TempDir)
                acLog("FnCompile: " & TempDir)
            End If
            If bUninstallCreation Then
                ' This first holds the uninstaller folder, which is created if missing, and is
                ' then reused for the full executable path. The trailing backslash is trimmed so
                ' exactly one separator comes before Uninstaller.exe.
                uninstallDirPath = GetUninstallerDirectoryPath()
                If Not Directory.Exists(uninstallDirPath) Then
                    Directory.CreateDirectory(uninstallDirPath)
                End If
                uninstallDirPath = GetUninstallerDirectoryPath.TrimEnd("\") & "\Uninstaller.exe"
            Else
                ' The setup name is the file name of the output path, e.g. C:\out\Setup.exe gives
                ' Setup.exe.
                CurrentConfig.SetupName = System.IO.Path.GetFileName(CurrentConfig.OutPutFile)
                ' An empty version is not incremented: it gets the default below.
                If CurrentConfig.AutoIncrementSetupVersion AndAlso CurrentConfig.SetupVersion <> Nothing Then
                    ' Carries at 9999 per part, e.g. 1.2.9999.9999 becomes 1.3.0.0. Missing parts
                    ' of a two- or three-part version read as -1 and become 0, e.g. 1.2 gives
                    ' 1.2.0.0.
                    Dim VerActual As New Version(CurrentConfig.SetupVersion)
                    Dim Rev As Long = VerActual.Revision + 1
                    Dim Build As Long = Math.Max(VerActual.Build, 0)
                    Dim Minor As Long = VerActual.Minor
                    Dim Major As Long = VerActual.Major
                    If Rev > 9999 Then
                        Rev = 0
                        Build += 1
                        If Build > 9999 Then
                            Build = 0
                            Minor += 1
                            If Minor > 9999 Then
                                Minor = 0
                                Major += 1
                            End If
                        End If
                    End If
                    ' The version is rebuilt from four numbers, so the stored string always has
                    ' four parts, e.g. 2.0.5 becomes 2.0.5.0.
                    VerActual = New Version(CInt(Major), CInt(Minor), CInt(Build), CInt(Rev))
                    CurrentConfig.SetupVersion = VerActual.ToString
                End If
            End If
            ' This runs for both kinds of build. An uninstaller keeps the version CurrentConfig
            ' already holds, because the increment above runs only for installers.
            If CurrentConfig.SetupVersion = Nothing Then
                CurrentConfig.SetupVersion = "1.0.0.0"
            End If

            ' NewConfig is what gets serialized into the launcher. The assembly attributes written
            ' further down still read CurrentConfig.
            Dim NewConfig As BrinerenSetupConfig = CurrentConfig.CloneWithoutFileGroup
            Dim ManifestTempPath As String = Nothing
            Dim Icon As String = Nothing
            ' A fresh parameter object on each call keeps references and resources from an earlier
            ' compile out of this one.
            CParams = New CompilerParameters
            If bUninstallCreation Then
                ' These flags travel inside Config.bin, which is serialized further down, so the
                ' uninstaller's embedded configuration is marked for uninstall mode.
                NewConfig.IsInUnInstallMode = True
                NewConfig.IsInInstallMode = False
                ' When this runs inside an installer, the uninstaller takes MelraRio.dll from that
                ' installer's own resources. GeneratedAsm is set after compiling when a debug build
                ' runs in-process.
                If GeneratedAsm Is Nothing Then 'a referencia para esse instalador no desinstalador 
                    GeneratedAsm = System.Reflection.Assembly.GetEntryAssembly
                End If
1000:           Dim str As IO.Stream = GeneratedAsm.GetManifestResourceStream("MelraRio.dll")
                If str Is Nothing Then
                    MsgExclamation("str is Nothing!")
                End If
1010:           Using fs As FileStream = File.Open(TempDir & "\MelraRio.dll", FileMode.OpenOrCreate)
1020:               str.CopyTo(fs)
                End Using
1030:           CParams.ReferencedAssemblies.Add(TempDir & "\MelraRio.dll")
                CParams.EmbeddedResources.Add(TempDir & "\MelraRio.dll")
            Else
                ' The generated resolver looks up a resource named MelraRio.dll, and the embedded
                ' resource takes its name from the file name.
                CParams.ReferencedAssemblies.Add(System.Reflection.Assembly.GetExecutingAssembly.Location)
                CParams.EmbeddedResources.Add(System.Reflection.Assembly.GetExecutingAssembly.Location)
            End If
            ' This is a separate check from the one above. In installer mode the file payload is
            ' built here, after the library reference has been chosen.
            If Not bUninstallCreation Then
                acLog("bUninstallCreation: " & bUninstallCreation)
                Dim ZipPath As String = TempDir & "\Files.zip"
                NewConfig.IsInInstallMode = True
                If NewConfig.Password <> Nothing Then
                    ' Only a non-empty password is passed to clsCrypto.AES.AES_Encrypt, with the
                    ' config Guid string as the first argument. The result replaces the password
                    ' in NewConfig before it is serialized.
                    NewConfig.Password = clsCrypto.AES.AES_Encrypt(NewConfig.Guid.ToString, NewConfig.Password)
                End If
                If CurrentConfig.Files.Count > 0 Then
                    ' The list is reset so that each compile starts empty, because FnZipFiles only
                    ' appends to it.
                    ListaFilesToZip = New List(Of FileOrganizer)
                    ' FnZipFiles fails only when it catches an exception. Missing files or folders
                    ' are reported and skipped there. Returning here still runs the Finally
                    ' cleanup.
                    If Not FnZipFiles() Then Return False
                    ' Counts source files across all organizers, e.g. organizers with 3 and 2
                    ' files give 5. This total drives the progress messages.
                    Dim TotalFiles As Integer = ListaFilesToZip.Sum(Function(x) x.Source.Count)
                    Console.WriteLine($"Total de {TotalFiles} para serem Zipados.")
                    If TotalFiles > 0 Then
                        ' fk numbers only the organizers that have files, starting at 1. Each
                        ' number is both the folder prefix inside the zip and InstallFile.File,
                        ' which ties the zipped files to their target folders.
                        Dim fk As Integer = 0
                        Using FS As IO.Compression.ZipArchive = IO.Compression.ZipFile.Open(ZipPath, IO.Compression.ZipArchiveMode.Update)
                            For Each Fi In ListaFilesToZip
                                If Fi.Source.Count Then ' solo presentar la información de cada fichero si hay algo que archivar
                                    fk += 1
                                    Dim InstallFile As New BrinerenFilesInstall
                                    InstallFile.File = fk
                                    ' The target folders are joined with ";" and the last
                                    ' character is then cut off, e.g. Dirs {"C:\App", "D:\App"}
                                    ' gives "C:\App;D:\App".
                                    Dim DString As String = Nothing
                                    For Each itm In Fi.Dirs
                                        DString &= itm & ";"
                                    Next
                                    DString = Left(DString, DString.Length - 1)
                                    InstallFile.Dirs = DString
                                    NewConfig.InstallFiles.Add(InstallFile)
                                    For Each Filetoadd In Fi.Source
                                        ' Entries are named by organizer number and file name,
                                        ' e.g. C:\src\a.dll in organizer 2 is stored as 2\a.dll.
                                        ' The source folder is not kept.
                                        FS.CreateEntryFromFile(Filetoadd, fk & "\" & Path.GetFileName(Filetoadd))
                                        Linha += 1
                                        Console.WriteLine($"Compactando arquivos: {Linha} de {TotalFiles}")
                                        ' The cursor moves up one line so that the next progress
                                        ' message overwrites this one. The call after the loop
                                        ' moves it back down past the final message.
                                        Console.SetCursorPosition(0, Console.CursorTop - 1)
                                    Next
                                End If
                            Next
                        End Using
                        Console.SetCursorPosition(0, Console.CursorTop + 1)
                    End If
                    'Contar total de arquivos (Files/ Dir)
                    NewConfig.FileCount = ListaFilesToZip.Sum(Function(x) x.Source.Count * x.Dirs.Count)
                End If
                ' The zip exists only if at least one file was added. With no files, no payload
                ' resource is embedded.
                If File.Exists(ZipPath) Then
                    CParams.EmbeddedResources.Add(ZipPath)
                End If
            Else
2010:           NewConfig.AppIcon = Nothing
                Dim str As IO.Stream = System.Reflection.Assembly.GetEntryAssembly.GetManifestResourceStream("Icon.ico")
                If str IsNot Nothing Then
                    Dim IconPath As String = TempDir & "\icon.ico"
                    Using ms As New MemoryStream()
                        str.CopyTo(ms)
                        File.WriteAllBytes(IconPath, UnZip(ms.ToArray))
                    End Using
                    NewConfig.AppIcon = IconPath
                End If
                ' The uninstaller is written to the uninstaller folder path built earlier. An
                ' installer keeps the configured output path.
                NewConfig.OutPutFile = uninstallDirPath
            End If
            If Not bUninstallCreation Then
                ' The licence is embedded only when a path is set and the file exists; otherwise
                ' it is silently left out. It is gzip-compressed into Licence.gzip.
                If NewConfig.PathLicence <> Nothing Then
                    If File.Exists(NewConfig.PathLicence) Then
                        Using fs As FileStream = File.Open(NewConfig.PathLicence, FileMode.Open, FileAccess.Read, FileShare.Read)
                            If File.Exists(TempDir & "\Licence.gzip") Then File.Delete(TempDir & "\Licence.gzip")
                            Using fs2 As FileStream = File.Open(TempDir & "\Licence.gzip", FileMode.OpenOrCreate)
                                ' With leaveOpen set to False, disposing the gzip stream also
                                ' closes the target file, so the compressed data is complete
                                ' before the resource is added.
                                Using zp As New IO.Compression.GZipStream(fs2, IO.Compression.CompressionMode.Compress, False)
                                    fs.CopyTo(zp)
                                End Using
                            End Using
                        End Using
                        CParams.EmbeddedResources.Add(TempDir & "\Licence.gzip")
                    End If
                End If
            End If
            ' In an uninstaller build, AppIcon is Nothing unless the icon resource was found.
            ' File.Exists returns False for Nothing, so no icon option is added then.
            If bUninstallCreation OrElse NewConfig.AppIcon <> Nothing Then
                If File.Exists(NewConfig.AppIcon) Then
                    ' An installer accepts only a .ico file, compared without regard to case. Any
                    ' other image type gets neither a win32icon option nor an embedded icon.
                    If bUninstallCreation OrElse LCase(Path.GetExtension(NewConfig.AppIcon)) = ".ico" Then
                        ' The trailing space keeps this option apart from the manifest option in
                        ' Params, and the quotes keep a path with spaces in one option.
                        Icon = "/win32icon:""" & NewConfig.AppIcon & """ "
                        If bUninstallCreation = False Then
                            ' The icon is stored zipped under the name Icon.ico. A later
                            ' uninstaller build reads that resource from its entry assembly and
                            ' unzips it at the icon step above.
                            File.WriteAllBytes(TempDir & "\Icon.ico", Zip(File.ReadAllBytes(NewConfig.AppIcon)))
                            CParams.EmbeddedResources.Add(TempDir & "\Icon.ico")
                        End If
                    End If
                End If
            End If
            ' The manifest comes from a resource named after the running assembly with
            ' .app.manifest appended. It is copied to the temp folder so the compiler can read it
            ' from a file.
            If NewConfig.RequiresAdministrator Then
                Using s = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream($"{System.Reflection.Assembly.GetExecutingAssembly.GetName.Name}.app.manifest")
3000:               Using sr = New StreamReader(s)
                        ManifestTempPath = TempDir & "\app.manifest"
3010:                   File.WriteAllText(ManifestTempPath, sr.ReadToEnd)
                    End Using
                End Using
                If ManifestTempPath <> Nothing AndAlso File.Exists(ManifestTempPath) Then
                    ManifestTempPath = "/win32manifest:""" & ManifestTempPath & """ "
                End If
            End If
            ' Joins the two options with a single space after trimming, e.g. an icon and a
            ' manifest give /win32icon:"a.ico" /win32manifest:"b.manifest". With neither, Params
            ' is empty.
            Dim Params As String = Trim(Trim(Icon) & " " & Trim(ManifestTempPath))
            Dim OutPutDir As String = Path.GetDirectoryName(NewConfig.OutPutFile)
            If Not Directory.Exists(OutPutDir) Then
                Directory.CreateDirectory(OutPutDir)
            End If
            ' Any existing output is deleted first so that it is fully replaced by the new
            ' compile.
            If File.Exists(NewConfig.OutPutFile) Then File.Delete(NewConfig.OutPutFile)
            ' winexe builds a Windows program with no console window, and anycpu lets it run as 32
            ' or 64 bit.
            CParams.CompilerOptions = "/platform:anycpu /optimize /target:winexe " & Params
            CParams.GenerateInMemory = False
            CParams.GenerateExecutable = True
            CParams.IncludeDebugInformation = CommandArgs.DebugInstaller
            CParams.OutputAssembly = NewConfig.OutPutFile
            ' Must match the module name written below.
            CParams.MainClass = "Mod1"

            Dim sb As New Text.StringBuilder("")
            sb.Append("Imports System" & vbNewLine)
            sb.Append("Imports System.Reflection" & vbNewLine)
            sb.Append("Imports System.Diagnostics" & vbNewLine)
            sb.Append("Imports Microsoft.VisualBasic" & vbNewLine)
            sb.Append("Imports System.Runtime.InteropServices" & vbNewLine)
            ' The configuration is serialized only at this point, after every change to NewConfig
            ' (InstallFiles, FileCount, AppIcon, OutPutFile, Password), so the embedded Config.bin
            ' holds the final values.
            Dim SerializePath As String = TempDir & "\Config.bin"
            File.WriteAllBytes(SerializePath, Zip(XML.NewSerialize(NewConfig)))
            CParams.EmbeddedResources.Add(SerializePath)
            If CommandArgs.bDebug Then
                If bUninstallCreation Then
                    MsgExclamation(XML.NewSerializeToText(NewConfig, True), "Serialization XML Uninstall")
                Else
                    MsgExclamation(XML.NewSerializeToText(NewConfig, True), "Serialization XML Install")
                End If
            End If
            ' The assembly attributes come from CurrentConfig, so they carry the version chosen
            ' above.
            sb.Append("<Assembly: GuidAttribute(""" & CurrentConfig.Guid.ToString & """)> " & vbCrLf)
            sb.Append("<Assembly: AssemblyVersion(""" & CurrentConfig.SetupVersion & """)> " & vbCrLf)
            sb.Append("<Assembly: AssemblyFileVersion(""" & CurrentConfig.SetupVersion & """)> " & vbCrLf)
            sb.Append("<Assembly: AssemblyTitle(""" & CurrentConfig.AppName & """)> " & vbCrLf)
            sb.Append("<Assembly: AssemblyProduct(""" & CurrentConfig.AppName & """)> " & vbCrLf)
            sb.Append("<Assembly: AssemblyCopyright(""Copyright @  " & Now.Year & """)>" & vbCrLf)
            If CurrentConfig.CompanyName <> Nothing Then sb.Append("<Assembly: AssemblyCompany(""" & CurrentConfig.CompanyName & """)> " & vbCrLf)


            sb.Append("Module Mod1" & vbCrLf & vbCrLf)
            sb.Append("Sub Main()" & vbCrLf)
            ' The handler is registered before acStart runs. acStart is the first method that
            ' refers to MelraRio, so the library is resolved only when acStart is compiled by the
            ' JIT. Main itself must not refer to MelraRio.
            sb.Append("AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf LoadFromDLLFolder" & vbNewLine)
            sb.Append("Try" & vbCrLf)
            ' Any exception from acStart is shown in a message box together with its stack trace,
            ' and then the process is killed.
            sb.Append("acStart" & vbCrLf)
            sb.Append("Catch Ex as exception" & vbCrLf)
            sb.Append("MsgBox(ex.message & vbCrLf & ex.StackTrace)" & vbCrLf)
            sb.Append("Process.GetCurrentProcess.Kill()" & vbCrLf)
            sb.Append("End Try" & vbCrLf)
            sb.Append("End Sub" & vbNewLine & vbNewLine)
            sb.Append("Sub acStart()" & vbNewLine)
            ' The framework check is written at the top of acStart, so it runs before InitApp is
            ' reached.
            If CurrentConfig.RequiresFramewor_4_5 Then
                sb.Append("If not Get45PlusFromRegistry() Then" & vbCrLf)
                sb.Append("If MsgBox(""Versão mínima do .NET Framework (4.5) não encontrada!"" & vbNewLine & ""Sem ela o sistema será encerrado!"" & vbNewLine &" & vbCrLf)
                sb.Append("""Deseja abrir a página para efetuar o download neste momento?"", vbQuestion Or vbYesNo , "".Net Framework 4.5 é requerido."") = MsgBoxResult.Yes Then" & vbCrLf)
                sb.Append("	Process.Start(""https://www.microsoft.com/en-us/download/details.aspx?id=42642"")" & vbCrLf)
                sb.Append("	Environment.Exit(0)" & vbCrLf)
                sb.Append("Else" & vbCrLf)
                sb.Append("	Environment.Exit(0)" & vbCrLf)
                sb.Append("End If" & vbCrLf)
                sb.Append("End If" & vbCrLf)
            End If
            If bUninstallCreation Then
                ' InitApp receives False for an uninstaller and True for an installer.
                sb.Append("MelraRio.InitApp(False)" & vbNewLine)
            Else
                sb.Append("MelraRio.InitApp(True)" & vbNewLine)
            End If
            sb.Append("End Sub" & vbNewLine & vbNewLine)
            sb.Append("Function LoadFromDLLFolder(ByVal sender As Object, ByVal args As ResolveEventArgs) As Assembly" & vbNewLine & vbNewLine)
            sb.Append("Dim nome As String" & vbNewLine)
            sb.Append("nome = New AssemblyName(args.Name).Name & "".dll""" & vbNewLine)
            ' Only MelraRio.dll is served from resources. Any other name returns Nothing and falls
            ' back to default resolution.
            sb.Append("if LCase(Nome) = LCase(""MelraRio.dll"") Then" & vbNewLine)
            sb.Append("Dim str As IO.Stream = Assembly.GetEntryAssembly.GetManifestResourceStream(""MelraRio.dll"")" & vbNewLine)
            sb.Append("If str IsNot Nothing Then" & vbNewLine)
            ' In VB an array bound is its upper index, so this buffer holds Length + 1 bytes. Read
            ' fills the first Length bytes.
            sb.Append("Dim b As Byte() = New Byte(Str.Length) {}" & vbNewLine)
            sb.Append("Str.Read(b, 0, str.Length)" & vbNewLine)
            sb.Append("Dim asmRet As Assembly = Assembly.Load(b)" & vbNewLine)
            sb.Append("Str.Close()" & vbNewLine)
            sb.Append("str.Dispose()" & vbNewLine)
            sb.Append("Str = Nothing" & vbNewLine)
            sb.Append("If asmRet IsNot Nothing Then" & vbNewLine)
            sb.Append("Return asmRet" & vbNewLine)
            sb.Append("End If" & vbNewLine)
            sb.Append("End If" & vbNewLine)
            sb.Append("End If" & vbNewLine)
            sb.Append("Return Nothing" & vbNewLine)
            sb.Append("End Function" & vbNewLine & vbNewLine)
            If CurrentConfig.RequiresFramewor_4_5 Then
                ' Reads the Release value of the v4 Full key from the 32-bit view of LocalMachine.
                ' A missing key or value gives False.
                Dim FnReg As String =
                "Public Function Get45PlusFromRegistry() As Boolean" & vbCrLf &
                "Const subkey As String = ""SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full\""" & vbCrLf &
                "Using ndpKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry32).OpenSubKey(subkey)" & vbCrLf &
                "If ndpKey IsNot Nothing AndAlso ndpKey.GetValue(""Release"") IsNot Nothing Then" & vbCrLf &
                "Return FnCheckFor45PlusVersion(ndpKey.GetValue(""Release""))" & vbCrLf &
                "Else" & vbCrLf &
                "Return False" & vbCrLf &
                "End If" & vbCrLf &
                "End Using" & vbCrLf &
                "End Function" & vbCrLf
                ' Any Release value of 378389 or more returns True, e.g. 379893. Lower values
                ' return False.
                FnReg &= vbNewLine & " Private Function FnCheckFor45PlusVersion(releaseKey As Integer) As Boolean
                                    If releaseKey >= 394802 Then
                                        Return True     '4.6.2 or later
                                    ElseIf releaseKey >= 394254 Then    'saas
                                        Return True     '4.6.1
                                    ElseIf releaseKey >= 393295 Then
                                        Return True     '4.6
                                    ElseIf releaseKey >= 379893 Then
                                        Return True     '4.5.2
                                    ElseIf releaseKey >= 378675 Then
                                        Return True     '4.5.1
                                    ElseIf releaseKey >= 378389 Then
                                        Return True     '4.5
                                    End If
                                    ' This code should never execute. A non-null release key should mean
                                    ' that 4.5 or later is installed.
                                    Return False 
                                End Function"
                sb.Append(FnReg & vbCrLf)
            End If
            sb.Append("End Module" & vbNewLine & vbNewLine)

            Console.WriteLine("Compiling...")
5000:       CResults = CodeProvider.CompileAssemblyFromSource(CParams, sb.ToString)
            ' Errors also holds warnings; only errors make this return False.
            If CResults.Errors.HasErrors Then
                ' Only a failed compile replaces CompilerErrors.
                Me.CompilerErrors = CResults.Errors
                Dim Erros As String = Nothing
                For Each err As CompilerError In CompilerErrors
                    Erros &= err.ErrorText & vbNewLine
                Next
                Console.WriteLine(vbNewLine & "***** COMPILATION ERROR ****" & vbNewLine & Erros & vbNewLine & "****************************" & vbNewLine)
                ' In IDE mode the errors are shown in a dialog. Otherwise the console waits for
                ' Enter so the errors can be read before False is returned.
                If IDEMode Then
                    MsgError(Erros, "Compilation Error")
                Else
                    Console.ReadLine()
                End If
                Return False
            Else
                If Not bUninstallCreation AndAlso CommandArgs.DebugInstaller Then
                    ' Runs the compiled installer in this process. GeneratedAsm is kept so an
                    ' uninstaller built from that run takes MelraRio.dll from it.
                    GeneratedAsm = CResults.CompiledAssembly
                    ' Main takes no parameters, so the entry point is invoked with none. The call
                    ' runs the installer in this process and returns only when its Main returns.
                    CResults.CompiledAssembly.EntryPoint.Invoke(Nothing, Nothing)
                End If
                Console.WriteLine("Compiled")
                Return True
            End If
        Catch ex As Exception
            ' Any exception ends up here, and the function then falls through to return False.
            MsgErr("FnCompile", ex, "Line: " & Erl)
        Finally
            ' Cleanup runs after the debug run too. By then every embedded resource has already
            ' been copied into the output file.
            DeleteBrinerenSetupTempFolder()
        End Try
        Return False
    End Function
    Public ListaEmbedResourcesInclude As New List(Of String)
    ''' <summary>
    ''' One entry for each file group or subfolder: Dirs holds the target folders and Source holds
    ''' the files to copy there. FnCompile fills and then reads this list.
    ''' </summary>
    Private ListaFilesToZip As List(Of FileOrganizer)
    ''' <summary>
    ''' Builds one FileOrganizer for each file group of CurrentConfig.Files. It also adds target
    ''' paths to CurrentConfig's GAC and COM lists, skipping duplicates without regard to case. A
    ''' missing file or folder is printed, the console waits for Enter, and the item is skipped.
    ''' Returns True unless an exception is caught.
    ''' </summary>
    Private Function FnZipFiles() As Boolean
        Try
            If ListaFilesToZip Is Nothing Then ListaFilesToZip = New List(Of FileOrganizer)
            'O arquivo destino pode conter metacaracteres se 
            'este parametro dor TRUE. sua ordem é de precedência.
            'ex. arquivo oraa.* se existir os dois é adicionado oraa.dll e oraa.lib
            Console.WriteLine("Verificando Arquivos")
            If CurrentConfig.Files.Count Then
                For Each FileGroup In CurrentConfig.Files
                    Dim NewFileOrganizer As New FileOrganizer
                    For Each dirs In FileGroup.Dir
                        NewFileOrganizer.Dirs.Add(dirs)
                    Next
                    For Each Item In FileGroup.Files
                        ' Wildcards are expanded only in the named folder. Subfolders are added
                        ' below unless TopOnly is set.
                        If Item.Name.Contains("*") Then
                            ' Splits a wildcard path into a folder and a filter, e.g.
                            ' C:\lib\ora*.* gives folder C:\lib and filter ora*.*.
                            Dim FileFilter As String = Path.GetFileName(Item.Name)
                            Dim DirFound As String = Path.GetDirectoryName(Item.Name)
                            If Not Directory.Exists(DirFound) Then
                                Console.WriteLine("Diretório não encontrado: " & DirFound)
                                Console.ReadLine()
                            Else
                                Dim Files = Directory.GetFiles(DirFound, FileFilter, SearchOption.TopDirectoryOnly)
                                For Each Arquivo In Files
                                    ' The duplicate check is case-sensitive and covers only this
                                    ' group's organizer.
                                    If NewFileOrganizer.Source.Contains(Arquivo) Then
                                        Console.WriteLine("Arquivo Repetido: " & Arquivo)
                                    Else
                                        NewFileOrganizer.Source.Add(Arquivo)
                                    End If
                                Next
                                'Marcar para registrar automaticamente o assembly a ser processada.
                                If Item.GACRegister Then
                                    ' GAC paths are built for this item's files only, not for
                                    ' files of earlier items of the same group.
                                    For Each dr In NewFileOrganizer.Dirs
                                        For Each FoundFile In Files
                                            ' Each target folder gets the found file's name, e.g.
                                            ' target C:\App and file C:\lib\x.dll give
                                            ' C:\App\x.dll.
                                            Dim CheckToAdd As String = IO.Path.Combine(dr, IO.Path.GetFileName(FoundFile))
                                            If Not CurrentConfig.GACRegister.Any(Function(x) LCase(x) = LCase(CheckToAdd)) Then
                                                CurrentConfig.GACRegister.Add(CheckToAdd)
                                            End If
                                        Next
                                    Next
                                End If
                                ' Subfolders are added to ListaFilesToZip before this group's own
                                ' organizer, so they come first in the list and get lower fk numbers.
                                If Item.TopOnly = False Then
                                    ' Each immediate subfolder is mapped onto every target folder
                                    ' of the group, e.g. target C:\App and subfolder C:\lib\sql
                                    ' give C:\App\sql. The same filter is reused for it.
                                    Dim getDirs = Directory.GetDirectories(DirFound)
                                    For Each DirFound In getDirs
                                        Try
                                            Dim TempDirname As String = New DirectoryInfo(DirFound).Name
                                            Dim listOfDirPath As New List(Of String)
                                            NewFileOrganizer.Dirs.ForEach(Sub(x) listOfDirPath.Add(x & "\" & TempDirname))
                                            AddSubDirAndFiles(DirFound, listOfDirPath, Path.GetFileName(Item.Name), ListaFilesToZip)
                                        Catch ex As Exception
                                            ' An error in one subfolder is printed and the loop
                                            ' goes on to the next subfolder.
                                            Console.WriteLine(ex.Message & vbCrLf & ex.InnerException?.Message & vbCrLf & ex.StackTrace)
                                        End Try
                                    Next
                                End If
                            End If
                        Else
                            If Not File.Exists(Item.Name) Then
                                Console.WriteLine("Arquivo não encontrado: " & Item.Name)
                                Console.ReadLine()
                            ElseIf NewFileOrganizer.Source.Contains(Item.Name) Then
                                Console.WriteLine("Arquivo Repetido: " & Item.Name)
                            Else
                                ' Only items without a wildcard can be marked for COM
                                ' registration.
                                If Item.COMRegister Then
                                    For Each dr In NewFileOrganizer.Dirs
                                        Dim CheckToAdd As String = IO.Path.Combine(dr, Path.GetFileName(Item.Name))
                                        If Not CurrentConfig.COMRegister.Any(Function(x) LCase(x) = LCase(CheckToAdd)) Then
                                            CurrentConfig.COMRegister.Add(CheckToAdd)
                                        End If
                                    Next
                                End If
                                'Marcar para registrar automaticamente o assembly a ser processado.
                                If Item.GACRegister Then
                                    For Each dr In NewFileOrganizer.Dirs
                                        Dim CheckToAdd As String = IO.Path.Combine(dr, Path.GetFileName(Item.Name))
                                        If Not CurrentConfig.GACRegister.Any(Function(x) LCase(x) = LCase(CheckToAdd)) Then
                                            CurrentConfig.GACRegister.Add(CheckToAdd)
                                        End If
                                    Next
                                End If
                                NewFileOrganizer.Source.Add(Item.Name)
                            End If
                        End If
                    Next
                    ' The organizer is added even when it has no files. FnCompile skips such
                    ' entries when it numbers the zip folders.
                    ListaFilesToZip.Add(NewFileOrganizer)
                Next
            End If
            Return True
        Catch ex As Exception
            MsgErr("FnZipFiles", ex)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Walks sDirToAdd depth-first. Each folder gets its own organizer, added before those of its
    ''' subfolders, but only when it has at least one matching file and one target folder.
    ''' Subfolders are still visited when a folder has no matching files.
    ''' </summary>
    Private Sub AddSubDirAndFiles(ByVal sDirToAdd As String, ByVal targetDirs As List(Of String), ByVal sFilesExtension As String, ByVal ListToAdd As List(Of FileOrganizer))
        Dim NewFileOrganizer As New FileOrganizer()
        targetDirs.ForEach(Sub(x) NewFileOrganizer.Dirs.Add(x))
        ' An empty filter matches every file.
        If sFilesExtension = Nothing Then sFilesExtension = "*.*"
        Dim files As String() = Directory.GetFiles(sDirToAdd, sFilesExtension, SearchOption.TopDirectoryOnly)
        For Each file In files
            NewFileOrganizer.Source.Add(file)
        Next
        If NewFileOrganizer.Source.Count > 0 AndAlso NewFileOrganizer.Dirs.Count > 0 Then
            ListToAdd.Add(NewFileOrganizer)
        End If
        Dim getDirs = Directory.GetDirectories(sDirToAdd)
        For Each DirFound In getDirs
            Dim sp As String() = DirFound.Split("\")
            Dim TempDirname As String = Trim(sp.Last)
            Dim listOfDirPath As New List(Of String)
            ' If the path ends in a separator, the last part is empty, so the part before it is
            ' used, e.g. C:\lib\sql\ gives sql.
            If TempDirname = Nothing Then TempDirname = sp(sp.Length - 2)
            ' Child target folders extend this folder's targets, e.g. C:\App\sql with subfolder
            ' data gives C:\App\sql\data.
            NewFileOrganizer.Dirs.ForEach(Sub(x) listOfDirPath.Add(x & "\" & TempDirname))
            AddSubDirAndFiles(DirFound, listOfDirPath, sFilesExtension, ListToAdd)
        Next
    End Sub
End Class
