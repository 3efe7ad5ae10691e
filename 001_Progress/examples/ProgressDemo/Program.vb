Imports Progress

''' <summary>
''' Opens a form and runs a short job through AsyncHelper. The job sets the caption, the prompt and
''' the progress on the SysProgress window, stops early when its cancel button is used, and closes
''' the window at the end; the form then closes itself, so the program ends on its own.
''' </summary>
Module Program

#Region "Common"
    Private Const mSteps As Integer = 20
#End Region

    <STAThread()> _
    Sub Main()
        Application.Run(New DemoForm)
    End Sub

    Private Class DemoForm
        Inherits Form

        Private mHelper As AsyncHelper

        Public Sub New()
            Text = "Progress demo"
            Width = 640
            Height = 400
        End Sub

        Protected Overrides Sub OnShown(ByVal e As EventArgs)
            MyBase.OnShown(e)
            mHelper = New AsyncHelper(Me, SysProgress.FormStyle.iLeft_Right Or SysProgress.FormStyle.iShowTime _
                                      Or SysProgress.FormStyle.iShowProg Or SysProgress.FormStyle.iShowStop, _
                                      SysProgress.AviType.iCopy)
            AddHandler mHelper.DoWork, AddressOf DoJob
            AddHandler mHelper.RunWorkerCompleted, AddressOf JobDone
            mHelper.RunWorkerAsync()
        End Sub

        '后台线程：只通过 IProgress 报告进度
        Private Sub DoJob(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
            mHelper.SetCaption("Progress demo")
            For i As Integer = 1 To mSteps
                If mHelper.Stoped Then
                    Console.WriteLine("Cancelled at step " & i)
                    Exit For
                End If
                mHelper.SetPrompt("Step " & i & " of " & mSteps)
                mHelper.SetProgressValue(mSteps, i)
                Threading.Thread.Sleep(100)
            Next
            mHelper.Close()
        End Sub

        Private Sub JobDone(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
            If e.Error IsNot Nothing Then Console.WriteLine(e.Error.ToString)
            Console.WriteLine("Job ended, run time " & mHelper.RunTime)
            Close()
        End Sub
    End Class

End Module
