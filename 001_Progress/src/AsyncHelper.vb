''' <summary>
''' Lets code running on a BackgroundWorker drive an IProgress display. Each IProgress call packs a
''' MethodType tag and its arguments into a NoticeInfo and hands it to ReportProgress.
''' OnProgressChanged then unpacks it and replays the same call on mProgress, on the thread that
''' started the worker. The first constructor wraps a caller-supplied IProgress, and the second
''' builds a SysProgress on a form. RunTime, Stoped and PromptText answer directly instead of going
''' through that queue.
''' </summary>
<DebuggerStepThrough()> _
Public Class AsyncHelper
    Inherits DefaultBackThread
    Implements IProgress

#Region "Common"
    Private mStartTime As Date
    Private mEndTime As Date
    Private mTimeSpan As TimeSpan
    Private mTipText As String
    ''' <summary>
    ''' True only when the IProgress came from the caller; Stoped uses it to choose between asking
    ''' that object and looking for an open FrmProgress.
    ''' </summary>
    Private mOutProgress As Boolean
    ''' <summary>
    ''' Reused by every call, but NoticeInfo is a structure, so passing it to ReportProgress boxes a
    ''' copy, and a later overwrite cannot change a message already queued.
    ''' </summary>
    Private mNoticeInfo As NoticeInfo
#End Region

#Region "Progress"
    Public mProgress As IProgress
#End Region


    Public Sub New(ByVal pgr As IProgress)


        If (pgr Is Nothing) Then
            Throw New ArgumentNullException("pgr")
        End If

        ' ReportProgress throws InvalidOperationException unless WorkerReportsProgress is True, so
        ' every method below depends on this flag.
        WorkerReportsProgress = True
        WorkerSupportsCancellation = True
        mOutProgress = True
        mProgress = pgr
        mStartTime = Date.Now
    End Sub

    ''' <summary>
    ''' The default style combines two FormStyle flags with Or, so the created SysProgress gets both
    ''' left-to-right layout and the time display.
    ''' </summary>
    Public Sub New(ByVal _FrmPara As Form,Optional ByVal iFormStyle As SysProgress.FormStyle = SysProgress.FormStyle.iLeft_Right Or SysProgress.FormStyle.iShowTime, Optional ByVal iAviType As SysProgress.AviType = SysProgress.AviType.iFind)

        WorkerReportsProgress = True
        WorkerSupportsCancellation = True
        mOutProgress = False
        mProgress = New SysProgress(_FrmPara,iFormStyle,iAviType)
        mStartTime = Date.Now
    End Sub

    Protected Overrides Sub OnDoWork(ByVal e As System.ComponentModel.DoWorkEventArgs)
        MyBase.OnDoWork(e)
    End Sub

#Region "Method"
    Public Sub AddProgress() Implements IProgress.AddProgress
        mNoticeInfo = New NoticeInfo
        mNoticeInfo.iMethod = MethodType.AddProgress
        mNoticeInfo.sPara = Nothing
        ' The percentage argument is always 0; OnProgressChanged reads only the NoticeInfo in
        ' UserState.
        ReportProgress(0, mNoticeInfo)
    End Sub

    Public Sub Close() Implements IProgress.Close
        mNoticeInfo = New NoticeInfo
        mNoticeInfo.iMethod = MethodType.DisposeProgress
        mNoticeInfo.sPara = Nothing
        ReportProgress(0, mNoticeInfo)
    End Sub

    ''' <summary>
    ''' Measures from construction, not from the start of work: 3725 seconds gives "01:02:05". Days
    ''' are not included, so 25 hours shows as "01".
    ''' </summary>
    Public Function RunTime() As String Implements IProgress.RunTime
        mEndTime = Date.Now
        mTimeSpan = mEndTime.Subtract(mStartTime)
        Return mTimeSpan.Hours.ToString("00") & ":" & mTimeSpan.Minutes.ToString("00") & ":" & mTimeSpan.Seconds.ToString("00")
    End Function

    Public Sub SetCaption(ByVal sCaption As String) Implements IProgress.SetCaption
        Dim tmpary As New ArrayList
        tmpary.Add(sCaption)
        mNoticeInfo = New NoticeInfo
        mNoticeInfo.iMethod = MethodType.SetCaption
        mNoticeInfo.sPara = tmpary
        ReportProgress(0, mNoticeInfo)
    End Sub

    Public Sub SetProgressValue(ByVal currentStep As Integer) Implements IProgress.SetProgressValue
        Dim tmpary As New ArrayList
        tmpary.Add(currentStep)
        mNoticeInfo = New NoticeInfo
        mNoticeInfo.iMethod = MethodType.SetProgressValue1
        mNoticeInfo.sPara = tmpary
        ReportProgress(0, mNoticeInfo)
    End Sub

    Public Sub SetProgressValue(ByVal maxStep As Integer, ByVal currentStep As Integer) Implements IProgress.SetProgressValue
        Dim tmpary As New ArrayList
        tmpary.Add(maxStep)
        tmpary.Add(currentStep)
        mNoticeInfo = New NoticeInfo
        mNoticeInfo.iMethod = MethodType.SetProgressValue2
        mNoticeInfo.sPara = tmpary
        ReportProgress(0, mNoticeInfo)
    End Sub

    Public Sub SetPrompt(ByVal sTipTxt As String) Implements IProgress.SetPrompt
        Dim tmpary As New ArrayList
        tmpary.Add(sTipTxt)
        mNoticeInfo = New NoticeInfo
        mNoticeInfo.iMethod = MethodType.SetTipText
        mNoticeInfo.sPara = tmpary
        ' Stored here as well, so PromptText can be read without waiting for the queued UI update.
        mTipText = sTipTxt
        ReportProgress(0, mNoticeInfo)
    End Sub

    ''' <summary>
    ''' Returns True when the display is gone: either the supplied IProgress reports it, or no open
    ''' form carries FrmProgress's type name.
    ''' </summary>
    Public Function Stoped() As Boolean Implements IProgress.Stoped
        If mOutProgress Then
            Return mProgress.Stoped
        Else
            Return Application.OpenForms(GetType(FrmProgress).Name) Is Nothing
        End If
    End Function

    Public Sub DoCustom(ByVal ary As ArrayList)
        mNoticeInfo = New NoticeInfo
        mNoticeInfo.iMethod = MethodType.CustomInfo
        mNoticeInfo.sPara = ary
        ReportProgress(0, mNoticeInfo)
    End Sub
#End Region

#Region "Base"

    Protected Overrides Sub OnProgressChanged(e As System.ComponentModel.ProgressChangedEventArgs)
        MyBase.OnProgressChanged(e)

        If mProgress Is Nothing Then
            Exit Sub
        End If

        ' This is an exact type match, so any other user state passed to ReportProgress is
        ' ignored.
        If Not e.UserState.GetType Is GetType(NoticeInfo) Then
            Exit Sub
        End If

        Dim tmpinfo As NoticeInfo = CType(e.UserState, NoticeInfo)
        Select Case tmpinfo.iMethod
            Case MethodType.AddProgress
                mProgress.AddProgress()

            Case MethodType.DisposeProgress
                mProgress.Close()

            ' RunTime, Stoped and every tag without a Case, including CustomInfo from DoCustom, do
            ' nothing here.
            Case MethodType.RunTime
            Case MethodType.Stoped

            Case MethodType.SetCaption
                mProgress.SetCaption(CStr(CType(e.UserState, NoticeInfo).sPara.Item(0)))

            Case MethodType.SetProgressValue1
                mProgress.SetProgressValue(CInt(CType(e.UserState, NoticeInfo).sPara.Item(0)))

            Case MethodType.SetProgressValue2
                mProgress.SetProgressValue(CInt(CType(e.UserState, NoticeInfo).sPara.Item(0)), CInt(CType(e.UserState, NoticeInfo).sPara.Item(1)))

            Case MethodType.SetTipText
                mProgress.SetPrompt(CStr(CType(e.UserState, NoticeInfo).sPara.Item(0)))

        End Select

    End Sub

#End Region

#Region "Public Types"
    Public Enum MethodType
        AddProgress
        AddStep
        DisposeProgress
        RunTime
        SetCaption
        SetTipText
        SetProgressStep1
        SetProgressStep2
        SetProgressValue1
        SetProgressValue2
        Stoped
        CustomInfo
    End Enum

    Public Structure NoticeInfo
        Public iMethod As MethodType
        Public sPara As ArrayList
    End Structure
#End Region


    Public ReadOnly Property PromptText As String Implements IProgress.PromptText

        Get
            Return mTipText
        End Get
    End Property

End Class
