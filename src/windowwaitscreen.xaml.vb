' Shows a WPF progress window with a major and a minor bar, each with its own text block, and
' moves every call made off the UI thread onto the window's Dispatcher with Dispatcher.Invoke.
' Creating the window shows it straight away, sets its display mode and starts the arrow
' storyboard. Progress calls raise a private event whose handler fills in missing values, clamps
' them and writes them to the controls. closeWaitScreen sets forcedClose, so only a close the user
' starts raises the shared closeClicked event.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls

Public Class windowWaitScreen
    Public Enum DisplayModeOption
        MajorAndMinor
        Major
        None
    End Enum
    Public Delegate Sub InWrongThreadDelegateInitialize(displayMode As DisplayModeOption)
    Public Delegate Sub InWrongThreadDelegate()
    Public Delegate Sub InWrongThreadDelegateUpdateProgressBar(progressBar As ProgressBar, textblock As TextBlock, text As String, value As Nullable(Of Integer), maximum As Nullable(Of Integer))
    Public Shared Event closeClicked()
    ''' <summary>
    ''' The field starts as None, but both constructors call initialize, whose default mode is
    ''' Major.
    ''' </summary>
    Private _displayMode As DisplayModeOption = DisplayModeOption.None
    Public Property logDebugMajor As Boolean = False
    Public Property displayMode As DisplayModeOption
        Get
            Return _displayMode
        End Get
        Set(value As DisplayModeOption)
            If Not value = _displayMode Then
                _displayMode = value
            End If
            ' Visibility is applied again even when the value has not changed. None collapses both
            ' bars but keeps the current Height.
            Select Case _displayMode
                Case DisplayModeOption.MajorAndMinor
                    progressBarMajor.Visibility = Visibility.Visible
                    tbProgressMajor.Visibility = Visibility.Visible

                    progressBarMinor.Visibility = Visibility.Visible
                    tbProgressMinor.Visibility = Visibility.Visible
                    Height = 250
                Case DisplayModeOption.Major
                    progressBarMajor.Visibility = Visibility.Visible
                    tbProgressMajor.Visibility = Visibility.Visible

                    progressBarMinor.Visibility = Visibility.Collapsed
                    tbProgressMinor.Visibility = Visibility.Collapsed
                    Height = 200
                Case DisplayModeOption.None
                    progressBarMajor.Visibility = Visibility.Collapsed
                    tbProgressMajor.Visibility = Visibility.Collapsed

                    progressBarMinor.Visibility = Visibility.Collapsed
                    tbProgressMinor.Visibility = Visibility.Collapsed
            End Select
        End Set
    End Property
    ''' <summary>
    ''' Its only handler is attached in initialize. If initialize fails before AddHandler runs, the
    ''' progress methods raise an event that nothing handles.
    ''' </summary>
    Private Shadows Event updateProgressBarEvent(progressBar As ProgressBar, textblock As TextBlock, text As String, value As Nullable(Of Integer), maximum As Nullable(Of Integer))
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        initialize()
    End Sub


    Public Sub New(displayMode As DisplayModeOption)

        ' Dieser Aufruf ist für den Designer erforderlich.
        Try
            InitializeComponent()
            initialize(displayMode)
        Catch ex As Exception
            LogManager.logError(ex, "Exception during init of window wait screen.")
        End Try
    End Sub
    Sub initWaitScreen()
        If Not Dispatcher.CheckAccess Then
            Try
                ' Runs this same method again on the UI thread. If the waiting thread is
                ' interrupted, the exception is swallowed and nothing happens.
                Dispatcher.Invoke(New InWrongThreadDelegate(AddressOf initWaitScreen))
            Catch ex As System.Threading.ThreadInterruptedException
                'In this case threads > 1 will result in error (e.g. racing events)
            End Try
        Else
            If Not Me.IsVisible Then
                If Not isAlive() Then
                    Try
                        ' The replacement has the same title and logs major texts. This instance
                        ' is then closed, so callers must take the new window from
                        ' newWaitScreenObjectWhenOldIsNoLongerAlive.
                        Dim waitScreenWindow As New windowWaitScreen(DisplayModeOption.Major) With {.Title = Title, .logDebugMajor = True}
                        waitScreenWindow.Show()
                        Try
                            closeWaitScreen()
                        Catch ex As Exception
                        End Try
                        newWaitScreenObjectWhenOldIsNoLongerAlive = waitScreenWindow

                    Catch ex As Exception
                    End Try
                Else
                    Me.Visibility = Visibility.Visible
                End If
            End If
        End If
    End Sub
    Private Sub initialize(Optional displayMode As DisplayModeOption = DisplayModeOption.Major)
        Try
            If Not Dispatcher.CheckAccess Then
                Try
                    Dispatcher.Invoke(New InWrongThreadDelegateInitialize(AddressOf initialize),
displayMode)
                Catch ex As System.Threading.ThreadInterruptedException
                    'In this case threads > 1 will result in error (e.g. racing events)
                End Try
            Else

                ' The handler is attached before Show so that updates raised later reach
                ' updateProgressBar.
                AddHandler updateProgressBarEvent, AddressOf updateProgressBar

                Me.Show()
                ' The mode is set after Show, and its setter changes the named bars and text
                ' blocks and the window Height.
                Me.displayMode = displayMode

                tbProgressMajor.Text = ""
                tbProgressMinor.Text = ""
                ' TryFindResource returns Nothing when the key is not found, so the storyboard
                ' only starts if the resource exists.
                Dim storyboard As Media.Animation.Storyboard = TryFindResource("WaitStoryboardArrow")
                If Not IsNothing(storyboard) Then
                    storyboard.Begin()
                End If
            End If
        Catch ex As Exception
            LogManager.logError(ex, "window waitscreen initialized failed. ")
        End Try
    End Sub
    Public newWaitScreenObjectWhenOldIsNoLongerAlive As windowWaitScreen
    ''' <summary>
    ''' The parameter exists only so this method fits InWrongThreadDelegateInitialize for
    ''' Dispatcher.Invoke. Its value is ignored.
    ''' </summary>
    Public Sub closeWaitScreen(Optional unnecessary As DisplayModeOption = DisplayModeOption.None)
        If Not Dispatcher.CheckAccess Then
            Try
                Dispatcher.Invoke(New InWrongThreadDelegateInitialize(AddressOf closeWaitScreen), unnecessary)
            Catch ex As System.Threading.ThreadInterruptedException
                'In this case threads > 1 will result in error (e.g. racing events)
            End Try
        Else
            Try
                ' This is set before Close, so the Closing handler exits early and does not raise
                ' closeClicked.
                forcedClose = True
                Me.Close()

            Catch ex As Exception
                LogManager.logDebug("Exception in closeWaitScreen: " & ex.Message)
            End Try

        End If
    End Sub
    Private Sub updateProgressBar(progressBar As ProgressBar, textblock As TextBlock, text As String, value As Nullable(Of Integer), maximum As Nullable(Of Integer))
        If Not Dispatcher.CheckAccess Then
            Try
                Dispatcher.Invoke(New InWrongThreadDelegateUpdateProgressBar(AddressOf updateProgressBar), progressBar, textblock, text, value, maximum)
            Catch ex As System.Threading.ThreadInterruptedException
                'In this case threads > 1 will result in error (e.g. racing events)
            End Try
        Else
            Try
                ' Bars are matched by Name, not by reference. Only major texts are logged, and
                ' only when logDebugMajor is set.
                If progressBar.Name = progressBarMajor.Name AndAlso logDebugMajor Then
                    LogManager.logDebug(text)
                End If
                ' A missing value steps the bar by one: a current Value of 3 gives 4. A missing
                ' maximum keeps the bar's current Maximum.
                If Not value.HasValue Then
                    value = CInt(progressBar.Value + 1)
                End If
                If Not maximum.HasValue Then
                    maximum = CInt(progressBar.Maximum)
                End If
                ' Values above the maximum are clamped: value 12 with maximum 10 becomes 10.
                If value > maximum Then
                    value = maximum
                End If
                ' Minor texts get a counter prefix: value 4, maximum 10 and "Copying" give "[4|10]
                ' Copying". Text that already starts with "[" is left unchanged.
                If Not progressBar.Name = progressBarMajor.Name AndAlso
Not String.IsNullOrEmpty(text) AndAlso
Not text.StartsWith("[") Then
                    text = "[" & value & "|" & maximum & "] " & text
                End If
                ' While the window is hidden, the update is dropped and nothing is stored for
                ' later.
                If Me.IsVisible Then
                    textblock.Text = text
                    If progressBar.Name = progressBarMajor.Name Then
                        ' A major update clears the minor text but leaves the minor bar's value as
                        ' it is.
                        tbProgressMinor.Text = ""
                    End If
                    ' Maximum is set before Value, so a new value above the old maximum is not
                    ' coerced down by the ProgressBar.
                    If Not progressBar.Maximum = maximum Then
                        progressBar.Maximum = maximum
                    End If
                    progressBar.Value = value
                End If
            Catch ex As Exception
                LogManager.logError(ex, "Failed to update progressbar in show wait screen.")
            End Try
        End If
    End Sub
    Public Sub updateProgressMajor(text As String, value As Nullable(Of Integer), maximum As Integer)
        RaiseEvent updateProgressBarEvent(progressBarMajor, tbProgressMajor, text, value, maximum)
    End Sub
    ''' <summary>
    ''' Passes no value or maximum, so the major bar steps by one and keeps its maximum.
    ''' </summary>
    Public Sub updateProgressMajor(text As String)
        RaiseEvent updateProgressBarEvent(progressBarMajor, tbProgressMajor, text, Nothing, Nothing)
    End Sub
    Public Sub updateProgressMinor(text As String, value As Nullable(Of Integer), maximum As Integer)
        RaiseEvent updateProgressBarEvent(progressBarMinor, tbProgressMinor, text, value, maximum)

    End Sub
    ''' <summary>
    ''' With no maximum, the minor bar keeps its current Maximum, and the value is clamped to it.
    ''' </summary>
    Public Sub updateProgressMinor(text As String, value As Integer)
        RaiseEvent updateProgressBarEvent(progressBarMinor, tbProgressMinor, text, value, Nothing)

    End Sub
    ''' <summary>
    ''' Off the UI thread the check is marshalled to the UI thread; it returns False if that call is interrupted.
    ''' </summary>
    Public Function isAlive() As Boolean
        If Not Dispatcher.CheckAccess Then
            Try
                Return CBool(Dispatcher.Invoke(New Func(Of Boolean)(AddressOf isAlive)))
            Catch ex As System.Threading.ThreadInterruptedException
                'In this case threads > 1 will result in error (e.g. racing events)
            End Try
            Return False
        Else
            ' A window counts as alive only while it is both loaded and visible. A closed or
            ' hidden window returns False.
            If Me.IsLoaded AndAlso Me.IsVisible Then
                Return True
            Else
                Return False
            End If
        End If
    End Function


    ''' <summary>
    ''' Handles every close, including one from the title bar. The close is never cancelled; a close
    ''' the user starts only raises closeClicked.
    ''' </summary>
    Private Sub windowWaitScreen_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Try
            If forcedClose Then Exit Sub
            RaiseEvent closeClicked()
        Catch exw As Exception
            LogManager.logError(exw, "Failed to abort Thread")
        End Try
    End Sub

    ''' <summary>
    ''' Set only by closeWaitScreen and never reset, because the window is closing once it is set.
    ''' </summary>
    Private forcedClose As Boolean = False


End Class
