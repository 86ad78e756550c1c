' Starts the application by registering an assembly resolver and then calling acStart inside a
' handler that shows any exception with its stack trace and kills the process. acStart reads the
' framework release number from the registry; if it is missing or too low, it asks the user
' whether to open the download page and exits either way. Otherwise it hands control to
' mShared.InitApp. The resolver serves MelraRio.dll from a resource embedded in the entry
' assembly.
Imports System.IO
Imports System.Reflection
Imports Microsoft.Win32
Imports MelraRio

Module Mod1

    <STAThread()>
    Public Sub Main()
        ' Registered before anything else runs, so any later load of MelraRio, which this module
        ' imports, can fall back to LoadFromDLLFolder.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf LoadFromDLLFolder
        Try
            acStart()
        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.OkOnly)
            ' Kill ends the process at once, after the user closes the message box.
            Process.GetCurrentProcess().Kill()
        End Try
    End Sub

    Public Sub acStart()

        If Get45PlusFromRegistry() = False Then
            If MsgBox("Versão mínima do .NET Framework (4.5) não encontrada!" & vbCrLf & "Sem ela o sistema será encerrado!" & vbCrLf & "Deseja abrir a página para efetuar o download neste momento?", vbYesNo + vbQuestion, ".Net Framework 4.5 é requerido.") = vbYes Then
                Process.Start("https://www.microsoft.com/en-us/download/details.aspx?id=42642")
                Environment.Exit(0)
            Else
                Environment.Exit(0)
            End If
        End If

        mShared.InitApp(True)

    End Sub

    Public Function LoadFromDLLFolder(sender As Object, args As ResolveEventArgs) As System.Reflection.Assembly
        Dim objAssemblyName As AssemblyName = New AssemblyName(args.Name)
        Dim strDLLName As String = objAssemblyName.Name & ".dll"

        ' Both sides are lowercased, so the casing of the requested name does not matter.
        Select Case LCase(strDLLName)
            Case LCase("MelraRio.dll")
                Dim objStream As Stream = Assembly.GetEntryAssembly().GetManifestResourceStream("MelraRio.dll")
                If objStream IsNot Nothing Then
                    Dim assemblyData As Byte() = New [Byte](CInt(objStream.Length)) {}
                    objStream.Read(assemblyData, 0, CInt(objStream.Length))
                    Dim assy As Assembly = Assembly.Load(assemblyData)
                    objStream.Close()
                    objStream.Dispose()
                    objStream = Nothing
                    If assy IsNot Nothing Then
                        Return assy
                    End If
                End If
            Case Else
        End Select
        ' Any other assembly, or a missing resource, returns Nothing, so the runtime's normal load
        ' failure goes ahead.
        Return Nothing
    End Function
    Public Function Get45PlusFromRegistry() As Boolean
        ' Reads the 32-bit view of HKLM; a missing key or Release value yields False.
        Using ndpKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32).OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full\")
            If ndpKey IsNot Nothing AndAlso ndpKey.GetValue("Release") IsNot Nothing Then
                Return (FnCheckFor45PlusVersion(CInt(ndpKey.GetValue("Release"))))
            Else
                Return False
            End If
        End Using
    End Function
    Private Function FnCheckFor45PlusVersion(ByVal releaseKey As Integer) As Boolean
        ' The smallest threshold, 378389, decides the result, so 379000 returns True and 378000
        ' returns False.
        If releaseKey >= 394802 Then Return True
        If releaseKey >= 394254 Then Return True
        If releaseKey >= 393295 Then Return True
        If releaseKey >= 379893 Then Return True
        If releaseKey >= 378675 Then Return True
        If releaseKey >= 378389 Then Return True
        Return False
    End Function

End Module
