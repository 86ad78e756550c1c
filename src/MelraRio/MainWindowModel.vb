' Runs an installer wizard and the removal of what it installed, and holds the state its window
' binds to. Every property setter raises Notify, and three ButtonCommands wired in New move the
' wizard through the welcome, licence, password and files pages in acNext and acPrevious. Reaching
' the files page starts acInstall on a worker task. acInstall stops services, deletes configured
' files and folders, and extracts the embedded Files.zip. It then creates shortcuts and text
' files, registers COM and GAC assemblies, writes registry keys and the removal entry, builds the
' uninstaller and runs follow-up programs. It records what it created in the shared CurrentConfig
' lists that acUninstall later walks to undo the work, with CommandArgs, MyMainWindow and
' bInstallSucess as the other shared state.
Imports System.IO
Imports System.IO.Compression
Imports System.EnterpriseServices
Imports System.ServiceProcess
Imports System.Configuration.Install
Imports System.Threading
Imports System.Windows.Threading
Imports Microsoft.Win32

''' <summary>
''' The wizard state machine lives in CurrentPageControl, while CurrentPage holds the control
''' actually displayed. Silent runs advance only the enum and never show a page.
''' </summary>
Public Class MainWindowModel
    Inherits BindableBase

    ''' <summary>
    ''' Created at construction, unlike the other pages. The m_CurrentPage initializer below reads
    ''' this field, and field initializers run in declaration order, so it must be declared first to
    ''' be non-Nothing by then.
    ''' </summary>
    Dim CurWelcomePage As New WelcomePage
    ''' <summary>
    ''' Stays Nothing unless acLoadLicence finds the licence resource. acNext and acPrevious test it
    ''' for Nothing to skip the licence page entirely when no licence is embedded.
    ''' </summary>
    Dim CurLicencePage As LicencePage
    ''' <summary>
    ''' Built on the first visit to the password page and reused afterwards, so its event handlers
    ''' are attached only once. While it is Nothing, IsPasswordValid reports the password as valid.
    ''' </summary>
    Dim CurPasswordPage As PasswordPage
    ''' <summary>
    ''' Created lazily by acMovePageFiles and kept for any later visit, so progress bindings stay on
    ''' the same control.
    ''' </summary>
    Dim CurFilesPage As FilesPage

    ''' <summary>
    ''' Every bindable property follows one pattern: it stores the value in its backing field, then
    ''' calls Notify with its own name. The string passed to Notify must match the property name
    ''' exactly, or bound controls will not refresh.
    ''' </summary>
    Public Property AppName() As String
        Get
            Return m_AppName
        End Get
        Set(ByVal value As String)
            m_AppName = value
            Notify("AppName")
        End Set
    End Property
    Private m_AppName As String


    Public Property CompanyName() As String
        Get
            Return m_CompanyName
        End Get
        Set(ByVal value As String)
            m_CompanyName = value
            Notify("CompanyName")
        End Set
    End Property
    Private m_CompanyName As String

    ''' <summary>
    ''' Status line for the current step. acInstall and acUninstall set it from a worker task and
    ''' usually also echo it to the console, the log and TextLog.
    ''' </summary>
    Public Property Message() As String
        Get
            Return m_Message
        End Get
        Set(ByVal value As String)
            m_Message = value
            Notify("Message")
        End Set
    End Property
    Private m_Message As String

    ''' <summary>
    ''' Switches the progress bar between a moving marquee and a measured value. The Progress setter
    ''' clears it automatically once a positive value arrives.
    ''' </summary>
    Public Property IsIndeterminate As Boolean
        Get
            Return m_IsIndeterminate
        End Get
        Set(value As Boolean)
            m_IsIndeterminate = value
            Notify("IsIndeterminate")
        End Set
    End Property
    Private m_IsIndeterminate As Boolean


    ''' <summary>
    ''' Typed as Object so that any page control can be bound as the window content. It is always
    ''' set together with CurrentPageControl in interactive navigation.
    ''' </summary>
    Public Property CurrentPage As Object
        Get
            Return m_CurrentPage
        End Get
        Set(value As Object)
            m_CurrentPage = value
            Notify("CurrentPage")
        End Set
    End Property
    ''' <summary>
    ''' Starts on the welcome page, so the first thing the window shows is CurWelcomePage.
    ''' </summary>
    Private m_CurrentPage As Object = CurWelcomePage
    ''' <summary>
    ''' Accumulated step by step with "&amp;=" and a line break per message. acInstall resets it to
    ''' Nothing at the start, and acUninstall replaces it with its first message.
    ''' </summary>
    Public Property TextLog As String
        Get
            Return m_TextLog
        End Get
        Set(value As String)
            m_TextLog = value
            Notify("TextLog")
        End Set
    End Property
    Private m_TextLog As String

    ''' <summary>
    ''' The enum that acNext, acPrevious and acFixButtons branch on. In silent mode it is advanced
    ''' without changing CurrentPage.
    ''' </summary>
    Friend Property CurrentPageControl As enPages
        Get
            Return m_CurrentPageControl
        End Get
        Set(value As enPages)
            m_CurrentPageControl = value
            Notify("CurrentPageControl")
        End Set
    End Property
    Private m_CurrentPageControl As enPages = enPages.WelcomePage

    ''' <summary>
    ''' Runs from 0 to 100. Extraction drives it up to about 90, and later steps in acInstall add 1
    ''' each before the final assignment of 100.
    ''' </summary>
    Public Property Progress As Double
        Get
            Return m_Progress
        End Get
        Set(value As Double)
            m_Progress = value
            ' Setting a positive value turns off the marquee, so the first real progress figure,
            ' for example 5, makes the bar show 5 percent. Zero or negative values leave the
            ' marquee mode unchanged.
            If value > 0 AndAlso IsIndeterminate Then IsIndeterminate = False
            Notify("Progress")
        End Set
    End Property
    Private m_Progress As Double
    Public Property ButtonAvancarIsEnabled As Boolean
        Get
            Return m_ButtonAvancarIsEnabled
        End Get
        Set(value As Boolean)
            m_ButtonAvancarIsEnabled = value
            Notify("ButtonAvancarIsEnabled")
        End Set
    End Property
    ''' <summary>
    ''' Starts enabled because the welcome page always allows moving forward, the same rule
    ''' acFixButtons applies.
    ''' </summary>
    Private m_ButtonAvancarIsEnabled As Boolean = True
    Public Property ButtonVoltarIsEnabled As Boolean
        Get
            Return m_ButtonVoltarIsEnabled
        End Get
        Set(value As Boolean)
            m_ButtonVoltarIsEnabled = value
            Notify("ButtonVoltarIsEnabled")
        End Set
    End Property
    ''' <summary>
    ''' Starts disabled because the welcome page has no previous page. acFixButtons enables it only
    ''' on the licence and password pages.
    ''' </summary>
    Private m_ButtonVoltarIsEnabled As Boolean
    Public Property ButtonCancelarIsEnabled As Boolean
        Get
            Return m_ButtonCancelarIsEnabled
        End Get
        Set(value As Boolean)
            m_ButtonCancelarIsEnabled = value
            Notify("ButtonCancelarIsEnabled")
        End Set
    End Property
    Private m_ButtonCancelarIsEnabled As Boolean = True
    Public Property ButtonAvancarText As String
        Get
            Return m_ButtonAvancarText
        End Get
        Set(value As String)
            m_ButtonAvancarText = value
            Notify("ButtonAvancarText")
        End Set
    End Property
    ''' <summary>
    ''' Becomes "Finalizar" after a successful install. Pressing the button on the files page then
    ''' closes the window through acNext.
    ''' </summary>
    Private m_ButtonAvancarText As String = "Avançar"
    ''' <summary>
    ''' Accepting the licence also enables the next button directly. This keeps the button in step
    ''' with the checkbox without waiting for acFixButtons, which applies the same rule on the
    ''' licence page.
    ''' </summary>
    Public Property AcceptLicence As Boolean
        Get
            Return m_AcceptLicence
        End Get
        Set(value As Boolean)
            m_AcceptLicence = value
            Notify("AcceptLicence")
            ButtonAvancarIsEnabled = value
        End Set
    End Property
    Private m_AcceptLicence As Boolean


    Public Property Licence As System.Windows.Documents.FlowDocument
        Get
            Return m_Licence
        End Get
        Set(value As System.Windows.Documents.FlowDocument)
            m_Licence = value
            Notify("Licence")
        End Set
    End Property
    Private m_Licence As System.Windows.Documents.FlowDocument
    ''' <summary>
    ''' Starts True and is cleared as soon as the licence load task starts, so later visits to the
    ''' welcome page do not read the resource again.
    ''' </summary>
    Public Property bLoadLicence As Boolean
        Get
            Return m_bLoadLicence
        End Get
        Set(value As Boolean)
            m_bLoadLicence = value
            Notify("bLoadLicence")
        End Set
    End Property
    Private m_bLoadLicence As Boolean = True
    Public Property Password() As String
        Get
            Return m_Password
        End Get
        Set(ByVal value As String)
            m_Password = value
            Notify("Password")
        End Set
    End Property
    Private m_Password As String
    ''' <summary>
    ''' A ButtonCommands wrapping acNext through its acao delegate, assigned in New. The window's
    ''' next button binds to it.
    ''' </summary>
    Public Property CommandNext As ButtonCommands
        Get
            Return m_CommandNext
        End Get
        Set(value As ButtonCommands)
            m_CommandNext = value
            Notify("CommandNext")
        End Set
    End Property
    Private m_CommandNext As ButtonCommands

    Public Property CommandPrevious As ButtonCommands
        Get
            Return m_CommandPrevious
        End Get
        Set(value As ButtonCommands)
            m_CommandPrevious = value
            Notify("CommandPrevious")
        End Set
    End Property
    Private m_CommandPrevious As ButtonCommands

    Public Property CommandCancelar As ButtonCommands
        Get
            Return m_CommandCancelar
        End Get
        Set(value As ButtonCommands)
            m_CommandCancelar = value
            Notify("CommandCancelar")
        End Set
    End Property
    Private m_CommandCancelar As ButtonCommands

    ''' <summary>
    ''' True while acInstall is working. The Finally block of acInstall resets it even when the
    ''' install fails.
    ''' </summary>
    Public Property IsRunning As Boolean
        Get
            Return m_IsRunning
        End Get
        Set(value As Boolean)
            m_IsRunning = value
            Notify("IsRunning")
        End Set
    End Property
    Private m_IsRunning As Boolean

    ''' <summary>
    ''' True from the start of the background licence load until the dispatcher callback finishes
    ''' loading the text, whether or not that load succeeds.
    ''' </summary>
    Public Property IsLoadingLicence As Boolean
        Get
            Return m_IsLoadingLicence
        End Get
        Set(value As Boolean)
            m_IsLoadingLicence = value
            Notify("IsLoadingLicence")
        End Set
    End Property
    Private m_IsLoadingLicence As Boolean

    ''' <summary>
    ''' While True, the extraction loop in FnExtractFiles spins in place before each file copy and
    ''' resumes once it is cleared.
    ''' </summary>
    Public Property bPauseRequested As Boolean
        Get
            Return m_bPauseRequested
        End Get
        Set(value As Boolean)
            m_bPauseRequested = value
            Notify("bPauseRequested")
        End Set
    End Property
    Private m_bPauseRequested As Boolean

    ''' <summary>
    ''' True only while acCancel is closing the window, so code that runs during that close can tell
    ''' a cancel from a normal close.
    ''' </summary>
    Public Property CancelRequested As Boolean
        Get
            Return m_CancelRequested
        End Get
        Set(value As Boolean)
            m_CancelRequested = value
            Notify("CancelRequested")
        End Set
    End Property
    Private m_CancelRequested As Boolean
    ''' <summary>
    ''' Commands are created here and not in field initializers, so that AddressOf binds to this
    ''' instance's methods. Design mode gets a sample name and an enabled back button for the
    ''' designer preview.
    ''' </summary>
    Public Sub New()
        If IsInDesignMode Then
            AppName = "App Test"
            ButtonVoltarIsEnabled = True
        End If
        CommandNext = New ButtonCommands With {.acao = AddressOf acNext}
        CommandPrevious = New ButtonCommands With {.acao = AddressOf acPrevious}
        CommandCancelar = New ButtonCommands With {.acao = AddressOf acCancel}


    End Sub
    ''' <summary>
    ''' Moves the wizard forward one step from the current page and ends by recomputing the buttons.
    ''' Several branches call acNext recursively or go straight to acMovePageFiles, which starts the
    ''' install.
    ''' </summary>
    Public Sub acNext()
        ' The welcome branch is skipped while uninstalling, so Next on the welcome page then only
        ' refreshes the buttons.
        If CurrentPageControl = enPages.WelcomePage AndAlso Not bUninstalling Then
            ' The licence is loaded on the first Next only, and never in silent mode, where no
            ' page is shown.
            If bLoadLicence Then
                If Not CommandArgs.bSilent Then
                    acLoadLicence()
                End If
            End If
            ' With a licence page in an interactive run, that page is shown and the user must
            ' accept. Otherwise, in a silent run or with no licence resource, acceptance is
            ' assumed and the recursive call runs the licence branch at once. For example, a
            ' silent run goes Welcome, then LicencePage, then on to the password check or the
            ' files page in a single press.
            If Not CommandArgs.bSilent AndAlso CurLicencePage IsNot Nothing Then
                CurrentPage = CurLicencePage
                CurrentPageControl = enPages.LicencePage
            Else
                CurrentPageControl = enPages.LicencePage
                AcceptLicence = True
                acNext()
            End If
        ElseIf CurrentPageControl = enPages.LicencePage Then
            ' When the licence is not accepted nothing changes except the final button refresh, so
            ' the wizard stays on the licence page.
            If AcceptLicence Then
                ' The password step exists only when the configuration stores a Password value.
                ' Comparing a string to Nothing in VB also treats an empty string as Nothing, so
                ' an empty value skips the step too.
                If Not CurrentConfig.Password = Nothing Then
                    If CurPasswordPage Is Nothing Then
                        CurPasswordPage = New PasswordPage
                        ' Pressing Enter in the password box acts like the next button.
                        AddHandler CurPasswordPage.PressedEnter, Sub() acNext()
                        ' Each change to the typed password queues acFixButtons on the page's
                        ' dispatcher, so the next button follows IsPasswordValid as the user
                        ' types.
                        AddHandler CurPasswordPage.txtSenha.PasswordChanged, Sub()
                                                                                 CurPasswordPage.Dispatcher.BeginInvoke(Sub() acFixButtons())
                                                                             End Sub
                    End If
                    CurrentPageControl = enPages.PasswordPage
                    CurrentPage = CurPasswordPage
                    ' A password given on the command line is typed into the box for the user, and
                    ' it is what the silent check below validates.
                    If Not CommandArgs.Password = Nothing Then
                        CurPasswordPage.txtSenha.Password = CommandArgs.Password
                    End If
                    ' Silent mode cannot ask again, so an invalid password ends the process with
                    ' exit code -1 after logging the reason. A valid one goes straight to the
                    ' files page and the install.
                    If CommandArgs.bSilent Then
                        If IsPasswordValid() Then
                            Message = "Silent Mode Password Valid."
                            Console.WriteLine(Message)
                            acLog(Message)
                            acMovePageFiles()
                        Else
                            Message = "Silent Mode Password invalid!" & vbCrLf & "Exiting program."
                            Console.WriteLine(Message)
                            acLog(Message)
                            Environment.Exit(-1)
                        End If

                    End If

                Else
                    acMovePageFiles()
                End If
            End If

        ElseIf CurrentPageControl = enPages.PasswordPage Then
            ' Interactive check on pressing Next. A wrong password keeps the wizard on the
            ' password page and logs the message, and a message box appears only in IDEMode.
            If Not IsPasswordValid() Then
                Message = "A senha informada não está correta." & vbCrLf & vbCrLf & "Por favor, tente novamente."
                Console.WriteLine(Message, "Senha inválida!")
                acLog(Message)
                If IDEMode Then
                    MsgExclamation(Message, "Senha inválida!")
                End If
            Else
                acMovePageFiles()
            End If

        ElseIf CurrentPageControl = enPages.FilesPage AndAlso bInstallSucess Then
            ' After a successful install the button reads "Finalizar", and pressing it closes the
            ' window. The close is queued with BeginInvoke so it runs on the UI thread after the
            ' current work.
            MyMainWindow.Dispatcher.BeginInvoke(Sub()
                                                    MyMainWindow.Close()
                                                End Sub)
        End If
        ' Runs after every branch, including the recursive ones, so the button states always match
        ' the final page.
        acFixButtons()


    End Sub
    ''' <summary>
    ''' Enters the files page and starts the install. An interactively typed password is copied into
    ''' CommandArgs.Password when none was passed on the command line, so later code sees one
    ''' password source.
    ''' </summary>
    Private Sub acMovePageFiles()
        If CurPasswordPage IsNot Nothing Then
            If CommandArgs.Password = Nothing Then
                CommandArgs.Password = CurPasswordPage.txtSenha.Password
            End If
        End If
        If CurFilesPage Is Nothing Then
            CurFilesPage = New FilesPage
        End If
        CurrentPageControl = enPages.FilesPage
        CurrentPage = CurFilesPage
        ' The install is queued at ApplicationIdle priority, so WPF renders the files page before
        ' it begins. Task.Run then keeps acInstall off the UI thread, which lets the bindings
        ' update while it runs.
        MyMainWindow.Dispatcher.BeginInvoke(Sub()
                                                Task.Run(Sub()
                                                             acInstall()
                                                         End Sub)


                                            End Sub, DispatcherPriority.ApplicationIdle)
    End Sub
    ''' <summary>
    ''' Moves one page back. The licence page returns to welcome, and the password page returns to
    ''' the licence page when one exists or to welcome otherwise. The files page has no way back
    ''' once the install has started.
    ''' </summary>
    Public Sub acPrevious()
        If CurrentPageControl = enPages.LicencePage Then
            CurrentPage = CurWelcomePage
            CurrentPageControl = enPages.WelcomePage
        ElseIf CurrentPageControl = enPages.LicencePage Then
            CurrentPage = CurWelcomePage
            CurrentPageControl = enPages.WelcomePage
        ElseIf CurrentPageControl = enPages.PasswordPage Then
            If CurLicencePage IsNot Nothing Then
                CurrentPage = CurLicencePage
                CurrentPageControl = enPages.LicencePage
            Else
                CurrentPage = CurWelcomePage
                CurrentPageControl = enPages.WelcomePage
            End If
        ElseIf CurrentPageControl = enPages.FilesPage Then

        End If
        acFixButtons()
    End Sub
    ''' <summary>
    ''' Recomputes all three buttons from the current page. Next is enabled on the welcome page, on
    ''' an accepted licence page, and on the password page when the password checks out or
    ''' MasterMode is set. It is disabled elsewhere, including the files page until acInstall
    ''' enables it at the end.
    ''' </summary>
    Private Sub acFixButtons()
        Dim bAvancarIsEnabled As Boolean
        If CurrentPageControl = enPages.WelcomePage Then
            bAvancarIsEnabled = True
        ElseIf CurrentPageControl = enPages.LicencePage AndAlso Me.AcceptLicence Then
            bAvancarIsEnabled = True
        ElseIf CurrentPageControl = enPages.PasswordPage Then
            If Not CommandArgs.MasterMode Then
                bAvancarIsEnabled = IsPasswordValid()
            Else
                bAvancarIsEnabled = True
            End If
        Else
            bAvancarIsEnabled = False
        End If

        ButtonAvancarIsEnabled = bAvancarIsEnabled
        ' Back is offered only on the two pages that acPrevious can actually leave.
        ButtonVoltarIsEnabled = (CurrentPageControl = enPages.LicencePage OrElse CurrentPageControl = enPages.PasswordPage)
        ButtonCancelarIsEnabled = True
    End Sub
    ''' <summary>
    ''' Closes the window synchronously on the UI thread through Invoke. CancelRequested is True
    ''' only during that close. Exceptions from the close are swallowed, and the Finally block
    ''' always resets the flag.
    ''' </summary>
    Public Sub acCancel()
        CancelRequested = True
        Try
            MyMainWindow.Dispatcher.Invoke(Sub()
                                               MyMainWindow.Close()
                                           End Sub)

        Catch ex As Exception
        Finally
            CancelRequested = False
        End Try
    End Sub

    ''' <summary>
    ''' MasterMode accepts any password. Without a password page there is nothing to check, so the
    ''' result is True. Otherwise the configuration GUID text and the typed password are passed to
    ''' clsCrypto.AES.AES_Encrypt, and the result must equal the stored CurrentConfig.Password.
    ''' </summary>
    Public Function IsPasswordValid() As Boolean
        Dim bIsPasswordValid As Boolean
        If CommandArgs.MasterMode Then
            bIsPasswordValid = True
        ElseIf CurPasswordPage IsNot Nothing Then
            Dim CurrentPassword As String = CurPasswordPage.txtSenha.Password
            bIsPasswordValid = (clsCrypto.AES.AES_Encrypt(CurrentConfig.Guid.ToString, CurrentPassword) = CurrentConfig.Password)
        Else
            bIsPasswordValid = True
        End If
        Return bIsPasswordValid
    End Function

    ''' <summary>
    ''' Holds the background task that decompresses the licence.
    ''' </summary>
    Dim tarefaLoadLicenca As Threading.Tasks.Task
    ''' <summary>
    ''' Loads the licence only while Licence is Nothing. The embedded "Licence.gzip" resource is
    ''' decompressed on a worker task and then loaded into the licence page as rich text on the UI
    ''' thread.
    ''' </summary>
    Private Sub acLoadLicence()

        If Licence Is Nothing Then
            ' When the resource is absent the stream is Nothing and no licence page is created,
            ' which is what makes acNext skip the licence step.
            Dim myStream As IO.Stream = Reflection.Assembly.GetEntryAssembly.GetManifestResourceStream("Licence.gzip")
            If myStream IsNot Nothing Then
                ' The page is created before the task starts, so acNext can show it at once while
                ' its text is still loading, with IsLoadingLicence marking the wait.
                CurLicencePage = New LicencePage
                IsLoadingLicence = True
                tarefaLoadLicenca = Task.Run(Async Function()
                                                 With myStream
                                                     ' Rewinds the resource stream so that the GZip
                                                     ' reader starts at the first byte.
                                                     .Position = 0
                                                     Using gzipStream = New System.IO.Compression.GZipStream(myStream, CompressionMode.Decompress)
                                                         Using outputStream As New IO.MemoryStream
                                                             '----- COPY DATA FROM UNCOMPRESSED STREAM TO OUTPUT STREAM -----
                                                             gzipStream.CopyTo(outputStream)

                                                             '----- SET OUTPUT STREAM POSITION TO ZERO -----
                                                             outputStream.Position = 0

                                                             ' The text control may only be touched on the UI
                                                             ' thread, hence the dispatcher call. Awaiting the
                                                             ' dispatcher operation keeps the Using blocks open
                                                             ' until the load finishes, so the memory stream is
                                                             ' not disposed under it.
                                                             Await MyMainWindow.Dispatcher.BeginInvoke(Async Sub()
                                                                                                           Try
                                                                                                               CurLicencePage.rtb.LoadFile(outputStream, System.Windows.Forms.RichTextBoxStreamType.RichText)
                                                                                                           Catch ex As Exception
                                                                                                               mShared.MsgErr("acLoadLicence", ex)
                                                                                                           Finally
                                                                                                               ' Cleared in Finally so that a load error, which is
                                                                                                               ' reported through MsgErr, still ends the loading
                                                                                                               ' state.
                                                                                                               IsLoadingLicence = False
                                                                                                           End Try
                                                                                                       End Sub, DispatcherPriority.ApplicationIdle)

                                                         End Using
                                                     End Using
                                                 End With
                                             End Function)
                ' Set right after the task starts, not when it finishes, so a quick second press
                ' of Next cannot start another load.
                bLoadLicence = False

            End If
        End If


    End Sub

    ''' <summary>
    ''' Starts or stops the named Windows service. If the service is missing when a start is asked
    ''' and Service.Install is set, its assembly is installed first. Waits are bounded: install
    ''' polling lasts five seconds and each state change waits five seconds. Errors are reported and
    ''' not rethrown.
    ''' </summary>
    Private Sub acServiceOper(Service As BrinerenFileService, bStart As Boolean)
        Dim SC As ServiceController = Nothing
        Try
            ' Normalizes the configured name in place by trimming and removing every line break.
            ' For example, " Svc" followed by CR LF becomes "Svc". Matching below ignores case.
            Service.Name = Replace(Replace(Replace(Trim(Service.Name), vbCrLf, ""), vbLf, ""), vbCr, "")

            For Each SVC In ServiceController.GetServices
                If SVC.ServiceName.ToLower = Service.Name.ToLower Then
                    SC = SVC
                    Exit For
                End If
            Next
            ' Installation happens only on the start path, and only when no service with that name
            ' exists yet.
            If SC Is Nothing AndAlso bStart AndAlso Service.Install Then
                ' FnTrataTags expands the placeholders in the assembly path. Install and Commit
                ' run in a new context.
                Using Ins As New AssemblyInstaller(FnTrataTags(Service.FilePath), Nothing)
                    Ins.UseNewContext = True
                    Ins.Install(Nothing)
                    Ins.Commit(Nothing)
                End Using
                ' Polls the service list once a second for five rounds. Exit For leaves only the
                ' inner loop, so all five rounds run even after the service appears.
                For i As Integer = 1 To 5
                    Threading.Thread.Sleep(1000)
                    For Each SVC In ServiceController.GetServices
                        If SVC.ServiceName.ToLower = Service.Name.ToLower Then
                            SC = SVC
                            Exit For
                        End If
                    Next
                Next
            End If
            If SC IsNot Nothing Then
                Using SC
                    SC.Refresh()
                    If bStart Then
                        Message = "Iniciando Serviço: " & SC.DisplayName
                        TextLog &= Message & vbCrLf
                        mShared.DoEvents()
                        ' A service already in the wanted state is not started or stopped again.
                        ' WaitForStatus throws a timeout after five seconds if that state is not
                        ' reached, and the Catch below reports it.
                        If SC.Status <> ServiceControllerStatus.Running Then SC.Start()
                        SC.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(5))
                    Else
                        Message = "Parando Serviço: " & SC.DisplayName
                        TextLog &= Message & vbCrLf
                        mShared.DoEvents()
                        If SC.Status <> ServiceControllerStatus.Stopped Then SC.Stop()
                        SC.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(5))
                    End If
                    SC.Close()
                End Using
            End If
        Catch ex As Exception
            MsgErr("acServiceOper", ex)
        Finally
            Try
                ' Closes the controller again in case an exception skipped the Using block.
                ' Failures while closing are ignored.
                SC?.Close()
                SC?.Dispose()
            Catch ex As Exception

            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Runs the whole install on a worker task. The order matters: services are stopped before
    ''' files are deleted or overwritten. Extraction comes before shortcuts, which need their source
    ''' file to exist. All file and registry work comes before the uninstaller is generated from the
    ''' updated CurrentConfig.
    ''' </summary>
    Private Sub acInstall()
        Try
            IsRunning = True
            TextLog = Nothing
            ' With a Nothing list the null-propagated Count is Nothing, and a comparison with
            ' Nothing counts as False in If, so the step is skipped. The same idiom guards every
            ' optional list below.
            If CurrentConfig.Services?.Count > 0 Then
                ' Only named services flagged BeforeInstallStop are stopped. Their names and paths
                ' are expanded and written back into the configuration first.
                For Each srv In CurrentConfig.Services.Where(Function(x) x.BeforeInstallStop AndAlso Not x.Name = Nothing)
                    srv.Name = FnTrataTags(srv.Name)
                    srv.FilePath = FnTrataTags(srv.FilePath)
                    acServiceOper(srv, False)
                Next
            End If
            If CurrentConfig.InstallDeleteFiles?.Count > 0 Then
                Message = "Verificando arquivos..."
                Console.WriteLine(Message)
                acLog(Message)
                TextLog &= Message & vbCrLf
                ' Publish supplies GacRemove here and GacInstall later. One instance serves every
                ' file in the delete list.
                Dim oPublish As New System.EnterpriseServices.Internal.Publish()
                For Each deletefile In CurrentConfig.InstallDeleteFiles
                    deletefile.Name = FnTrataTags(deletefile.Name)
                    If InStr(deletefile.Name, "*", CompareMethod.Text) > 0 Then
                        deletefile.Name = deletefile.Name.Replace("/", "\")
                        Dim spath As String() = deletefile.Name.Split("\")
                        Dim sfile As String = spath(spath.Count - 1)
                        Dim sfPath As String = Path.GetDirectoryName(deletefile.Name)
                        If Directory.Exists(sfPath) Then
                            Dim sFiles() As String = Directory.GetFiles(sfPath, sfile, If(deletefile.TopOnly, SearchOption.TopDirectoryOnly, SearchOption.AllDirectories))
                            For Each sFoundFile As String In sFiles
                                ' Removing a matched file from the GAC is attempted first, and a
                                ' failure there is ignored so that the file itself is still
                                ' deleted.
                                If deletefile.GACRegister Then
                                    Try
                                        oPublish.GacRemove(sFoundFile)
                                    Catch ex As Exception

                                    End Try
                                End If
                                acDeleteFile(sFoundFile)
                                acLog("Arquivo Deletado (sArquivo): " & sFoundFile)
                            Next
                        End If
                    Else
                        If deletefile.GACRegister Then
                            Try
                                oPublish.GacRemove(deletefile.Name)
                            Catch ex As Exception

                            End Try
                        End If
                        ' Plain paths are passed on directly, because acDeleteFile itself skips
                        ' files that do not exist.
                        acDeleteFile(deletefile.Name)
                        acLog("Arquivo Deletado (sFile.Name): " & deletefile.Name)
                    End If

                Next
            End If
            If CurrentConfig.InstallDeleteFolder?.Count > 0 Then
                Message = "Verificando Pastas..."
                Console.WriteLine(Message)
                acLog(Message)
                For Each deleteFolder In CurrentConfig.InstallDeleteFolder
                    ' Folder paths are tag-expanded and deleted with all their contents, since
                    ' acDeleteFolder ignores files by default.
                    deleteFolder = FnTrataTags(deleteFolder)
                    If IO.Directory.Exists(deleteFolder) Then
                        acDeleteFolder(deleteFolder)
                        acLog("Folder Deletado: " & deleteFolder)
                    End If
                Next
            End If
            Message = "Iniciando extração de arquivos..." & vbCrLf & vbCrLf
            Console.WriteLine(Message)
            acLog(Message)
            ' Both uninstall lists must exist before extraction and shortcut creation start
            ' appending to them.
            If CurrentConfig.UninstallFiles Is Nothing Then CurrentConfig.UninstallFiles = New List(Of String)
            If CurrentConfig.UninstallFolders Is Nothing Then CurrentConfig.UninstallFolders = New List(Of String)

            ' A False result from extraction skips every later step and closes the window. The
            ' Finally block still launches the follow-up programs.
            If FnExtractFiles() Then

                'Criar Atalhos:

                If CurrentConfig.Icons?.Count > 0 Then
                    Message = "Criando atalhos..."
                    Console.WriteLine(Message)
                    acLog(Message)
                    TextLog &= Message & vbCrLf
                    ' A shortcut is made only when its expanded Source file exists. When the
                    ' target folder is missing, every path prefix that does not yet exist is
                    ' recorded before the folder is created. For example, creating "C:\A\B" with
                    ' "C:\A" present records only "C:\A\B\", so uninstall never removes folders
                    ' the install did not create.
                    For Each ic In CurrentConfig.Icons
                        Dim sFileName As String
                        ic.Name = FnTrataTags(ic.Name)
                        ic.Source = FnTrataTags(ic.Source)
                        ic.ToPath = FnTrataTags(ic.ToPath)
                        Dim sFolder As String = Nothing
                        If IO.File.Exists(ic.Source) Then
                            If Not Directory.Exists(ic.ToPath) Then
                                ic.ToPath = Replace(ic.ToPath, "/", "\")
                                Dim aFolders() As String = Split(ic.ToPath, "\")
                                For Each sFolderName As String In aFolders
                                    sFolder &= sFolderName & "\"
                                    If Not IO.Directory.Exists(sFolder) AndAlso Not CurrentConfig.UninstallFolders.Contains(sFolder) Then
                                        CurrentConfig.UninstallFolders.Add(sFolder)
                                        acLog("UninstallFolders: " & sFolder)
                                    End If
                                Next
                                Directory.CreateDirectory(ic.ToPath)
                            End If
                            ' The shortcut file is named after ic.Name with ".lnk" in the target
                            ' folder. It is recorded in UninstallFiles so that uninstall deletes
                            ' it.
                            sFileName = IO.Path.Combine(ic.ToPath, ic.Name & ".lnk")
                            CreateShortCut(ic.Source, sFileName, sFileName)
                            If CurrentConfig.UninstallFiles Is Nothing Then CurrentConfig.UninstallFiles = New List(Of String)
                            CurrentConfig.UninstallFiles.Add(sFileName)
                        End If

                    Next
                    ' Each finished step group adds one point on top of the roughly 90 reached
                    ' during extraction.
                    Progress += 1
                End If

                'Aqui vai a criação de arquivos de texto, etc...

                If CurrentConfig.Create?.Count > 0 Then
                    For Each Create In CurrentConfig.Create
                        ' Each Create entry writes a text file whose name, folder and content are
                        ' all tag-expanded. The folder is created when needed, and the file is
                        ' listed for removal.
                        Dim sFileName As String = FnTrataTags(Create.Name)
                        Dim sPath As String = FnTrataTags(Create.ToPath)
                        Dim sFileContent = FnTrataTags(Create.Source)
                        If Not Directory.Exists(sPath) Then
                            Directory.CreateDirectory(sPath)
                        End If
                        sFileName = IO.Path.Combine(sPath, sFileName)
                        If IO.File.Exists(sFileName) Then
                            ' An existing file is reset to Normal attributes first, so that a
                            ' read-only copy from an earlier install does not make WriteAllText
                            ' fail.
                            IO.File.SetAttributes(sFileName, IO.FileAttributes.Normal)
                        End If
                        IO.File.WriteAllText(sFileName, sFileContent)
                        If Create.IsReadOnly Then
                            ' This replaces all attributes with ReadOnly alone. A later reinstall
                            ' clears it again through the reset above.
                            IO.File.SetAttributes(sFileName, IO.FileAttributes.ReadOnly)
                        End If
                        If CurrentConfig.UninstallFiles Is Nothing Then CurrentConfig.UninstallFiles = New List(Of String)
                        CurrentConfig.UninstallFiles.Add(sFileName)
                        acLog("CurrentConfig.UninstallFiles.Add(sFileName): " & sFileName)
                    Next
                End If


                Dim sFileCOM As String

                If CurrentConfig.COMRegister?.Count > 0 Then
                    Dim sRemoveCOM As New List(Of String)
                    ' Each COM path is expanded and written back into the list, so the uninstaller
                    ' works with resolved paths. Paths whose file does not exist are left in the
                    ' list unregistered.
                    For iCom As Integer = 0 To CurrentConfig.COMRegister.Count - 1
                        sFileCOM = FnTrataTags(CurrentConfig.COMRegister.Item(iCom))
                        CurrentConfig.COMRegister(iCom) = sFileCOM
                        If IO.File.Exists(sFileCOM) Then
                            ' After a first failure registration is tried once more. Only files
                            ' that fail both attempts go to sRemoveCOM; the registered ones stay
                            ' in COMRegister, and those are the ones uninstall unregisters.
                            If Not TryRegOrUnRegCom(sFileCOM, True) Then
                                If Not TryRegOrUnRegCom(sFileCOM, True) Then
                                    sRemoveCOM.Add(sFileCOM)
                                End If
                            End If
                        End If
                    Next
                    ' Failures are removed only after the index loop ends, because removing inside
                    ' it would shift the indices still to be visited.
                    For Each s In sRemoveCOM
                        If CurrentConfig.COMRegister.Contains(s) Then
                            CurrentConfig.COMRegister.Remove(s)
                        End If
                    Next
                End If
                Progress += 1
                If CurrentConfig.UninstallFolders IsNot Nothing AndAlso CurrentConfig.UninstallFolders.Count > 0 Then
                    ' Sorting and then reversing orders the folders deepest first. For example,
                    ' "C:\A\" and "C:\A\B\" become "C:\A\B\", "C:\A\", so uninstall removes a
                    ' child before its parent.
                    CurrentConfig.UninstallFolders.Sort()
                    CurrentConfig.UninstallFolders.Reverse()
                End If
                If CurrentConfig.GACRegister?.Count > 0 Then
                    Dim sFile As String
                    Dim oPublish As New System.EnterpriseServices.Internal.Publish()
                    ' GAC paths are expanded and written back like the COM list. An install
                    ' failure is shown in TextLog and reported, and then the loop continues with
                    ' the next file.
                    For iGac As Integer = 0 To CurrentConfig.GACRegister.Count - 1
                        sFile = FnTrataTags(CurrentConfig.GACRegister.Item(iGac))
                        CurrentConfig.GACRegister(iGac) = sFile
                        If IO.File.Exists(sFile) Then
                            Try
                                TextLog &= "Registrando DLL: " & Path.GetFileName(sFile).Replace("DevExpress", "Jallavel")
                                oPublish.GacInstall(sFile)
                                TextLog &= " - OK" & vbCrLf
                            Catch ex As Exception
                                TextLog &= " - ERRO" & vbCrLf
                                MsgErr("GACInstall", ex, "DLL: " & sFile.Replace("DevExpress", "Jallavel"))
                            End Try
                        End If
                    Next
                End If

                Progress += 1

                ' Set once files, COM and GAC work are done. This is the flag that lets Next close
                ' the window on the files page. A failure in a later step goes to the Catch below,
                ' which also closes the window.
                bInstallSucess = True

                If CurrentConfig.Registry IsNot Nothing Then
                    Dim FailRegistry As New List(Of KeyRegistry)
                    If CurrentConfig.Registry.LocalMachine?.Count > 0 Then
                        Message = "Criando registros LocalMachine..."
                        Console.WriteLine(Message)
                        acLog(Message)
                        TextLog &= Message & vbCrLf
                        For Each RK In CurrentConfig.Registry.LocalMachine
                            Dim sSubKey As String = FnTrataTags(RK.SubKey)
                            Dim bPopulateKey As Boolean = False

                            ' A key with no Condition is always written, and otherwise
                            ' FnTrataConditions decides. An empty expanded subkey path counts as a
                            ' failure even when the condition passes.
                            If RK.Condition = Nothing Then
                                bPopulateKey = True
                            ElseIf FnTrataConditions(RK.Condition) Then
                                bPopulateKey = True
                            End If
                            If bPopulateKey AndAlso sSubKey = Nothing Then bPopulateKey = False
                            If bPopulateKey Then
                                Dim regKey As RegistryKey

                                ' On a 64-bit system the key is written explicitly into both the
                                ' 32-bit and the 64-bit registry views. An error in one view is
                                ' reported and does not stop the other.
                                If Environment.Is64BitOperatingSystem Then
                                    For Each bit In {RegistryView.Registry32, RegistryView.Registry64}
                                        Try
                                            Using baseKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, bit)
                                                If baseKey Is Nothing Then Continue For
                                                regKey = baseKey.OpenSubKey(sSubKey, True)
                                                If regKey Is Nothing Then regKey = baseKey.CreateSubKey(sSubKey, RegistryKeyPermissionCheck.ReadWriteSubTree)
                                                If regKey IsNot Nothing Then
                                                    Using regKey
                                                        For Each regValue In RK.Values
                                                            regKey.SetValue(FnTrataTags(regValue.Name), FnTrataTags(regValue.Data), regValue.Type)
                                                        Next
                                                    End Using
                                                End If
                                            End Using
                                        Catch ex As Exception
                                            MsgErr("acInstall-RegistroLocal", ex)
                                        End Try
                                    Next

                                End If
                                ' The key is then written once more through Registry.LocalMachine,
                                ' the view the running process sees by default, and on 32-bit
                                ' systems this is the only write.
                                regKey = Registry.LocalMachine.OpenSubKey(sSubKey, True)
                                If regKey Is Nothing Then regKey = Registry.LocalMachine.CreateSubKey(sSubKey, RegistryKeyPermissionCheck.ReadWriteSubTree)
                                If regKey IsNot Nothing Then
                                    Using regKey
                                        For Each regValue In RK.Values
                                            regKey.SetValue(FnTrataTags(regValue.Name), FnTrataTags(regValue.Data), regValue.Type)
                                            ' Value data is cleared only after the last write,
                                            ' since the view loop above still needed it. The
                                            ' entries keep their names and types, and the
                                            ' uninstall code needs only the names to delete them.
                                            regValue.Data = Nothing
                                        Next
                                    End Using
                                End If
                                For Each rv In RK.Values
                                    rv.Data = Nothing
                                Next
                            Else
                                ' Keys that were not written are collected and dropped from the
                                ' configuration after the loop, because a For Each loop cannot
                                ' remove from the list it enumerates. Uninstall therefore never
                                ' touches them.
                                FailRegistry.Add(RK)
                                Message = "Não foi possível adicionar o Registro LocalMachine: " & sSubKey
                                Console.WriteLine(Message)
                                TextLog &= Message & vbCrLf
                            End If
                            ' The condition is cleared on every key, whether it was written or
                            ' not.
                            RK.Condition = Nothing
                        Next
                    End If
                    If FailRegistry.Count > 0 Then
                        For Each rr In FailRegistry
                            If CurrentConfig.Registry.LocalMachine.Contains(rr) Then
                                CurrentConfig.Registry.LocalMachine.Remove(rr)
                            End If
                        Next
                        ' Emptied so the same list can collect the CurrentUser failures below.
                        FailRegistry.Clear()
                    End If

                    If CurrentConfig.Registry.LocalUser?.Count > 0 Then
                        Message = "Criando registros LocalUser..."
                        Console.WriteLine(Message)
                        acLog(Message)
                        TextLog &= Message & vbCrLf
                        ' Same steps as the LocalMachine block above, applied to the CurrentUser
                        ' hive: condition check, both views on 64-bit systems, the default view,
                        ' data clearing and failure removal.
                        For Each RK In CurrentConfig.Registry.LocalUser
                            Dim sSubKey As String = FnTrataTags(RK.SubKey)
                            Dim bPopulateKey As Boolean = False
                            If RK.Condition = Nothing Then
                                bPopulateKey = True
                            ElseIf FnTrataConditions(RK.Condition) Then
                                bPopulateKey = True
                            End If
                            If bPopulateKey AndAlso sSubKey = Nothing Then bPopulateKey = False
                            If bPopulateKey Then
                                Dim regKey As RegistryKey

                                If Environment.Is64BitOperatingSystem Then
                                    For Each bit In {RegistryView.Registry32, RegistryView.Registry64}
                                        Try
                                            Using baseKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.CurrentUser, bit)
                                                If baseKey Is Nothing Then Continue For
                                                regKey = baseKey.OpenSubKey(sSubKey, True)
                                                If regKey Is Nothing Then regKey = baseKey.CreateSubKey(sSubKey, RegistryKeyPermissionCheck.ReadWriteSubTree)

                                                If regKey IsNot Nothing Then
                                                    Using regKey
                                                        For Each regValue In RK.Values

                                                            regKey.SetValue(FnTrataTags(regValue.Name), FnTrataTags(regValue.Data), regValue.Type)
                                                        Next
                                                    End Using
                                                End If
                                            End Using
                                        Catch ex As Exception
                                            MsgErr("acInstall-RegistroUser", ex)
                                        End Try
                                    Next

                                End If

                                regKey = Registry.CurrentUser.OpenSubKey(sSubKey, True)
                                If regKey Is Nothing Then regKey = Registry.CurrentUser.CreateSubKey(sSubKey, RegistryKeyPermissionCheck.ReadWriteSubTree)
                                If regKey IsNot Nothing Then
                                    Using regKey
                                        For Each regValue In RK.Values
                                            regKey.SetValue(FnTrataTags(regValue.Name), FnTrataTags(regValue.Data), regValue.Type)
                                            regValue.Data = Nothing
                                        Next
                                    End Using
                                End If
                                For Each rv In RK.Values
                                    rv.Data = Nothing
                                Next
                            Else
                                FailRegistry.Add(RK)
                                Message = "Não foi possível adicionar o Registro LocalUser: " & sSubKey
                                Console.WriteLine(Message)
                                acLog(Message)
                                TextLog &= Message & vbCrLf
                            End If
                            RK.Condition = Nothing
                        Next
                    End If
                    If FailRegistry.Count > 0 Then
                        For Each rr In FailRegistry
                            If CurrentConfig.Registry.LocalUser.Contains(rr) Then
                                CurrentConfig.Registry.LocalUser.Remove(rr)
                            End If
                        Next
                        FailRegistry.Clear()
                    End If
                End If
                Progress += 1
                ' Registers the application in the user's list of installed programs only when the
                ' configuration asks for it.
                If CurrentConfig.RegisterApplication Then
                    Message = "Registrando aplicação..."
                    Console.WriteLine(Message)
                    acLog(Message)
                    TextLog &= Message & vbCrLf
                    acRegApp()
                End If
                ' The uninstaller is generated after every change to CurrentConfig above,
                ' including the mode flags set by FnExtractFiles. A failed FnCompile is not logged
                ' here and does not stop the install.
                Dim MyCompiler As New BrinerenComp
                MyCompiler.bUninstallCreation = True
                Message = "Gerando desinstalador..."
                Console.WriteLine(Message)
                acLog(Message)
                TextLog &= Message & vbCrLf
                If MyCompiler.FnCompile() Then
                    Message = "Desinstalador gerado com sucesso!"
                    Console.WriteLine(Message)
                    acLog(Message)
                    TextLog &= Message & vbCrLf
                End If
                Progress += 1
                If CurrentConfig.Run IsNot Nothing AndAlso CurrentConfig.Run.Count > 0 Then
                    ' Post-install programs run in list order. Each one waits as configured, and
                    ' any entry whose expanded file is missing is skipped.
                    If CurrentConfig.Run.Any(Function(x) x.RunAfterInstall) Then
                        Message = "Iniciando rotinas de pós-instalação."
                        TextLog &= Message & vbCrLf
                        For Each sFileRun In CurrentConfig.Run.Where(Function(x) x.RunAfterInstall)
                            If Not sFileRun.FileName = Nothing Then
                                Dim sFile As String = FnTrataTags(Trim(sFileRun.FileName))
                                ' Debug runs show the expanded command and arguments before they
                                ' are started.
                                If CommandArgs.bDebug Then MsgExclamation("Run After Install: " & sFile & vbCrLf & "Args: " & FnTrataTags(Trim(sFileRun.Args)))
                                If IO.File.Exists(sFile) Then
                                    Try
                                        Dim p As Process = Process.Start(sFile, FnTrataTags(Trim(sFileRun.Args)))
                                        ' WaitToCloseTime is configured in seconds and converted
                                        ' to milliseconds for the wait. For example, 30 becomes
                                        ' 30000; the setting itself is kept, as an entry that also
                                        ' ran before install must not be converted twice.
                                        ' A value of zero makes WaitForExit return at once. Any
                                        ' exception from the start or the wait is ignored.
                                        Dim nWaitTime As Integer = If(sFileRun.WaitToCloseTime > 0, sFileRun.WaitToCloseTime * 1000, sFileRun.WaitToCloseTime)
                                        p.WaitForExit(nWaitTime)
                                    Catch ex As Exception

                                    End Try
                                End If
                            End If
                        Next
                    End If
                End If
                If CurrentConfig.Services?.Count > 0 Then
                    Message = "Verificando Serviços..."
                    TextLog &= Message & vbCrLf

                    ' Named services flagged AfterInstallStart are started last, after the files
                    ' and registry are in place. This may install them first through
                    ' acServiceOper.
                    For Each srv In CurrentConfig.Services.Where(Function(x) x.AfterInstallStart AndAlso Not x.Name = Nothing)
                        acServiceOper(srv, True)
                    Next
                End If

                ' Successful end: the bar is full, the next button becomes an enabled "Finalizar",
                ' and cancel is disabled. The info box appears only in interactive runs.
                Progress = 100
                Message = "Instalação bem Sucedida!"
                Console.WriteLine(Message)
                acLog(Message)
                TextLog &= Message & vbCrLf
                IsRunning = False
                ButtonAvancarText = "Finalizar"
                ButtonAvancarIsEnabled = True
                ButtonCancelarIsEnabled = False
                If Not CommandArgs.bSilent Then MsgInfo(Message)
            Else

                ' Extraction failed, so the window is closed without any of the later steps.
                MyMainWindow.Dispatcher.BeginInvoke(Sub()
                                                        MyMainWindow.Close()
                                                    End Sub)
            End If
        Catch ex As Exception
            ' Any unhandled error in the install is reported, and the window is closed.
            MsgErr("acInstall", ex)
            MyMainWindow.Dispatcher.BeginInvoke(Sub()
                                                    MyMainWindow.Close()
                                                End Sub)

        Finally
            ' Runs whether the install succeeded or failed. It clears IsRunning, launches up to
            ' two command-line follow-up programs and every RunAfterList entry when their expanded
            ' file exists, and ignores launch errors.
            IsRunning = False
            If Not CommandArgs.RunAfterSetup = Nothing Then
                Dim sSpawn As String = FnTrataTags(Trim(CommandArgs.RunAfterSetup))
                If File.Exists(sSpawn) Then
                    Try
                        ' Administrator runs build a ProcessStartInfo with the "runas" verb. Other
                        ' runs start the program directly with the trimmed arguments.
                        If IsAdministrator() Then
                            Dim psi As New ProcessStartInfo(sSpawn, Trim(CommandArgs.RunAfterSetupArgs))
                            psi.Verb = "runas"
                            psi.UseShellExecute = False
                            Process.Start(psi)
                        Else
                            Process.Start(sSpawn, Trim(CommandArgs.RunAfterSetupArgs))
                        End If
                    Catch ex As Exception
                    End Try
                End If
            End If
            If Not CommandArgs.RunAfterSetup2 = Nothing Then
                Dim sSpawn As String = FnTrataTags(Trim(CommandArgs.RunAfterSetup2))
                If File.Exists(sSpawn) Then
                    Try
                        If IsAdministrator() Then
                            Dim psi As New ProcessStartInfo(sSpawn, Trim(CommandArgs.RunAfterSetup2Args))
                            psi.Verb = "runas"
                            psi.UseShellExecute = False
                            Process.Start(psi)
                        Else
                            Process.Start(sSpawn, Trim(CommandArgs.RunAfterSetup2Args))
                        End If
                    Catch ex As Exception
                    End Try
                End If
            End If
            If CommandArgs.RunAfterList IsNot Nothing AndAlso CommandArgs.RunAfterList.Count > 0 Then
                For Each RAInst In CommandArgs.RunAfterList
                    Dim sSpawn As String = FnTrataTags(Trim(RAInst.File))
                    If File.Exists(sSpawn) Then
                        Try
                            If IsAdministrator() Then
                                Dim psi As New ProcessStartInfo(sSpawn, Trim(RAInst.Args))
                                psi.Verb = "runas"
                                psi.UseShellExecute = False
                                Process.Start(psi)
                            Else
                                Process.Start(sSpawn, Trim(RAInst.Args))
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                Next
            End If

            ' Silent runs close the window on their own, since no user will press "Finalizar".
            If CommandArgs.bSilent Then
                MyMainWindow.Dispatcher.BeginInvoke(Sub()
                                                        MyMainWindow.Close()
                                                    End Sub)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Writes the Add or Remove Programs entry under the current user's Uninstall key, in a
    ''' prefixed subkey named after the configuration GUID. Nothing is written when the GUID is
    ''' empty. Errors are reported only through MsgErr.
    ''' </summary>
    Private Sub acRegApp()

        Try


            If Not CurrentConfig.Guid = Nothing AndAlso Not CurrentConfig.Guid = Guid.Empty Then
                Dim rkUninstaller As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall", True)


                If rkUninstaller Is Nothing Then rkUninstaller = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall")
                If rkUninstaller IsNot Nothing Then
                    Using rkUninstaller
                        Dim rkApp As RegistryKey = rkUninstaller.OpenSubKey("_Brineren{" & CurrentConfig.Guid.ToString & "}", True)
                        If rkApp Is Nothing Then rkApp = rkUninstaller.CreateSubKey("_Brineren{" & CurrentConfig.Guid.ToString & "}", RegistryKeyPermissionCheck.ReadWriteSubTree)
                        ' The name joins company and application with " - " when both exist, for
                        ' example "Co" and "App" give "Co - App". With only one of them, that one
                        ' is the whole name.
                        Dim DisplayName As String = Nothing
                        If Not CurrentConfig.CompanyName = Nothing Then DisplayName = CurrentConfig.CompanyName
                        If Not CurrentConfig.AppName = Nothing Then
                            If Not DisplayName = Nothing Then DisplayName &= " - "
                            DisplayName &= CurrentConfig.AppName
                        End If
                        Const Quote As String = """"
                        ' The uninstaller path is quoted so that paths with spaces work. The quiet
                        ' uninstall command is the same path with " /silent" appended.
                        Dim FileStartAppDir As String = Quote & FnTrataTags("{UninstallPath}") & Quote
                        rkApp.SetValue("DisplayName", DisplayName)
                        rkApp.SetValue("DisplayVersion", CurrentConfig.AppVersion)
                        rkApp.SetValue("DisplayIcon", FileStartAppDir)
                        ' The size is given in kilobytes. For example, 5,242,880 extracted bytes
                        ' give 5120. It counts every copy written by FnExtractFiles.
                        rkApp.SetValue("EstimatedSize", nTotalSize / 1024, RegistryValueKind.DWord)
                        rkApp.SetValue("HelpLink", CurrentConfig.AppPublisherURL)
                        rkApp.SetValue("InstallDate", Now.ToString("yyyy-MM-dd"))
                        rkApp.SetValue("InstallLocation", FnTrataTags(CurrentConfig.App))
                        rkApp.SetValue("NoModify", 1, RegistryValueKind.DWord)
                        rkApp.SetValue("NoRepair", 1, RegistryValueKind.DWord)
                        rkApp.SetValue("Publisher", CurrentConfig.AppPublisher)
                        rkApp.SetValue("QuietUninstallString", FileStartAppDir & " /silent")
                        rkApp.SetValue("UninstallString", FileStartAppDir)
                        rkApp.SetValue("URLInfoAbout", CurrentConfig.AppSupportURL)
                        rkApp.SetValue("URLUpdateInfo", CurrentConfig.AppUpdatesURL)

                        ' A counter of how many times this entry has been written, read with "0"
                        ' as the default. For example, a second install raises it from 1 to 2.
                        Dim nCountReg As Long = FnNuloZero(rkApp.GetValue("nCountReg", "0"))
                        rkApp.SetValue("nCountReg", nCountReg + 1)
                        rkApp.Close()

                    End Using
                End If
            End If
        Catch ex As Exception
            MsgErr("acRegApp", ex, , IDEMode)
        End Try
    End Sub
    ''' <summary>
    ''' Deletes the application's Uninstall subkey. The False argument means a missing subkey raises
    ''' no error, and nothing happens without a GUID or an Uninstall key.
    ''' </summary>
    Private Sub acUnRegApp()

        Try
            Dim rkUninstaller As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall", True)


            If rkUninstaller IsNot Nothing Then
                Using rkUninstaller
                    If Not CurrentConfig.Guid = Nothing AndAlso Not CurrentConfig.Guid = Guid.Empty Then
                        rkUninstaller.DeleteSubKey("_Brineren{" & CurrentConfig.Guid.ToString & "}", False)
                    End If
                End Using
            End If
        Catch ex As Exception
            MsgErr("acUnRegApp", ex, , IDEMode)
        End Try
    End Sub
    ''' <summary>
    ''' Full paths of every successfully extracted file. This list replaces UninstallFiles at the
    ''' end of extraction, before shortcuts and created files are added to it.
    ''' </summary>
    Dim FilesExtracted As List(Of String)
    ''' <summary>
    ''' Sum in bytes of the uncompressed sizes of all copies, including copies whose extraction
    ''' failed. It feeds the log message and EstimatedSize.
    ''' </summary>
    Dim nTotalSize As Long
    ''' <summary>
    ''' Runs the pre-install programs, then extracts the embedded "Files.zip" into each entry's
    ''' target folders. It records new folders and extracted files for uninstall and switches the
    ''' configuration into uninstall mode. It returns True when this completes, even if the archive
    ''' is absent, and False after a reported error.
    ''' </summary>
    Private Function FnExtractFiles() As Boolean

        Try

            IsIndeterminate = True
            Dim lst As New List(Of String)
1000:

            ' Pre-install programs run here, before the archive is opened, so they can prepare or
            ' free the target folders.
            If CurrentConfig.Run IsNot Nothing AndAlso CurrentConfig.Run.Count > 0 AndAlso CurrentConfig.Run.Any(Function(x) x.RunBeforeInstall) Then
                Message = "Iniciando rotinas de pré-instalação."
                TextLog &= Message & vbCrLf
                For Each sFileRun In CurrentConfig.Run.Where(Function(x) x.RunBeforeInstall)
1001:
                    If Not sFileRun.FileName = Nothing Then
                        Dim sFile As String = FnTrataTags(Trim(sFileRun.FileName))
                        If IO.File.Exists(sFile) Then
                            Try
                                Dim p As Process = Process.Start(sFile, FnTrataTags(Trim(sFileRun.Args)))
                                ' The configured seconds are converted to milliseconds for
                                ' WaitForExit, and zero means no wait.
                                Dim nWaitTime As Integer = If(sFileRun.WaitToCloseTime > 0, sFileRun.WaitToCloseTime * 1000, sFileRun.WaitToCloseTime)
                                p.WaitForExit(nWaitTime)
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                Next
            End If

1100:

            ' When the "Files.zip" resource is absent the stream is Nothing and extraction is
            ' skipped, but the mode switch and the True result below still happen.
            Using myStream As IO.Stream = Reflection.Assembly.GetEntryAssembly.GetManifestResourceStream("Files.zip")
                If myStream IsNot Nothing Then
1101:
                    Message = "Total de " & CurrentConfig.FileCount & " arquivos para serem extraidos."
                    TextLog &= Message & vbCrLf
                    FilesExtracted = New List(Of String)
                    Dim iFile As Integer
                    Dim sFullPath As String
                    Dim sFolder As String

1102:
                    Using zip As ZipArchive = New ZipArchive(myStream, ZipArchiveMode.Read)
                        ' Each InstallFiles entry lists its target folders in Dirs, separated by
                        ' semicolons. Every matching archive entry is copied into each of them, so
                        ' "{App};{App}\Backup" writes two copies of each file.
                        For Each InstallFile In CurrentConfig.InstallFiles
                            lst.Clear()

1103:
                            Dim aPaths As String() = InstallFile.Dirs.Split(";")
                            For Each sFolderName As String In aPaths
                                lst.Add(FnTrataTags(sFolderName))
                            Next
1104:
                            For Each sPath In lst
                                sPath = FnTrataTags(sPath)
                                sPath = Replace(sPath, "/", "\")
                                sFolder = Nothing
                                ' New folders are recorded the same way as for shortcuts, one path
                                ' prefix at a time, so that uninstall removes only folders this
                                ' run created.
                                Dim aFolders() As String = Split(sPath, "\")
                                For Each sFolderName As String In aFolders
                                    sFolder &= sFolderName & "\"
                                    If Not IO.Directory.Exists(sFolder) AndAlso Not CurrentConfig.UninstallFolders.Contains(sFolder) Then
                                        CurrentConfig.UninstallFolders.Add(sFolder)
                                    End If
                                Next

                                If Not IO.Directory.Exists(sPath) Then

                                    If Not CurrentConfig.UninstallFolders.Contains(sPath) Then
                                        CurrentConfig.UninstallFolders.Add(sPath)
                                    End If
                                    Directory.CreateDirectory(sPath)
                                End If

                            Next
1105:
                            For Each entry As ZipArchiveEntry In zip.Entries
                                ' An entry is selected when its folder inside the archive equals
                                ' InstallFile.File, so File names an archive folder, not a single
                                ' file. Entries at the archive root have an empty folder name, and
                                ' that also matches a File of Nothing under VB string comparison.
                                If Path.GetDirectoryName(entry.FullName) = InstallFile.File Then
                                    For Each sTargetPath In lst
                                        Do While bPauseRequested
                                        Loop
                                        ' The counters advance for every target copy, successful
                                        ' or not, so iFile can exceed FileCount when an entry has
                                        ' several target folders.
                                        nTotalSize += entry.Length
                                        iFile += 1
                                        sFullPath = IO.Path.Combine(sTargetPath, entry.Name)
1110:
                                        If FnExtractFile(entry, sFullPath) Then
1120:
                                            FilesExtracted.Add(sFullPath)
                                            Message = String.Format("Extraindo arquivos {0} de {1}...", iFile, CurrentConfig.FileCount)
                                            ' Progress = iFile / FileCount * 100 - 10. For
                                            ' example, file 5 of 10 gives 40, and the last file
                                            ' gives 90. VB's "/" is floating-point, so a FileCount
                                            ' of zero yields infinity rather than an exception.
                                            Progress = (iFile / CurrentConfig.FileCount * 100) - 10
                                        Else
                                            ' A file the user chose not to retry is logged and
                                            ' skipped, and extraction goes on with the next copy.
                                            TextLog &= "Não foi possível extrair: " & Path.GetFileName(entry.FullName) & vbCrLf
                                        End If
                                    Next

                                End If
                            Next

                        Next

                    End Using

                End If
            End Using

1200:
            ' Switching the configuration to uninstall mode and storing the extracted files happen
            ' before acInstall generates the uninstaller, which is built from this configuration.
            CurrentConfig.IsInInstallMode = False
1210:
            CurrentConfig.IsInUnInstallMode = True
1220:
            CurrentConfig.UninstallFiles = FilesExtracted
1230:
            lst.Clear()
            Message = "Arquivos extraidos, total de: " & ToPrettySize(nTotalSize, 2)
            TextLog &= Message & vbCrLf
            Return True

        Catch ex As Exception
            ' Errors are reported together with Erl and end extraction with False, which makes
            ' acInstall close the window.
            MsgErr("FnExtractFiles", ex, Erl)
        End Try
        Return False


    End Function
    ''' <summary>
    ''' Extracts one entry, overwriting any existing file. On failure it asks the user to retry. For
    ''' an .exe target it first looks for running processes with that file's name, for example
    ''' "tool" for "C:\App\tool.exe", and offers to kill them. Yes retries recursively, and No
    ''' returns False.
    ''' </summary>
    Private Function FnExtractFile(entry As ZipArchiveEntry, ToPath As String) As Boolean
        Try
            entry.ExtractToFile(ToPath, True)
            Return True
        Catch Ex2 As Exception
            Dim aProcs() As Process
            ' aProcs stays Nothing for targets that are not .exe, which selects the plain retry
            ' question below.
            If InStr(ToPath, ".exe", CompareMethod.Text) > 0 Then aProcs = System.Diagnostics.Process.GetProcessesByName(Path.GetFileName(ToPath).Replace(".exe", ""))
            Dim sNewMsg = Ex2.Message & vbCrLf & Ex2.InnerException?.Message & vbCrLf & vbCrLf
            If aProcs IsNot Nothing AndAlso aProcs.Count > 0 Then
                sNewMsg &= "Processos abertos: " & vbCrLf
                For Each P As Process In aProcs
                    sNewMsg &= "- " & P.Id & ": " & P.ProcessName & vbCrLf
                Next
                sNewMsg &= vbCrLf & "Deseja encerrar os processos automáticamente?"

            Else
                sNewMsg &= "Deseja tentar novamente?"
            End If


            If MsgQuestion(sNewMsg, "Erro") = System.Windows.MessageBoxResult.Yes Then
                If aProcs Is Nothing OrElse aProcs.Count = 0 Then
                    Return FnExtractFile(entry, ToPath)
                Else
                    For Each P In aProcs
                        Try
                            ' A process that cannot be killed is ignored, and the retry then fails
                            ' again or succeeds on its own.
                            P.Kill()
                        Catch ex As Exception

                        End Try
                    Next
                    DoEvents()
                    Thread.Sleep(1000) 'Aguardar 1 segundo para fechar o arquivo (editores podem segurar o arquivo por mais tempo)
                    Return FnExtractFile(entry, ToPath)
                End If
            Else
                Return False
            End If
        End Try
    End Function
    ''' <summary>
    ''' Deletes one file when it exists. A missing file is not an error. On failure the error is
    ''' reported and the user may retry.
    ''' </summary>
    Private Sub acDeleteFile(sFile As String)
        Try
            If File.Exists(sFile) Then File.Delete(sFile)
        Catch ex As Exception
            MsgErr("acDeleteFile", ex, "ST: " & ex.StackTrace, IDEMode)
            ' Every Yes adds another level of recursion and another prompt.
            If MsgQuestion("Não foi possível excluir o arquivo: " & sFile & "!" & vbCrLf & vbCrLf & "Deseja tentar novamente?", "Limpeza") = System.Windows.MessageBoxResult.Yes Then
                acDeleteFile(sFile)
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Builds a .lnk file through the Windows Script Host shell object. The target's own folder
    ''' becomes the working directory, and the first icon inside the target file becomes the icon.
    ''' Errors are reported and no exception is raised to the caller.
    ''' </summary>
    Private Sub CreateShortCut(FromExe As String, FileName As String, ToPath As String)
        Try
            Dim WShell As New IWshRuntimeLibrary.WshShell
            Dim Shortcut As IWshRuntimeLibrary.IWshShortcut
            Shortcut = CType(WShell.CreateShortcut(ToPath), IWshRuntimeLibrary.IWshShortcut)

            'this will set the properties of the shortcut appropriate for the file path provided.
            Shortcut.TargetPath = FromExe
            Shortcut.WindowStyle = 1I
            Shortcut.WorkingDirectory = IO.Path.GetDirectoryName(FromExe)
            Shortcut.IconLocation = FromExe & ", 0" 'icons

            ' A blank argument string is stored as empty rather than left unset.
            If String.IsNullOrWhiteSpace(Shortcut.Arguments) Then
                Shortcut.Arguments = String.Empty
            End If

            'finally save the shortcut 
            Shortcut.Save()
            Shortcut = Nothing

        Catch ex As Exception
            MsgErr("CreateShortCut", ex, "Não foi possível criar o atalho para o arquivo " & Path.GetFileName(FromExe), IDEMode)
        End Try
    End Sub
    ''' <summary>
    ''' With bIgnoreFiles True the folder is deleted with everything in it. With False it is deleted
    ''' only when it holds no files directly. Subfolders do not block it and are removed recursively
    ''' along with their contents. For example, a folder holding only an empty subfolder is deleted,
    ''' while one holding a file is kept.
    ''' </summary>
    Private Sub acDeleteFolder(sFolder As String, Optional bIgnoreFiles As Boolean = True)
        Try
            If bIgnoreFiles Then
                If Directory.Exists(sFolder) Then Directory.Delete(sFolder, True)
            Else
                If Directory.Exists(sFolder) Then
                    Dim aFiles() As String = System.IO.Directory.GetFiles(sFolder)
                    If aFiles.Count > 0 Then
                        ' Exit Try leaves the Try block without deleting, which keeps folders that
                        ' still hold files.
                        Exit Try
                    End If
                    Directory.Delete(sFolder, True)
                End If

            End If
        Catch ex As Exception
            MsgErr("acDeleteFolder", ex, "ST: " & ex.StackTrace, IDEMode)
            If MsgQuestion("Não foi possível excluir a pasta: " & sFolder & "!" & vbCrLf & vbCrLf & "Deseja tentar novamente?", "Limpeza") = System.Windows.MessageBoxResult.Yes Then
                acDeleteFolder(sFolder, bIgnoreFiles)
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Undoes an install from the lists CurrentConfig recorded. It stops and removes services, runs
    ''' pre-uninstall programs, and deletes files and then folders. It unregisters COM and GAC
    ''' assemblies, deletes registry values and keys, and removes the program entry and DelPath. It
    ''' then runs post-uninstall programs, and always ends by closing the window and exiting the
    ''' process.
    ''' </summary>
    Public Sub acUninstall()
        Try
            Message = "Desinstalando..."
            TextLog = Message & vbCrLf
            'Parar os serviços 
            If CurrentConfig.Services?.Count > 0 Then
                ' Services flagged for stopping or for removal are stopped first, so their files
                ' are no longer in use when they are deleted.
                For Each srv In CurrentConfig.Services.Where(Function(x) (x.UnInstallStop OrElse x.Uninstall) AndAlso Not x.Name = Nothing)
                    acServiceOper(srv, False)
                    If srv.Uninstall Then
                        Dim AppUnSrvDom As AppDomain = Nothing
                        Try
                            If IO.File.Exists(FnTrataTags(srv.FilePath)) Then
                                Message = "Removendo Serviço..."
                                TextLog &= Message & vbCrLf
                                ' The service assembly is loaded into a separate AppDomain for the
                                ' removal. Unloading that domain in Finally releases the assembly
                                ' instead of keeping it loaded in this process while its file is
                                ' deleted.
                                AppUnSrvDom = AppDomain.CreateDomain("UninstallerDomain")
                                Using ins As AssemblyInstaller = CType(AppUnSrvDom.CreateInstance(GetType(AssemblyInstaller).Assembly.FullName, GetType(AssemblyInstaller).FullName, False, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.CreateInstance Or Reflection.BindingFlags.ExactBinding, Nothing, New Object() {FnTrataTags(srv.FilePath), Nothing}, Nothing, Nothing).Unwrap(), AssemblyInstaller)
                                    ins.UseNewContext = True
                                    ins.Uninstall(Nothing)
                                End Using
                                Message = "Serviço Removido!"
                                TextLog &= Message & vbCrLf
                                ' A fixed two-second pause follows each service removal.
                                Thread.Sleep(2000)
                            End If


                        Catch ex As Exception
                            Message = "Erro ao remover serviço: " & ex.Message & vbCrLf & ex.InnerException?.Message
                            TextLog &= Message & vbCrLf
                        Finally
                            If AppUnSrvDom IsNot Nothing Then AppDomain.Unload(AppUnSrvDom)
                        End Try
                    End If
                Next
            End If

            ' Pre-uninstall programs are the UninstallRun entries flagged RunBeforeInstall, and
            ' post-uninstall ones further down use RunAfterInstall.
            If CurrentConfig.UninstallRun IsNot Nothing AndAlso CurrentConfig.UninstallRun.Count > 0 AndAlso CurrentConfig.UninstallRun.Any(Function(x) x.RunBeforeInstall) Then
                Message = "Iniciando rotinas de pré-desinstalação."
                TextLog &= Message & vbCrLf
                For Each sFileRun In CurrentConfig.UninstallRun.Where(Function(x) x.RunBeforeInstall)

                    If Not sFileRun.FileName = Nothing Then
                        Dim sFile As String = FnTrataTags(Trim(sFileRun.FileName))
                        If IO.File.Exists(sFile) Then
                            Try
                                Dim p As Process = Process.Start(sFile, FnTrataTags(Trim(sFileRun.Args)))
                                ' The seconds are turned into milliseconds, as in the install
                                ' routines.
                                Dim nWaitTime As Integer = If(sFileRun.WaitToCloseTime > 0, sFileRun.WaitToCloseTime * 1000, sFileRun.WaitToCloseTime)
                                p.WaitForExit(nWaitTime)
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                Next
            End If

            ' Progress counts files plus folders. Only file deletions advance iFile, so with 8
            ' files and 2 folders the bar moves in steps of 10 up to 80 and stays there through
            ' the folder loop.
            Dim iFiles As Long
            If CurrentConfig.UninstallFiles IsNot Nothing Then iFiles = CurrentConfig.UninstallFiles.Count
            If CurrentConfig.UninstallFolders IsNot Nothing Then iFiles += CurrentConfig.UninstallFolders.Count
            Dim iFile As Long
            Message = "Apagando arquivos..."
            TextLog &= Message & vbCrLf
            If CurrentConfig.UninstallFiles?.Count > 0 Then
                For Each sFile In CurrentConfig.UninstallFiles
                    acDeleteFile(sFile)
                    iFile += 1
                    If iFiles > 0 Then Progress = iFile / iFiles * 100

                Next
            End If

            Message = "Apagando pastas..."
            TextLog &= Message & vbCrLf
            If CurrentConfig.UninstallFolders?.Count > 0 Then

                For Each sFolder In CurrentConfig.UninstallFolders
                    ' Folders are taken in the deepest-first order set during install, and any
                    ' folder that still holds files is kept.
                    acDeleteFolder(sFolder, False)
                    If iFiles > 0 Then Progress = iFile / iFiles * 100
                Next
            End If
            If CurrentConfig.COMRegister?.Count > 0 Then
                Message = "Removendo registro de DLL's COM"
                TextLog &= Message & vbCrLf
                Dim sFileCOM As String
                ' Paths are expanded and written back. Unregistering is attempted up to three
                ' times, and the final result is ignored.
                For iCom As Integer = 0 To CurrentConfig.COMRegister.Count - 1
                    sFileCOM = FnTrataTags(CurrentConfig.COMRegister.Item(iCom))
                    CurrentConfig.COMRegister(iCom) = sFileCOM
                    If File.Exists(sFileCOM) Then
                        If Not TryRegOrUnRegCom(sFileCOM, False) Then
                            If Not TryRegOrUnRegCom(sFileCOM, False) Then
                                TryRegOrUnRegCom(sFileCOM, False)
                            End If
                        End If
                    End If
                Next
            End If
            If CurrentConfig.GACRegister?.Count > 0 Then
                Message = "Removendo registro de DLL's NET"
                TextLog &= Message & vbCrLf
                Dim sFile As String
                Dim oPublish As New System.EnterpriseServices.Internal.Publish()
                For iGac As Integer = 0 To CurrentConfig.GACRegister.Count - 1
                    sFile = FnTrataTags(CurrentConfig.GACRegister.Item(iGac))
                    CurrentConfig.GACRegister(iGac) = sFile
                    If File.Exists(sFile) Then
                        Try
                            ' A failed GAC removal is reported, and the loop continues with the
                            ' next assembly.
                            oPublish.GacRemove(sFile) 'Aqui ele já remove a referencia e desistala a DLL do GAC
                        Catch ex As Exception
                            MsgErr("GACRemove", ex, "DLL: " & sFile)
                        End Try
                    End If
                Next
            End If


            If CurrentConfig.Registry IsNot Nothing Then

                If CurrentConfig.Registry.LocalMachine?.Count > 0 Then
                    Message = "Removendo registro da LocalMachine"
                    TextLog &= Message & vbCrLf
                    ' Deletes only the value names that were recorded, then removes the whole
                    ' subkey unless KeyPreserve is set. On 64-bit systems both registry views are
                    ' cleaned, and the default view is cleaned after them.
                    For Each RK In CurrentConfig.Registry.LocalMachine

                        Dim sSubKey As String = FnTrataTags(RK.SubKey)
                        Dim reg As RegistryKey
                        If Environment.Is64BitOperatingSystem Then
                            For Each bit In {RegistryView.Registry32, RegistryView.Registry64}
                                Using baseKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, bit)
                                    reg = baseKey.OpenSubKey(sSubKey, True)
                                    If reg IsNot Nothing Then

                                        Using reg
                                            For Each regValue In RK.Values
                                                reg.DeleteValue(regValue.Name, False)
                                            Next
                                            If Not RK.KeyPreserve Then baseKey.DeleteSubKey(sSubKey)
                                        End Using
                                    End If
                                End Using
                            Next
                        End If

                        reg = Registry.LocalMachine.OpenSubKey(sSubKey, True)
                        If reg IsNot Nothing Then
                            Using reg
                                For Each regValue In RK.Values
                                    reg.DeleteValue(regValue.Name, False)
                                Next
                                If Not RK.KeyPreserve Then Registry.LocalMachine.DeleteSubKey(sSubKey)
                            End Using
                        End If
                    Next
                End If

                If CurrentConfig.Registry.LocalUser?.Count > 0 Then
                    Message = "Removendo registro do LocaUser"
                    TextLog &= Message & vbCrLf
                    For Each RK In CurrentConfig.Registry.LocalUser

                        Dim sSubKey As String = FnTrataTags(RK.SubKey)
                        Dim reg As RegistryKey
                        If Environment.Is64BitOperatingSystem Then
                            For Each bit In {RegistryView.Registry32, RegistryView.Registry64}
                                Using baseKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.CurrentUser, bit)
                                    reg = baseKey.OpenSubKey(sSubKey, True)
                                    If reg IsNot Nothing Then

                                        Using reg
                                            For Each regValue In RK.Values
                                                reg.DeleteValue(regValue.Name, False)
                                            Next
                                            If Not RK.KeyPreserve Then baseKey.DeleteSubKey(sSubKey)
                                        End Using
                                    End If
                                End Using
                            Next
                        End If
                        reg = Registry.CurrentUser.OpenSubKey(sSubKey, True)
                        If reg IsNot Nothing Then
                            Using reg
                                For Each regValue In RK.Values
                                    reg.DeleteValue(regValue.Name, False)
                                Next
                                If Not RK.KeyPreserve Then Registry.CurrentUser.DeleteSubKey(sSubKey)
                            End Using
                        End If
                    Next

                End If
            End If
            If CurrentConfig.RegisterApplication Then
                Message = "Removendo aplicação do registro..."
                TextLog &= Message & vbCrLf
                ' The final steps have no measurable size, so the bar switches back to a marquee.
                Progress = 0
                IsIndeterminate = True
                acUnRegApp()
            End If
            'rotina para apagar pasta / sub
            If Not CommandArgs.DelPath = Nothing AndAlso Directory.Exists(CommandArgs.DelPath) Then
                Try
                    Directory.Delete(CommandArgs.DelPath, True)
                Catch ex As Exception

                End Try
            End If
            If CurrentConfig.UninstallRun IsNot Nothing AndAlso CurrentConfig.UninstallRun.Count > 0 AndAlso CurrentConfig.UninstallRun.Any(Function(x) x.RunAfterInstall) Then
                Message = "Iniciando rotinas de pós-desinstalação."
                TextLog &= Message & vbCrLf
                For Each sFileRun In CurrentConfig.UninstallRun.Where(Function(x) x.RunAfterInstall)

                    If Not sFileRun.FileName = Nothing Then
                        Dim sFile As String = FnTrataTags(Trim(sFileRun.FileName))
                        If IO.File.Exists(sFile) Then
                            Try
                                Dim p As Process = Process.Start(sFile, FnTrataTags(Trim(sFileRun.Args)))
                                Dim nWaitTime As Integer = If(sFileRun.WaitToCloseTime > 0, sFileRun.WaitToCloseTime * 1000, sFileRun.WaitToCloseTime)
                                p.WaitForExit(nWaitTime)
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                Next
            End If

            IsIndeterminate = False
            ' Marks success so that the files page's finish button closes the window. The message
            ' box appears only in interactive runs.
            bInstallSucess = True
            Message = "Desinstalação bem Sucedida!"
            TextLog &= Message & vbCrLf
            If Not CommandArgs.bSilent Then MsgInfo(Message)
        Catch ex As Exception
            MsgErr("acUninstall", ex)
        Finally
            ' Only the first follow-up program is launched here. Launch errors are ignored.
            If Not CommandArgs.RunAfterSetup = Nothing Then
                Dim sSpawn As String = FnTrataTags(Trim(CommandArgs.RunAfterSetup))
                If File.Exists(sSpawn) Then
                    Try
                        Process.Start(sSpawn, Trim(CommandArgs.RunAfterSetupArgs))
                    Catch ex As Exception
                    End Try
                End If
            End If
            ' The window is closed and the process exits with code 0 whether the uninstall
            ' succeeded or failed.
            MyMainWindow.Dispatcher.BeginInvoke(Sub()
                                                    MyMainWindow.Close()
                                                    Environment.Exit(0)
                                                End Sub)
        End Try
    End Sub
End Class
