Imports Progress

''' <summary>
''' Each test runs on the one STA thread that UiThread keeps. Values caught inside the UI callbacks
''' are asserted only after UiThread.Run returns, and Run returns only once the test closes its host
''' form.
''' </summary>
Public Class ProgressTests

    ''' <summary>
    ''' The same four style flags the demo program passes, so every part of the window is built and
    ''' can be looked up by name.
    ''' </summary>
    Private Const ShowAll As SysProgress.FormStyle = SysProgress.FormStyle.iLeft_Right Or SysProgress.FormStyle.iShowTime _
        Or SysProgress.FormStyle.iShowProg Or SysProgress.FormStyle.iShowStop

    ''' <summary>A job reports through AsyncHelper, as the programs do; the window shows what it set.</summary>
    <Fact>
    Public Sub JobThroughAsyncHelperSetsTheProgressWindow()
        ' These locals are written in the RunWorkerCompleted handler on the UI thread. They are
        ' read only after Run has waited for the host to close, so the test thread sees the final
        ' values.
        Dim shown, hasImage, stopedOpen, stopedClosed, goneAfterClose As Boolean
        Dim caption As String = Nothing, prompt As String = Nothing, promptText As String = Nothing
        Dim max, value As Integer
        UiThread.Run(
            Sub(host)
                ' The helper is given the host form, the style flags and an animation type. The
                ' checks below find the window it opens among the open forms as FrmProgress.
                Dim helper As New AsyncHelper(host, ShowAll, SysProgress.AviType.iCopy)
                AddHandler helper.DoWork,
                    Sub()
                        helper.SetCaption("Transfer")
                        helper.SetPrompt("Account 1001")
                        ' The two-argument call sets maximum 26 and value 5. The one-argument call
                        ' that follows moves only the value, so the bar must end at maximum 26 and
                        ' value 6.
                        helper.SetProgressValue(26, 5)
                        helper.SetProgressValue(6)
                    End Sub
                AddHandler helper.RunWorkerCompleted,
                    Sub()
                        ' Every report is handled before RunWorkerCompleted.
                        Dim frm As Form = UiThread.ProgressWindow()
                        shown = frm.Visible
                        caption = frm.Text
                        prompt = UiThread.Find(Of Label)(frm, "lblNotice").Text
                        Dim bar As ProgressBar = UiThread.Find(Of ProgressBar)(frm, "pgbMain")
                        max = bar.Maximum
                        value = bar.Value
                        hasImage = UiThread.Find(Of PictureBox)(frm, "picLeftRightShow").Image IsNot Nothing
                        ' PromptText on the wrapped progress must give back the same text that
                        ' lblNotice shows, "Account 1001" in both.
                        promptText = helper.mProgress.PromptText
                        ' Stoped reads False while the window is open and True once
                        ' mProgress.Close has run. Closing the window therefore counts as a stop
                        ' for a job loop.
                        stopedOpen = helper.Stoped
                        helper.mProgress.Close()
                        goneAfterClose = UiThread.ProgressWindow() Is Nothing
                        stopedClosed = helper.Stoped
                        ' Closing the host sets the event UiThread.Run waits on; without this, Run
                        ' fails after 60 seconds.
                        host.Close()
                    End Sub
                helper.RunWorkerAsync()
            End Sub)

        Assert.True(shown)
        Assert.Equal("Transfer", caption)
        Assert.Equal("Account 1001", prompt)
        Assert.Equal("Account 1001", promptText)
        Assert.Equal(26, max)
        Assert.Equal(6, value)
        ' With iCopy the left-right picture must hold an image; a missing resource leaves it
        ' Nothing.
        Assert.True(hasImage, "the _101 resource was not loaded")
        Assert.False(stopedOpen)
        Assert.True(goneAfterClose)
        Assert.True(stopedClosed)
    End Sub

    ''' <summary>Without an animation the left-right style shows no empty side picture.</summary>
    <Fact>
    Public Sub NoAnimationHidesTheSidePicture()
        Dim sideShown As Boolean = True
        UiThread.Run(
            Sub(host)
                ' iNone together with the left-right style: the side picture must then be hidden,
                ' not shown empty.
                Dim helper As New AsyncHelper(host, ShowAll, SysProgress.AviType.iNone)
                AddHandler helper.DoWork, Sub() helper.SetCaption("Transfer")
                AddHandler helper.RunWorkerCompleted,
                    Sub()
                        sideShown = UiThread.Find(Of PictureBox)(UiThread.ProgressWindow(), "picLeftRightShow").Visible
                        ' The window is closed before the host, so a later test's ProgressWindow
                        ' lookup on this shared thread does not find this one.
                        helper.mProgress.Close()
                        host.Close()
                    End Sub
                helper.RunWorkerAsync()
            End Sub)

        Assert.False(sideShown)
    End Sub

    ''' <summary>The job loop ends early on Stoped, after the job's own Close or after the cancel button.</summary>
    <Theory>
    <InlineData("Close")>
    <InlineData("Cancel")>
    Public Sub StopedEndsTheJob(ByVal how As String)
        ' 200 steps of 20 ms keep the loop busy for about four seconds, far longer than a stop at
        ' step 3 needs to end it early.
        Const steps As Integer = 200
        Dim lastStep As Integer, stoped As Boolean
        UiThread.Run(
            Sub(host)
                Dim helper As New AsyncHelper(host, ShowAll, SysProgress.AviType.iCopy)
                Dim reports As Integer = 0
                AddHandler helper.DoWork,
                    Sub()
                        For i As Integer = 1 To steps
                            If helper.Stoped Then Exit For
                            lastStep = i
                            helper.SetProgressValue(steps, i)
                            ' "Close" case: after reporting step 3 the job closes its own window.
                            ' The Stoped check at step 4 then exits with lastStep = 3.
                            If i = 3 AndAlso how = "Close" Then helper.Close()
                            Threading.Thread.Sleep(20)
                        Next
                    End Sub
                AddHandler helper.ProgressChanged,
                    Sub()
                        reports += 1
                        ' "Cancel" case: the third progress report clicks the window's cancel
                        ' button from the ProgressChanged handler.
                        If reports = 3 AndAlso how = "Cancel" Then ClickCancel()
                    End Sub
                AddHandler helper.RunWorkerCompleted,
                    Sub()
                        stoped = helper.Stoped
                        host.Close()
                    End Sub
                helper.RunWorkerAsync()
            End Sub)

        Assert.True(stoped)
        ' lastStep is at least 3 because neither stop can happen before the third step is
        ' reported. It stays below 200 because the loop ended early.
        Assert.InRange(lastStep, 3, steps - 1)
    End Sub

    ''' <summary>Clicks the window's cancel button and answers Yes to its question.</summary>
    Private Shared Sub ClickCancel()
        ' The timer ticks on the UI thread. PerformClick blocks while the modal question runs its
        ' own message loop, and that loop lets the timer tick and answer Yes.
        Dim answer As New Timer With {.Interval = 100}
        AddHandler answer.Tick,
            Sub()
                ' The question is the only modal form; setting its result answers it.
                For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray
                    If f.Modal Then f.DialogResult = DialogResult.Yes
                Next
            End Sub
        answer.Start()
        ' PerformClick returns only after the question has closed, so disposing the timer
        ' afterwards cannot cut off the answer.
        UiThread.Find(Of Button)(UiThread.ProgressWindow(), "btnCancel").PerformClick()
        answer.Dispose()
    End Sub

    <Fact>
    Public Sub AsyncHelperForwardsEachCallToTheWrappedProgress()
        Dim rec As New RecordingProgress
        Dim stopedSeen As Boolean
        Dim runTime As String = Nothing
        UiThread.Run(
            Sub(host)
                ' This constructor wraps the given IProgress instead of opening a window, so the
                ' calls can be checked one by one in order.
                Dim helper As New AsyncHelper(rec)
                AddHandler helper.DoWork,
                    Sub()
                        helper.SetCaption("Transfer")
                        helper.SetPrompt("Account 1001")
                        helper.SetProgressValue(7)
                        helper.SetProgressValue(26, 5)
                        helper.AddProgress()
                        ' The test expects "00:00:00" here, while RecordingProgress.RunTime
                        ' returns an empty string and records no call.
                        runTime = helper.RunTime()
                        ' Setting the recorder's flag directly shows that Stoped reads through to
                        ' the wrapped progress at the moment of the call.
                        rec.mStoped = True
                        stopedSeen = helper.Stoped
                        helper.Close()
                    End Sub
                AddHandler helper.RunWorkerCompleted, Sub() host.Close()
                helper.RunWorkerAsync()
            End Sub)

        ' The list must match in order. The two SetProgressValue overloads are told apart by their
        ' argument text.
        Assert.Equal(New String() {"SetCaption(Transfer)", "SetPrompt(Account 1001)", "SetProgressValue(7)",
                                   "SetProgressValue(26,5)", "AddProgress()", "Close()"}, rec.Calls)
        Assert.True(stopedSeen)
        Assert.Equal("00:00:00", runTime)
    End Sub

    ''' <summary>An IProgress that records each call with its arguments.</summary>
    Private Class RecordingProgress
        Implements IProgress

        ''' <summary>
        ''' One entry per call, in the order the calls arrive.
        ''' </summary>
        Public ReadOnly Calls As New List(Of String)
        Public mStoped As Boolean

        Public Sub SetPrompt(ByVal sTipTxt As String) Implements IProgress.SetPrompt
            Calls.Add("SetPrompt(" & sTipTxt & ")")
        End Sub
        Public Sub Close() Implements IProgress.Close
            Calls.Add("Close()")
        End Sub
        Public Function Stoped() As Boolean Implements IProgress.Stoped
            Return mStoped
        End Function
        Public Sub SetProgressValue(ByVal maxStep As Integer, ByVal currentStep As Integer) Implements IProgress.SetProgressValue
            Calls.Add("SetProgressValue(" & maxStep & "," & currentStep & ")")
        End Sub
        Public Sub SetProgressValue(ByVal currentStep As Integer) Implements IProgress.SetProgressValue
            Calls.Add("SetProgressValue(" & currentStep & ")")
        End Sub
        Public Sub SetCaption(ByVal sCaption As String) Implements IProgress.SetCaption
            Calls.Add("SetCaption(" & sCaption & ")")
        End Sub
        Public Sub AddProgress() Implements IProgress.AddProgress
            Calls.Add("AddProgress()")
        End Sub
        ''' <summary>
        ''' RunTime and PromptText record nothing, so they do not appear in Calls.
        ''' </summary>
        Public Function RunTime() As String Implements IProgress.RunTime
            Return ""
        End Function
        Public ReadOnly Property PromptText As String Implements IProgress.PromptText
            Get
                Return ""
            End Get
        End Property
    End Class

End Class
