''' <summary>
''' The WPF application of the installer and of the uninstaller, run by InitApp.
''' </summary>
Public Class SetupApp
    Inherits Windows.Application

    ''' <summary>
    ''' Waits as /WaitTime and /PIDWait ask, loads CurrentConfig from the running setup's Config.bin
    ''' (a new configuration without it), checks the required .NET Core version, then shows the
    ''' wizard (not with /nowin). A silent install walks the pages at once; the uninstaller starts
    ''' acUninstall once the window is up.
    ''' </summary>
    Protected Overrides Sub OnStartup(e As System.Windows.StartupEventArgs)
        MyBase.OnStartup(e)
        If CommandArgs.WaitTime > 0 Then Threading.Thread.Sleep(CommandArgs.WaitTime * 1000)
        If CommandArgs.PIDWait > 0 Then
            Try
                Process.GetProcessById(CommandArgs.PIDWait).WaitForExit()
            Catch ex As ArgumentException
                ' No process runs with that id.
            End Try
        End If
        Using oConfig As IO.Stream = If(GeneratedAsm, Reflection.Assembly.GetEntryAssembly).GetManifestResourceStream("Config.bin")
            If oConfig Is Nothing Then
                CurrentConfig = New BrinerenSetupConfig
            Else
                Using ms As New IO.MemoryStream
                    oConfig.CopyTo(ms)
                    CurrentConfig = XML.NewDeSerialize(Of BrinerenSetupConfig)(UnZip(ms.ToArray))
                End Using
            End If
        End Using
        Dim sDotNetCore As String = Trim(CurrentConfig.RequiresDotNetCoreVersion)
        If sDotNetCore <> Nothing AndAlso sDotNetCore <> "0" AndAlso Not CheckRequiredDotNetCoreVersion(sDotNetCore) Then
            Shutdown()
            Return
        End If
        Dim Model As New MainWindowModel With {.AppName = CurrentConfig.AppName, .CompanyName = CurrentConfig.CompanyName}
        MyMainWindow = New MainWindow With {.DataContext = Model}
        If Not CommandArgs.NoWin Then MyMainWindow.Show()
        If bUninstalling Then
            Dispatcher.BeginInvoke(Sub() Task.Run(Sub() Model.acUninstall()), System.Windows.Threading.DispatcherPriority.ApplicationIdle)
        ElseIf CommandArgs.bSilent Then
            Model.acNext()
        End If
    End Sub
End Class
