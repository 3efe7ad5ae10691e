' Loads rows through a library object chosen by configuration, then sends one of those rows
' through that library's transfer. GetZTInfo finds the config model for the client code, builds
' the library from the model's object name, hooks its RowItemLoaded event so AddRowItem fills
' mCurrentZTList, sets the connection details and calls LoadData. TranData depends on that earlier
' call because it reads mCurrentZTList and mCurrentLib. Both methods share this state on the
' single Instance, so each new load replaces the previous rows.
Imports Std
Imports Core
Imports Core.Common
Imports Config
Friend Class DataResolve

  Private mConfigMgr As New Config.ConfigData()

  Private Shared mInstance As New DataResolve()
  Public Structure InPara
    Public ClientCode As String
    Public sFile As String
    Public Server As String
    Public User As String
    Public Password As String
    Public LoadFlag As Integer
  End Structure

  Public Shared ReadOnly Property Instance() As DataResolve
    Get
      Return mInstance
    End Get
  End Property

  Private mCurrentZTList As New List(Of RowItem)()
  Private mCurrentLib As LibBase
  Public Function GetZTInfo(ByVal inPara As InPara) As List(Of RowItem)
    Try
      mConfigMgr.Init()
      mCurrentZTList.Clear()
      mCurrentLib = Nothing
      ' Single quotes are doubled so the code stays one SQL literal, e.g. a'b becomes 'a''b'; a
      ' Nothing code becomes an empty literal.
      Dim sWhere As String = " and fCode='" & If(inPara.ClientCode, "").Replace("'", "''") & "'"
      Dim list As List(Of Config.Model) = mConfigMgr.GetModelTable(sWhere)
      ' When no model matches, the cleared list comes back empty and mCurrentLib stays Nothing.
      If CheckEmpty(list) Then
        Return mCurrentZTList
      End If
      Dim model As Config.Model = list(0)
      ' DirectCast throws if the created object is not a LibBase, and the Catch below rewraps that
      ' exception.
      mCurrentLib = DirectCast(Common.GetObject(model.fObject), LibBase)
      Dim parameter As IInitParameter = New InitParameter(mConfigMgr, model)
      If (mCurrentLib Is Nothing) Then
        Return mCurrentZTList
      End If
      mCurrentLib.Init(parameter)

      AddHandler mCurrentLib.RowItemLoaded, AddressOf AddRowItem
      AddHandler mCurrentLib.TransferCompleted, AddressOf TransferCompleted
      ' Clearing first leaves exactly one exporter registered, however many times this method
      ' runs.
      Std.TransferManage.Instance.ExportCommandList.Clear()
      Std.TransferManage.Instance.ExportCommandList.Add(DirectCast(Common.GetObject("FXExport.FXBalance"), Std.ITransferExport))

      ' A non-empty file path is used as the database; otherwise the server login is used and the
      ' load category is fixed to text.
      If inPara.sFile <> "" Then
        mCurrentLib.CurrentMainConfig.ConnectParamter.DataBase = inPara.sFile
      Else
        mCurrentLib.CurrentMainConfig.ConnectParamter.Server = inPara.Server
        mCurrentLib.CurrentMainConfig.ConnectParamter.User = inPara.User
        mCurrentLib.CurrentMainConfig.ConnectParamter.Password = inPara.Password
        mCurrentLib.CurrentMainConfig.ConnectParamter.LoadFlag = StdEnum.LoadCate.txt
      End If

      ' Rows reach the caller through AddRowItem, which adds to the same list object that is
      ' returned below.
      mCurrentLib.LoadData()
      Return mCurrentZTList
    Catch ex As Exception
      ' Only the message is kept, so the original exception type and stack trace are lost.
      Throw New Exception(GetException(ex).Message)
    End Try
    Return mCurrentZTList
  End Function
  Private Sub AddRowItem(ByVal sender As Object, ByVal e As RowItemEventArgs)
    mCurrentZTList.Add(e.InforRow)
  End Sub

  Private Sub TransferCompleted(ByVal o As Object, ByVal e As TransferCompletedEventArgs)
    If e.ErrorMessage <> "" Then
      ' This throws from inside the event handler, so the error goes to the code that raised
      ' TransferCompleted.
      Throw New Exception(e.ErrorMessage)
    End If
  End Sub


  Public Function TranData(ByVal sCode As String) As Boolean

    Dim sotre As RowItem = Nothing
    Dim list As New List(Of RowItem)()
    Dim breturn As Boolean = False
    Dim i As Integer
    ' An empty code takes the first row. Otherwise the first row whose Code matches is used, e.g.
    ' codes A, B with "B" gives the second row. An empty list never enters the loop and ends in
    ' False.
    For i = 0 To mCurrentZTList.Count - 1
      If sCode = "" Then
        sotre = mCurrentZTList(0)
        Exit For

      Else
        If mCurrentZTList(i).Code = sCode Then
          sotre = mCurrentZTList(i)
          Exit For
        End If
      End If
    Next
    If sotre Is Nothing Then
      Return breturn
    Else
      list.Add(sotre)

      ' Only the single chosen row is transferred.
      mCurrentLib.TransferDataSync(list)
      breturn = True
    End If
    Return breturn
  End Function

End Class
