' SysProgress wraps an FrmProgress window behind the IProgress interface, and its constructor
' creates and shows that window at once. The window is placed in one of three ways: centred on the
' screen, as an owned window centred over a top-level parent that follows the parent when it
' moves, or as a child control of a non-top-level parent. The public members pass calls to the
' window only while CheckProgressObjExists is true, and each one discards any exception. Close
' sets mDisposing, which turns every later call into a no-op, so Stoped returns True and RunTime
' returns "null".
Imports System.Drawing
Imports System.Windows.Forms

<System.Diagnostics.DebuggerStepThrough()> _
Public Class SysProgress
  Implements IProgress

  ''' <summary>
  ''' Values are bit flags combined with Or, so the default iLeft_Right Or iShowTime is 3. iUp_Down
  ''' is 0, which means iLeft_Right is simply absent. FrmProgress receives the combined value
  ''' unchanged.
  ''' </summary>
  Public Enum FormStyle As Integer
    iUp_Down = 0
    iLeft_Right = 1
    iShowTime = 2
    iShowProg = 4
    iShowStop = 8
  End Enum

  ''' <summary>
  ''' The selected value is passed unchanged to the FrmProgress constructor.
  ''' </summary>
  Public Enum AviType As Integer
    iNone = 0
    iCopy = 101
    iFind = 102
    iDB = 103
  End Enum

#Region "flag-属性-私有变量"

#Region "私有变量"
  ''' <summary>
  ''' Set only by Close and never reset, so after Close every member except PromptText does nothing.
  ''' </summary>
  Private mDisposing As Boolean = False

  Private mFrmProgress As FrmProgress = Nothing
  Private mFrmParent As Form
  '''定义窗体风格
  Private mFormStyle As FormStyle
  '''定义动态影像的内容
  Private mAviType As AviType
  ''' <summary>
  ''' Updated only while the window exists, yet PromptText still returns the last prompt after
  ''' Close.
  ''' </summary>
  Private mTipText As String

#End Region

#End Region


#Region "业务逻辑"
  '''初始化类
  Public Sub New(ByVal _FrmPara As Windows.Forms.Form _
                 , Optional ByVal iFormStyle As FormStyle = FormStyle.iLeft_Right Or FormStyle.iShowTime _
                 , Optional ByVal iAviType As AviType = AviType.iFind)
    mFrmParent = _FrmPara
    mFormStyle = iFormStyle
    mAviType = iAviType
    ' The window is shown during construction, so no separate Show call is needed.
    Call RunProgerss()
  End Sub

  Private Sub RunProgerss()
    Try
      If Not Me.CheckProgressObjExists() Then
        mFrmProgress = New FrmProgress(mFormStyle, mAviType)
      End If
      '设置窗体居中显示
      If mFrmParent Is Nothing OrElse mFrmParent.Location.IsEmpty _
       OrElse mFrmParent.Width <= mFrmProgress.Width _
       OrElse mFrmParent.Height <= mFrmProgress.Height Then
        ' Falls back to the screen centre when there is no parent, when the parent sits at (0,0)
        ' so Location.IsEmpty is true, or when the parent is not larger than the progress window
        ' in width or height.
        mFrmProgress.StartPosition = FormStartPosition.CenterScreen
      Else
        If mFrmParent.TopLevel Then
          mFrmProgress.Owner = mFrmParent
          mFrmProgress.StartPosition = FormStartPosition.Manual
          ' Keeps the window centred while the parent moves, and Close removes this handler again.
          AddHandler mFrmParent.LocationChanged, AddressOf MoveCenter
          ' Example: a parent at (100,50) sized 800x600 with a 300x100 window gives X =
          ' 100+(400-150) = 350 and Y = 50+(300-50) = 300. The "/" operator yields Double, so CInt
          ' rounds the result.
          mFrmProgress.Location = _
            New Point(CInt(Me.mFrmParent.Location.X + (Me.mFrmParent.Width / 2 - mFrmProgress.Width / 2)), _
            CInt(Me.mFrmParent.Location.Y + (Me.mFrmParent.Height / 2 - mFrmProgress.Height / 2)))
        Else
          ' For a non-top-level parent the window becomes a child control, so Left and Top are
          ' relative to the parent and its Location is not added.
          mFrmProgress.TopLevel = False
          mFrmParent.Controls.Add(mFrmProgress)
          mFrmProgress.BringToFront()
          mFrmProgress.WindowState = FormWindowState.Normal
          mFrmProgress.Left = CInt((mFrmParent.Width - mFrmProgress.Width) / 2)
          mFrmProgress.Top = CInt((mFrmParent.Height - mFrmProgress.Height) / 2)
        End If
      End If
      mFrmProgress.Show()
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Uses the same centring formula as RunProgerss, and does nothing once the window is gone.
  ''' </summary>
  Private Sub MoveCenter(ByVal sender As Object, ByVal e As EventArgs)
    Try
      If CheckProgressObjExists() Then
        mFrmProgress.Location = _
         New Point(CInt(Me.mFrmParent.Location.X + (Me.mFrmParent.Width / 2 - mFrmProgress.Width / 2)), _
            CInt(Me.mFrmParent.Location.Y + (Me.mFrmParent.Height / 2 - mFrmProgress.Height / 2)))
      End If
    Catch ex As Exception
    End Try
  End Sub
#End Region


#Region "公开接口函数"
  ''设置给用户的提示
  Public Sub SetPrompt(ByVal sTipTxt As String) Implements IProgress.SetPrompt
    Try
      If CheckProgressObjExists() Then
        mTipText = sTipTxt
        mFrmProgress.SetTipText(sTipTxt)
      End If
    Catch ex As Exception
    End Try
  End Sub

  '''关闭进度条窗口，保存为Clone供用户读取“累计时间”
  Public Sub Close() Implements IProgress.Close
    Try
      If CheckProgressObjExists() Then
        ' Hiding and clearing Owner happen before the form's Close, and the field is cleared last.
        SyncLock Me.mFrmProgress
          '''为Close方法添加一个标志，否则会出现逻辑矛盾
          mDisposing = True
          '''卸载事件,否则出现mFrmProgress已经不存在了，还在检测，发生异常
          If mFrmParent IsNot Nothing Then
            RemoveHandler mFrmParent.LocationChanged, AddressOf MoveCenter
          End If
          mFrmProgress.Hide()
          mFrmProgress.Owner = Nothing
          mFrmProgress.Close()
          mFrmProgress = Nothing
        End SyncLock
      End If
    Catch ex As Exception
    End Try
  End Sub

  '''判断进度条是否已经停止,用户可以用这个判断来终止自己的业务过程
  Public Function Stoped() As Boolean Implements IProgress.Stoped
    Try
      If CheckProgressObjExists() Then
        Stoped = mFrmProgress.Stoped
      Else
        ' Returns True after Close so caller loops end. If an exception occurs, the result stays
        ' False.
        Stoped = True
      End If
    Catch ex As Exception
    End Try
  End Function

  '''设置当前的值，与最大值；eg:Me.SetProgressValue(26,1);Me.SetProgressValue(26,2);...;Me.SetProgressValue(26,26)
  Public Sub SetProgressValue(ByVal maxStep As Integer, ByVal currentStep As Integer) Implements IProgress.SetProgressValue
    Try
      If CheckProgressObjExists() Then
        mFrmProgress.SetProgressValue(maxStep, currentStep, 1)
      End If
    Catch ex As Exception
    End Try
  End Sub


  '''设置为indexBegin处的时间信息(indexBegin之后才能被计算),整个进度条从0开始,设置为indexBegin进度从indexBegin处开始，可以加快进度条的时间计算
  Public Sub SetProgressValue(ByVal currentStep As Integer) Implements IProgress.SetProgressValue
    Try
      If CheckProgressObjExists() Then
        mFrmProgress.SetProgressValue(currentStep, 1)
      End If
    Catch ex As Exception
    End Try
  End Sub

  Public Sub SetCaption(ByVal sCaption As String) Implements IProgress.SetCaption
    Try
      If CheckProgressObjExists() Then
        mFrmProgress.SetCaption(sCaption)
      End If
    Catch ex As Exception
    End Try
  End Sub

  Public Sub AddProgress() Implements IProgress.AddProgress
    Try
      If CheckProgressObjExists() Then
        mFrmProgress.AddProgress()
      End If
    Catch ex As Exception
    End Try
  End Sub

  ''运行时间
  Public Function RunTime() As String Implements IProgress.RunTime
    Try
      If CheckProgressObjExists() Then
        Dim vRunTime As TimeSpan = mFrmProgress.RunTime()
        ' Only Hours is formatted, so days are dropped: 1 day 2 h 3 min 4 s shows as "02:03:04".
        Dim showTime As String = vRunTime.Hours.ToString("00") + ":" + vRunTime.Minutes.ToString("00") + ":" + _
         vRunTime.Seconds.ToString("00")

        Return showTime
      Else
        ' The literal text "null" is returned, not Nothing.
        Return "null"
      End If

    Catch ex As Exception
      Return "null"
    Finally

    End Try
  End Function
#End Region

#Region "工具函数"
  Private Function CheckProgressObjExists() As Boolean
    Try
      ' OrElse tests mDisposing first, and IsDisposed covers a window closed directly by the user.
      Return Not (mDisposing OrElse mFrmProgress Is Nothing OrElse mFrmProgress.IsDisposed)
    Catch ex As Exception
    End Try
  End Function

#End Region

  Public ReadOnly Property PromptText() As String Implements IProgress.PromptText
    Get
      Return mTipText
    End Get
  End Property
End Class

'''定义属性，方法，事件
Public Interface IProgress
  ''设置给用户的提示
  Sub SetPrompt(ByVal sTipTxt As String)
  '''关闭进度条窗口，保存为Clone供用户读取“累计时间”
  Sub Close()
  '''判断进度条是否已经停止,用户可以用这个判断来终止自己的业务过程
  Function Stoped() As Boolean
  '''设置indexEnd处的时间信息，并根据时间计算indexEnd之前的时间（包括indexEnd处的时间）；
  Sub SetProgressValue(ByVal maxStep As Integer, ByVal currentStep As Integer)
  '''设置为indexBegin处的时间信息(indexBegin之后才能被计算),
  Sub SetProgressValue(ByVal currentStep As Integer)
  '''设置标题信息
  Sub SetCaption(ByVal sCaption As String)
  ''' <summary>
  ''' Delegated to FrmProgress with no arguments.
  ''' </summary>
  Sub AddProgress()
  ''运行时间
  Function RunTime() As String
  ReadOnly Property PromptText() As String
End Interface
