' Shows a modal message dialog in place of the standard message box, with a caption, a message, an
' optional footer, an icon and a chosen set of OK/Yes/No/Cancel buttons. Every public helper in
' the module goes through MsgGeneric, which picks a dispatcher, builds a MsgBox2 window, fills its
' MsgBox2View and blocks in ShowDialog. The window binds to that view through DataContext. Each
' button handler writes its MessageBoxResult into View.Result before closing, and MsgGeneric
' returns that value once the dialog has closed. The window refuses any close that is not started
' by one of its buttons.
Imports System.Windows

Partial Public Class MsgBox2

    ''' <summary>
    ''' Holds everything the window shows plus the answer that MsgGeneric reads back. It is created
    ''' together with the window and becomes its DataContext, so the markup's bindings read from
    ''' this instance.
    ''' </summary>
    Public View As MsgBox2View = New MsgBox2View
    ''' <summary>
    ''' Every button handler sets this before calling Close; Window_Closing cancels any close
    ''' attempted while it is still False.
    ''' </summary>
    Private bClicked As Boolean

    Sub New()
        InitializeComponent()
        ' Set after InitializeComponent; the bindings declared in the markup resolve their paths
        ' against View.
        DataContext = View
    End Sub

    Private Sub BtnOK_Click(sender As Object, e As RoutedEventArgs)
        ' Result is written before Close so that it is already set when ShowDialog returns in
        ' MsgGeneric. The Yes, No and Cancel handlers follow the same order.
        View.Result = MessageBoxResult.OK
        ' This must be True before Close runs, otherwise Window_Closing cancels this very close.
        bClicked = True
        Close()
    End Sub
    Private Sub btnYes_Click(sender As Object, e As RoutedEventArgs)
        View.Result = MessageBoxResult.Yes
        bClicked = True
        Close()
    End Sub
    Private Sub btnNo_Click(sender As Object, e As RoutedEventArgs)
        View.Result = MessageBoxResult.No
        bClicked = True
        Close()
    End Sub
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        View.Result = MessageBoxResult.Cancel
        bClicked = True
        Close()
    End Sub
    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs)
        ' Any close not started by a button handler, such as the title-bar close button or Alt+F4,
        ' is cancelled. Because of this, the dialog ends only after a button has set Result.
        If bClicked = False Then
            e.Cancel = True
        End If
    End Sub

    Private Sub Window_ContentRendered(sender As Object, e As EventArgs)

        ' Queued with BeginInvoke so that it runs after this handler returns, rather than inside
        ' the ContentRendered event.
        Dispatcher.BeginInvoke(
            Sub()
                DoEvents()
                ' Focus goes to the first visible button in the order OK, Yes, No, Cancel. For
                ' YesNo that is Yes; for OKCancel it is OK. If no button is visible, nothing is
                ' focused here.
                If View.ButtonOkIsVisible = True Then
                    btnOk.Focus()
                    Exit Sub
                ElseIf View.ButtonYesIsVisible = True Then
                    btnYes.Focus()
                    Exit Sub
                ElseIf View.ButtonNoIsVisible = True Then
                    btnNo.Focus()
                    Exit Sub
                ElseIf View.ButtonCancelIsVisible = True Then
                    btnCancel.Focus()
                    Exit Sub
                End If
            End Sub
            )
    End Sub

End Class

''' <summary>
''' Entry points for showing MsgBox2. Each public helper fixes the buttons and the icon and passes
''' the rest of its arguments through to MsgGeneric.
''' </summary>
Public Module MsgBox2Module

    ''' <summary>
    ''' Shows the dialog, waits for it to close and returns the MessageBoxResult of the button that
    ''' was clicked. Title and FooterMessage treat Nothing and empty text alike. Image chooses both
    ''' the default caption and the icon.
    ''' </summary>
    Private Function MsgGeneric(ByVal Message As String, Optional ByVal Title As String = Nothing, Optional ByVal Buttons As MessageBoxButton = MessageBoxButton.OK, Optional ByVal Image As MessageBoxImage = MessageBoxImage.Warning, Optional ByVal Owner As Window = Nothing, Optional ByVal FooterMessage As String = Nothing) As MessageBoxResult

        Dim ThreadObj As System.Windows.Threading.Dispatcher
        ' Assigned inside the delegate and read after Invoke returns. Invoke runs the delegate
        ' synchronously, so the value is set by then.
        Dim MsgReturn As MsgBox2View = Nothing

        ' A thread in a single-threaded apartment hosts the window on its own dispatcher; any
        ' other thread hands the work to the application's dispatcher.
        ' Dispatcher.CurrentDispatcher creates a dispatcher for the current thread if it has none
        ' yet.
        If System.Windows.Threading.Dispatcher.CurrentDispatcher.Thread.GetApartmentState = System.Threading.ApartmentState.STA Then
            ThreadObj = System.Windows.Threading.Dispatcher.CurrentDispatcher
        Else
            ThreadObj = Application.Current.Dispatcher
        End If

        ' Invoke blocks the caller until the whole delegate has finished, including the modal
        ' ShowDialog.
        ThreadObj.Invoke(
            Sub()
                ' Every call creates a new window and a new view; neither is reused between calls.
                Dim MsgBox2 As New MelraRio.MsgBox2
                MsgReturn = MsgBox2.View

                ' A given Owner is the owner. Otherwise mShared.MyMainWindow becomes the owner
                ' when that window is loaded; a window that is not loaded is never set as owner.
                If Owner Is Nothing Then
                    If mShared.MyMainWindow IsNot Nothing Then
                        If mShared.MyMainWindow.IsLoaded = True Then
                            MsgBox2.Owner = mShared.MyMainWindow
                        End If
                    End If
                Else
                    MsgBox2.Owner = Owner
                End If

                ' Sets the window caption and the icon from Image. Asterisk has the same enum
                ' value as Information, Error as Hand and Stop, and Warning as Exclamation.
                ' Warning keeps the view's default PathMsgBoxAttention icon. None, or any other
                ' value, changes neither the caption nor the icon.
                Select Case Image
                    Case MessageBoxImage.Asterisk
                        MsgBox2.Title = "Informação"
                        MsgReturn.PathIcon = MsgBox2View.PathMsgBoxInfo
                    Case MessageBoxImage.Error ' Hand
                        MsgBox2.Title = "Erro"
                        MsgReturn.PathIcon = MsgBox2View.PathMsgBoxError
                    Case MessageBoxImage.Warning ' Exclamation
                        MsgBox2.Title = "Alerta"
                    Case MessageBoxImage.Question
                        MsgBox2.Title = "Pergunta"
                        MsgReturn.PathIcon = MsgBox2View.PathMsgBoxInterroga
                End Select

                ' In Visual Basic, comparing a string with = Nothing is also True for an empty
                ' string. So an empty Title falls back to the caption chosen from Image above,
                ' e.g. "" with Image Error gives "Erro".
                If Title = Nothing Then
                    MsgReturn.Title = MsgBox2.Title
                Else
                    MsgReturn.Title = Title
                End If
                MsgReturn.Message = Message

                ' For the same reason, an empty FooterMessage counts as absent: it is not
                ' assigned and the footer stays hidden.
                If FooterMessage <> Nothing Then
                    ' FooterMessage's setter also raises a change notice for bFooterIsVisible, but
                    ' the flag only becomes True on the next line.
                    MsgReturn.FooterMessage = FooterMessage
                    MsgReturn.bFooterIsVisible = True
                End If

                ' Each flag is assigned explicitly, overriding the view's defaults (OK visible,
                ' the others hidden). OK shows OK alone; OKCancel shows OK and Cancel; YesNo shows
                ' Yes and No; YesNoCancel shows Yes, No and Cancel.
                MsgReturn.ButtonOkIsVisible = (Buttons = MessageBoxButton.OK) OrElse (Buttons = MessageBoxButton.OKCancel)
                MsgReturn.ButtonNoIsVisible = (Buttons = MessageBoxButton.YesNo) OrElse (Buttons = MessageBoxButton.YesNoCancel)
                MsgReturn.ButtonYesIsVisible = (Buttons = MessageBoxButton.YesNo) OrElse (Buttons = MessageBoxButton.YesNoCancel)
                MsgReturn.ButtonCancelIsVisible = (Buttons = MessageBoxButton.YesNoCancel) OrElse (Buttons = MessageBoxButton.OKCancel)

                ' Returns only after a button handler closes the window, because Window_Closing
                ' blocks every other close.
                MsgBox2.ShowDialog()

            End Sub
        )
        ' Holds the clicked button's value; MsgBox2View starts it as None.
        Return MsgReturn.Result

    End Function

    ''' <summary>
    ''' Exclamation equals Warning, so this shows the Alerta caption with the attention icon and a
    ''' single OK button; the result is discarded.
    ''' </summary>
    Public Sub MsgExclamation(ByVal Message As String, Optional ByVal Title As String = Nothing, Optional ByVal Owner As Window = Nothing, Optional ByVal FooterMessage As String = Nothing)
        MsgGeneric(Message, Title, MessageBoxButton.OK, MessageBoxImage.Exclamation, Owner, FooterMessage)
    End Sub
    ''' <summary>
    ''' Information equals Asterisk, which gives the Informação caption and the info icon with a
    ''' single OK button.
    ''' </summary>
    Public Sub MsgInfo(ByVal Message As String, Optional ByVal Title As String = Nothing, Optional ByVal Owner As Window = Nothing, Optional ByVal FooterMessage As String = Nothing)
        MsgGeneric(Message, Title, MessageBoxButton.OK, MessageBoxImage.Information, Owner, FooterMessage)
    End Sub
    ''' <summary>
    ''' The only helper that hands the answer back: Yes or No, because those are the only buttons
    ''' the dialog shows.
    ''' </summary>
    Public Function MsgQuestion(ByVal Message As String, Optional ByVal Title As String = Nothing, Optional ByVal Owner As Window = Nothing, Optional ByVal FooterMessage As String = Nothing) As MessageBoxResult
        Return MsgGeneric(Message, Title, MessageBoxButton.YesNo, MessageBoxImage.Question, Owner, FooterMessage)
    End Function
    ''' <summary>
    ''' Shows the Erro caption with the error icon and a single OK button; the result is discarded.
    ''' </summary>
    Public Sub MsgError(ByVal Message As String, Optional ByVal Title As String = Nothing, Optional ByVal Owner As Window = Nothing, Optional ByVal FooterMessage As String = Nothing)
        MsgGeneric(Message, Title, MessageBoxButton.OK, MessageBoxImage.Error, Owner, FooterMessage)
    End Sub

End Module

#Disable Warning CA1001 ' Types that own disposable fields should be disposable
''' <summary>
''' Bindable state for one MsgBox2 window. Every setter stores its value and then calls Notify with
''' the property's name.
''' </summary>
Public Class MsgBox2View : Inherits BindableBase
#Enable Warning CA1001 ' Types that own disposable fields should be disposable

    ''' <summary>
    ''' The icon outlines are parsed once, when the type is first used, and shared by every
    ''' instance; MsgGeneric assigns them to PathIcon by reference.
    ''' </summary>
    Public Shared PathMsgBoxError As System.Windows.Media.Geometry = System.Windows.Media.Geometry.Parse("F1M79.45,67.394C79.715,67.7 79.981,68.005 80.245,68.312 80.294,68.368 80.348,68.42 80.402,68.472 80.465,68.534 80.529,68.596 80.589,68.661 81.138,69.246 81.684,69.834 82.23,70.422 83.388,71.667 84.584,72.955 85.782,74.196 87.663,76.144 89.597,78.107 91.468,80.005L93.296,81.862C94.944,83.538 95.057,87.273 93.512,89 91.606,91.129 89.992,92.864 88.434,94.457 87.038,95.883 85.717,96.577 84.396,96.577 82.998,96.577 81.662,95.833 80.189,94.236 78.552,92.46 76.793,90.726 75.091,89.05 74.17,88.141 73.217,87.203 72.292,86.265 71.873,85.84 71.489,85.391 71.118,84.957 70.839,84.63 70.575,84.321 70.298,84.022 69.541,83.207 68.78,82.397 68.019,81.586 67.023,80.525 65.992,79.428 64.989,78.337 64.721,78.047 64.498,77.744 64.275,77.426 63.316,78.492 62.36,79.56 61.404,80.628 60.057,82.134 58.71,83.639 57.354,85.137 57.006,85.521 56.634,85.867 56.274,86.202 55.958,86.496 55.66,86.774 55.385,87.068 55.019,87.46 54.657,87.883 54.307,88.291 53.842,88.833 53.361,89.393 52.841,89.921 52.403,90.366 51.97,90.819 51.536,91.272 50.075,92.798 48.564,94.377 46.844,95.683 46.04,96.294 44.847,96.36 44.371,96.36 43.831,96.36 42.818,96.282 42.106,95.76 40.726,94.749 39.582,93.456 38.474,92.206 38.045,91.721 37.6,91.22 37.155,90.75 36.986,90.572 36.819,90.391 36.651,90.21 36.338,89.871 36.041,89.55 35.729,89.242 33.408,86.952 33.403,84.215 35.714,81.734 37.04,80.311 38.347,78.817 39.611,77.372 40.919,75.877 42.271,74.332 43.655,72.851 46.307,70.014 49.087,67.289 51.485,64.958 51.895,64.559 51.999,64.38 52.024,64.319 51.997,64.256 51.886,64.068 51.434,63.643 50.566,62.827 49.779,61.929 49.017,61.061 48.688,60.685 48.358,60.309 48.022,59.94L47.875,59.776C47.778,59.667 47.681,59.557 47.578,59.454 46.767,58.642 45.953,57.835 45.139,57.027 43.317,55.22 41.433,53.352 39.623,51.466 38.207,49.99 36.373,48.022 34.752,45.883 33.341,44.021 33.727,41.157 35.612,39.497 35.822,39.312 36.014,39.033 36.217,38.736 36.431,38.424 36.653,38.102 36.946,37.802L37.329,37.41C38.772,35.935 40.264,34.409 41.829,32.995 42.549,32.345 43.446,32.002 44.424,32.002 45.634,32.002 46.846,32.532 47.836,33.494 49.045,34.669 50.21,35.914 51.336,37.118 51.847,37.665 52.358,38.211 52.874,38.753 53.757,39.678 54.641,40.601 55.525,41.525 57.63,43.723 59.806,45.995 61.922,48.258 62.639,49.024 63.283,49.836 63.966,50.695 64.067,50.823 64.17,50.953 64.274,51.083 64.734,50.568 65.189,50.054 65.643,49.542 67.241,47.739 68.75,46.037 70.356,44.347 71.868,42.756 73.446,41.186 74.973,39.669 75.984,38.664 77.029,37.626 78.041,36.594 78.732,35.889 79.328,35.175 79.812,34.47 80.867,32.933 82.387,32.051 83.984,32.051 85.244,32.051 86.452,32.584 87.476,33.592 89.755,35.835 91.625,37.758 93.34,39.851 95.383,42.344 95.07,45.239 92.525,47.406 92.194,47.687 91.902,48.068 91.592,48.471 91.35,48.786 91.099,49.112 90.808,49.421 90.236,50.027 89.643,50.624 89.069,51.202 88.522,51.752 87.956,52.321 87.418,52.889 86.862,53.477 86.316,54.109 85.788,54.72 85.578,54.964 85.368,55.207 85.157,55.449 84.915,55.725 84.677,56.004 84.439,56.283 83.962,56.842 83.47,57.42 82.949,57.971 82.281,58.678 81.589,59.379 80.921,60.057 80.351,60.634 79.781,61.212 79.221,61.798 78.389,62.667 77.645,63.456 76.969,64.303 76.957,64.332 76.945,64.376 76.938,64.418 77.744,65.429 78.611,66.427 79.45,67.394 M64.29,0C28.784,0 0,28.783 0,64.29 0,99.796 28.784,128.579 64.29,128.579 99.797,128.579 128.58,99.796 128.58,64.29 128.58,28.783 99.797,0 64.29,0")
    Public Shared PathMsgBoxAttention As System.Windows.Media.Geometry = System.Windows.Media.Geometry.Parse("F1M72.759,34.999C71.776,45.421 70.793,55.843 69.81,66.266 69.702,67.413 69.585,68.56 69.49,69.709 69.2,73.223 66.781,75.593 63.47,75.596 60.182,75.6 57.661,73.151 57.35,69.732 56.512,60.503 55.64,51.276 54.795,42.047 54.559,39.464 54.241,36.88 54.19,34.293 54.08,28.713 58.375,24.451 63.737,24.661 69.265,24.877 73.175,29.381 72.759,34.999 M63.427,98.12C58.931,98.107 55.32,94.475 55.32,89.967 55.32,85.441 58.886,81.837 63.407,81.791 67.899,81.746 71.56,85.358 71.598,89.872 71.637,94.431 67.97,98.132 63.427,98.12 M64.29,0C28.783,0 0,28.784 0,64.29 0,99.796 28.783,128.58 64.29,128.58 99.796,128.58 128.58,99.796 128.58,64.29 128.58,28.784 99.796,0 64.29,0")
    Public Shared PathMsgBoxInterroga As System.Windows.Media.Geometry = System.Windows.Media.Geometry.Parse("F1M85.546,55.585C84.482,57.318 83.151,58.841 81.665,60.231 79.15,62.583 76.298,64.499 73.505,66.485 71.278,68.068 69.799,70.127 68.917,72.701 68.571,73.711 68.019,74.687 67.389,75.554 66.569,76.682 65.273,77.051 63.937,77.21 62.415,77.393 60.92,77.305 59.589,76.454 57.482,75.108 56.634,73.078 56.658,70.659 56.686,67.738 57.92,65.302 59.813,63.151 61.985,60.682 64.673,58.812 67.218,56.776 69.125,55.249 70.958,53.659 72.249,51.536 74.078,48.526 73.556,43.466 70.372,41.214 69.218,40.397 67.942,39.901 66.551,39.663 64.424,39.299 62.317,39.371 60.262,40.021 57.917,40.762 56.401,42.459 55.307,44.578 54.705,45.744 54.161,46.94 53.563,48.109 52.977,49.254 52.251,50.299 51.156,51.026 49.573,52.076 47.825,52.2 46.017,51.87 44.871,51.66 43.834,51.195 42.978,50.379 41.754,49.214 41.304,47.74 41.326,46.103 41.362,43.342 42.226,40.832 43.761,38.557 46.401,34.644 50.077,32.07 54.42,30.352 56.744,29.433 59.157,28.94 61.629,28.674 61.738,28.662 61.844,28.621 61.952,28.594L65.895,28.594C67.249,28.779 68.61,28.923 69.956,29.156 73.347,29.741 76.571,30.801 79.518,32.628 81.418,33.806 83.07,35.25 84.427,37.031 86.607,39.892 87.593,43.156 87.762,46.715 87.914,49.901 87.214,52.868 85.546,55.585 M70.833,92.411C70.365,95.587 68.027,98.141 64.898,98.897 64.628,98.962 64.361,99.043 64.093,99.116L62.065,99.116C61.028,98.708 59.922,98.42 58.967,97.869 55.576,95.914 54.353,91.3 56.143,87.818 57.729,84.733 61.06,83.024 64.489,83.617 68.593,84.327 71.442,88.284 70.833,92.411 M64.29,0C28.784,0 0,28.784 0,64.29 0,99.797 28.784,128.58 64.29,128.58 99.797,128.58 128.58,99.797 128.58,64.29 128.58,28.784 99.797,0 64.29,0")
    Public Shared PathMsgBoxInfo As System.Windows.Media.Geometry = System.Windows.Media.Geometry.Parse("F1M75.158,91.84C75.041,98.201 71.234,102.045 65.187,102.07 59.122,102.095 55.169,98.285 55.095,91.965 54.981,82.311 54.984,72.654 55.109,63 55.19,56.703 59.191,52.847 65.217,52.879 71.182,52.91 75.046,56.847 75.164,63.179 75.254,67.954 75.182,72.733 75.179,77.51 75.175,82.286 75.246,87.065 75.158,91.84 M65.393,28.468C70.915,28.557 75.15,32.895 75.109,38.422 75.067,44.04 70.592,48.467 65.008,48.416 59.483,48.364 55.042,43.774 55.114,38.189 55.187,32.588 59.641,28.375 65.393,28.468 M64.29,0C28.784,0 0,28.784 0,64.29 0,99.797 28.784,128.58 64.29,128.58 99.796,128.58 128.58,99.797 128.58,64.29 128.58,28.784 99.796,0 64.29,0")

    Public Property Title As String

        Get
            Return m_Title
        End Get
        Set(ByVal value As String)
            m_Title = value
            Notify("Title")
        End Set
    End Property
    Private m_Title As String

    Public Property Message As String
        Get
            Return m_Message
        End Get
        Set(ByVal value As String)
            m_Message = value
            Notify("Message")
        End Set
    End Property
    Private m_Message As String

    Public Property FooterMessage As String
        Get
            Return m_FooterMessage
        End Get
        Set(ByVal value As String)
            m_FooterMessage = value
            Notify("FooterMessage")
            ' Raises a notice for bFooterIsVisible as well, although the flag's value changes only
            ' through its own setter.
            Notify("bFooterIsVisible")
        End Set
    End Property
    Private m_FooterMessage As String

    Public Property bFooterIsVisible As Boolean
        Get
            Return m_bFooterIsVisible
        End Get
        Set(ByVal value As Boolean)
            m_bFooterIsVisible = value
            Notify("bFooterIsVisible")
        End Set
    End Property
    Private m_bFooterIsVisible As Boolean

    Public Property PathIcon As Windows.Media.Geometry
        Get
            Return m_PathIcon
        End Get
        Set(ByVal value As Windows.Media.Geometry)
            m_PathIcon = value
            Notify("PathIcon")
        End Set
    End Property
    ''' <summary>
    ''' Starts as the attention icon, which MsgGeneric keeps for Warning and for any image it does
    ''' not map.
    ''' </summary>
    Private m_PathIcon As Windows.Media.Geometry = PathMsgBoxAttention

    Public Property Result As MessageBoxResult
        Get
            Return m_Result
        End Get
        Set(ByVal value As MessageBoxResult)
            m_Result = value
            Notify("Result")
        End Set
    End Property
    ''' <summary>
    ''' Stays None until a button handler sets it.
    ''' </summary>
    Private m_Result As MessageBoxResult = MessageBoxResult.None

    Public Property ButtonOkIsVisible As Boolean
        Get
            Return m_ButtonOkIsVisible
        End Get
        Set(ByVal value As Boolean)
            m_ButtonOkIsVisible = value
            Notify("ButtonOkIsVisible")
        End Set
    End Property
    ''' <summary>
    ''' OK is the only button visible by default, so outside design mode a view not configured by
    ''' MsgGeneric shows a single OK button.
    ''' </summary>
    Private m_ButtonOkIsVisible As Boolean = True

    Public Property ButtonYesIsVisible As Boolean
        Get
            Return m_ButtonYesIsVisible
        End Get
        Set(ByVal value As Boolean)
            m_ButtonYesIsVisible = value
            Notify("ButtonYesIsVisible")
        End Set
    End Property
    Private m_ButtonYesIsVisible As Boolean

    Public Property ButtonNoIsVisible As Boolean
        Get
            Return m_ButtonNoIsVisible
        End Get
        Set(ByVal value As Boolean)
            m_ButtonNoIsVisible = value
            Notify("ButtonNoIsVisible")
        End Set
    End Property
    Private m_ButtonNoIsVisible As Boolean

    Public Property ButtonCancelIsVisible As Boolean
        Get
            Return m_ButtonCancelIsVisible
        End Get
        Set(ByVal value As Boolean)
            m_ButtonCancelIsVisible = value
            Notify("ButtonCancelIsVisible")
        End Set
    End Property
    Private m_ButtonCancelIsVisible As Boolean

    Sub New()

        ' In the designer, this fills every text with sample content and shows the footer plus the
        ' Yes, No and Cancel buttons, while OK keeps its default True, so the layout can be
        ' previewed. At run time every field keeps its default.
        If mShared.IsInDesignMode = True Then
            ' For Design Mode Only
            bFooterIsVisible = True
            FooterMessage = "Design Mode Message"
            Title = "Design Mode Title"
            Message = "Deisgn mode Text" & vbCrLf & "More Text" & vbCrLf & "More Text 2 More Text 2 , More Text 2 ,More Text 2" & vbCrLf & vbCrLf & "Deisgn mode Text" & vbCrLf & "More Text" & vbCrLf & "More Text 2 More Text 2 , More Text 2 ,More Text 2 t 2 ,More Text 2t 2 ,More Text 2t 2 ,More Text 2"
            ButtonYesIsVisible = True
            ButtonNoIsVisible = True
            ButtonCancelIsVisible = True
        End If


    End Sub

End Class
