' Shows a progress dialog with a main bar, a sub bar, a notice label, an optional animation, a
' cancel button and an elapsed-time label. The constructor stores the style flags and animation
' type, builds the controls, lays them out through InitForm and starts a timer that keeps the
' elapsed time current. Callers move the bars with AddStep, AddProgress or SetProgressValue and
' change text with SetTipText or SetCaption, and each of these skips its own errors. Stopping is
' shared through mIsStop, which the cancel button or xDispose sets and callers read through
' Stoped. Load turns off cross-thread checks so these methods can be called from a worker thread.
Option Explicit On
Option Strict On

Imports System.Windows.Forms

Imports System.Drawing
Imports System.Threading
Imports System.Environment

Friend Class FrmProgress
    ''' <summary>
    ''' Set once at construction; each timer tick subtracts it from the current time.
    ''' </summary>
    Private mStartTime As DateTime
    Private mEndTime As DateTime
    Private mFinishTime As DateTime
    ''' <summary>
    ''' Latest elapsed time written by the timer and returned by RunTime.
    ''' </summary>
    Private mTimeSpan As TimeSpan

    ''' <summary>
    ''' Stop request flag, read by the running operation through Stoped.
    ''' </summary>
    Private mIsStop As Boolean = False

    Private mAviType As SysProgress.AviType
    Private mFormStyle As SysProgress.FormStyle

    Private Delegate Sub DelSFT()

    Public Sub New(ByVal iFormStyle As SysProgress.FormStyle, ByVal iAviType As SysProgress.AviType)

        '设置用户界面显示风格
        mFormStyle = iFormStyle
        mAviType = iAviType
        InitializeComponent()
        InitForm()

        mStartTime = Date.Now
        mEndTime = Now.AddSeconds(1)

        tmrRunTime.Enabled = True
    End Sub

    Private Function CheckFormStyle(ByVal _FormStyle As SysProgress.FormStyle) As Boolean
        ' Bit-flag test that needs every bit of the argument, so checking iShowProg Or iShowTime
        ' is True only when both are set.
        Return (mFormStyle And _FormStyle) = _FormStyle
    End Function

    '根据步骤来改变窗体大小
    Private Sub ResizeForm()
        ' Adds the border and title height to lblEnd's top plus 5 pixels, so the form ends just
        ' below lblEnd.
        Me.Height = lblEnd.Top + (Me.Height - Me.ClientSize.Height) + 5

        Me.Refresh()
    End Sub

    '初始化用户控件
    Private Sub InitForm()
        On Error Resume Next
        Select Case mAviType
            Case SysProgress.AviType.iNone
                Me.picUpDownShow.Visible = False
                Me.picLeftRightShow.Visible = False

            Case Else
                ' The animation goes into whichever picture box matches the layout.
                If CheckFormStyle(SysProgress.FormStyle.iLeft_Right) Then
                    Me.picLeftRightShow.Image = My.Resources._101
                Else
                    Me.picUpDownShow.Image = My.Resources._101
                End If
        End Select

        ' When both layout flags are set, left-right wins.
        If CheckFormStyle(SysProgress.FormStyle.iLeft_Right) AndAlso
            mAviType <> SysProgress.AviType.iNone Then
            Me.picLeftRightShow.Visible = True
            Me.picUpDownShow.Visible = False
            Me.lblNotice.TextAlign = ContentAlignment.MiddleLeft
        ElseIf CheckFormStyle(SysProgress.FormStyle.iUp_Down) AndAlso
            mAviType <> SysProgress.AviType.iNone Then
            Me.picUpDownShow.Visible = True
            Me.picLeftRightShow.Visible = False
            Me.lblNotice.TextAlign = ContentAlignment.MiddleCenter
        Else
            Me.picUpDownShow.Visible = False
            Me.picLeftRightShow.Visible = False
            Me.lblNotice.TextAlign = ContentAlignment.MiddleCenter
        End If

        Me.pgbMain.Visible = CheckFormStyle(SysProgress.FormStyle.iShowProg)
        Me.btnCancel.Visible = CheckFormStyle(SysProgress.FormStyle.iShowStop)
        Me.lblTime.Visible = CheckFormStyle(SysProgress.FormStyle.iShowTime)
        ' The panel holds both the cancel button and the time label, so it is needed if either is
        ' shown.
        If CheckFormStyle(SysProgress.FormStyle.iShowStop) OrElse
            CheckFormStyle(SysProgress.FormStyle.iShowTime) Then
            Me.pnlCancel.Visible = True
        Else
            Me.pnlCancel.Visible = False
        End If

        ResizeForm()
    End Sub

    Private Sub CalcFinishTime()
        On Error Resume Next
    End Sub

    Private Sub ProgresBars_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        System.Windows.Forms.Control.
            CheckForIllegalCrossThreadCalls = False
    End Sub

    '将步进前进一步
    Public Sub AddStep()
        On Error Resume Next
        ' A new step restarts the main bar at 0. At the sub bar's maximum nothing changes, and the
        ' main bar is not reset.
        If Me.pgbSub.Value < Me.pgbSub.Maximum Then
            Me.pgbSub.Value += 1
            Me.pgbMain.Value = 0
        End If
        CalcFinishTime()

        ' Yields the rest of the time slice to other threads.
        Thread.Sleep(0)
        GetActivate()
    End Sub

    '增加进度，将滚轴向前滚动1
    Public Sub AddProgress()
        On Error Resume Next
        ' Stops at Maximum instead of raising an error.
        If Me.pgbMain.Value < Me.pgbMain.Maximum Then
            Me.pgbMain.Value += 1
        End If
        CalcFinishTime()

        Thread.Sleep(0)
        GetActivate()
    End Sub

    '移动2根进度条
    Public Sub SetProgressValue(ByVal maxStep As Integer, ByVal currentStep As Integer, ByVal iBar As Integer)
        On Error Resume Next
        ' Bar 2 is the sub bar and bar 1 is the main bar; other numbers change nothing. Maximum is
        ' set first so the new value is checked against the new range.
        If iBar = 2 Then
            Me.pgbSub.Maximum = maxStep
            Me.pgbSub.Value = currentStep
        ElseIf iBar = 1 Then
            Me.pgbMain.Maximum = maxStep
            Me.pgbMain.Value = currentStep
        End If
        CalcFinishTime()

        Thread.Sleep(0)
        GetActivate()
    End Sub

    '移动2根进度条
    Public Sub SetProgressValue(ByVal currentStep As Integer, ByVal iBar As Integer)
        On Error Resume Next
        If iBar = 2 Then
            Me.pgbSub.Value = currentStep
        ElseIf iBar = 1 Then
            Me.pgbMain.Value = currentStep
        End If
        CalcFinishTime()

        Thread.Sleep(0)
        GetActivate()
    End Sub

    '设置提示 TionueTxt
    Public Sub SetTipText(ByVal sTipTxt As String)
        On Error Resume Next
        Me.lblNotice.Text = sTipTxt
        Thread.Sleep(0)
        ' Repaints the label at once instead of waiting for the message loop.
        Me.lblNotice.Refresh()
        GetActivate()
    End Sub

    '设置标题
    Public Sub SetCaption(ByVal sCaption As String)
        On Error Resume Next
        Me.Text = sCaption
        Thread.Sleep(0)
        GetActivate()
    End Sub

    Public Function RunTime() As TimeSpan
        Return mTimeSpan
    End Function

    Public Property Stoped As Boolean
        Get
            Return mIsStop
        End Get
        Set(value As Boolean)
            mIsStop = value
        End Set
    End Property

    ''' <summary>
    ''' Setting DialogResult closes a form shown with ShowDialog.
    ''' </summary>
    Public Function xDispose() As Boolean
        mIsStop = True
        Me.DialogResult = DialogResult.Cancel
    End Function

    Public Sub GetActivate()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' No is the default button, and only Yes stops and closes.
        If MsgBox("是否确定取消本次操作?", MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, "系统提示") = MsgBoxResult.Yes Then
            mIsStop = True
            Me.Close()
        End If
    End Sub

    Private Sub tmrRunTime_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrRunTime.Tick
        Try
            mEndTime = Now
            mTimeSpan = mEndTime.Subtract(mStartTime)
            ' Shows only the Hours part, so 3725 seconds reads 01:02:05, and whole days are
            ' dropped.
            lblTime.Text = "运行时间：" + mTimeSpan.Hours.ToString("00") + ":" + mTimeSpan.Minutes.ToString("00") + ":" + mTimeSpan.Seconds.ToString("00")
        Catch ex As System.Exception
        End Try

    End Sub

End Class
