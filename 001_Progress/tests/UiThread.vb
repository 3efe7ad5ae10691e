''' <summary>
''' Runs test bodies the way a program does: on one STA thread with a message loop, each with a
''' host form. Mono's Windows Forms posts every SynchronizationContext call to the first UI thread,
''' so all tests share this one thread. The body closes the host when done; what it saw is asserted
''' afterwards on the test thread.
''' </summary>
Friend Module UiThread

#Region "Common"
    Private mInvoker As Control
    Private mHost As Form
    Private mError As Exception
    Private ReadOnly mLock As New Object
#End Region

    Public Sub Run(ByVal body As Action(Of Form))
        Start()
        Dim done As New Threading.ManualResetEvent(False)
        mError = Nothing
        mInvoker.BeginInvoke(New MethodInvoker(
            Sub()
                Try
                    mHost = New Form With {.Text = "host", .ShowInTaskbar = False, .Width = 800, .Height = 600}
                    AddHandler mHost.FormClosed, Sub() done.Set()
                    AddHandler mHost.Shown, Sub(s, e) body(CType(s, Form))
                    mHost.Show()
                Catch ex As Exception
                    mError = ex
                    done.Set()
                End Try
            End Sub))
        Assert.True(done.WaitOne(60000), "the host form was not closed")
        If mError IsNot Nothing Then Throw New Exception("UI thread failed", mError)
    End Sub

    Private Sub Start()
        SyncLock mLock
            If mInvoker IsNot Nothing Then Exit Sub
            Dim ready As New Threading.ManualResetEvent(False)
            Dim t As New Threading.Thread(
                Sub()
                    Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext)
                    ' An exception in an event handler ends the test instead of opening a dialog.
                    AddHandler Application.ThreadException,
                        Sub(s, e)
                            mError = e.Exception
                            If mHost IsNot Nothing Then mHost.Close()
                        End Sub
                    mInvoker = New Control
                    mInvoker.CreateControl()
                    ready.Set()
                    Application.Run()
                End Sub)
            t.IsBackground = True
            t.SetApartmentState(Threading.ApartmentState.STA)
            t.Start()
            ready.WaitOne()
        End SyncLock
    End Sub

    ''' <summary>The open progress window, or Nothing.</summary>
    Public Function ProgressWindow() As Form
        Return Application.OpenForms("FrmProgress")
    End Function

    Public Function Find(Of T As Control)(ByVal frm As Form, ByVal name As String) As T
        Return CType(frm.Controls.Find(name, True)(0), T)
    End Function

End Module
