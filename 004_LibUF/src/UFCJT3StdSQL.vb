''' <summary>
''' Looks up the Chanjet T+ Standard edition install record in the machine-wide Windows uninstall
''' registry keys and reports it as at most one search result. InstallResults calls SearchRegedit on
''' the native uninstall key first and tries the Wow6432Node key only if nothing matched.
''' SearchRegedit passes back the display name and the version through ByRef arguments.
''' InstallResults then joins them into a single label.
''' </summary>
Public Class UFCJT3StdSQL
    Inherits UFCJT3SQL

#Region "StdSQLc导出函数"
    Protected Overrides Function InstallResults() As List(Of Std.SearchParameter)
        Dim ParameterList As List(Of Std.SearchParameter) = Nothing
#Region "查找畅捷通T+标准版"
        Dim displayVersion As String = ""
        Dim displayName As String = ""

        Dim list As New List(Of Std.SearchParameter)

        If list.Count = 0 Then
            ' SearchRegedit sets displayName only for entries whose name contains 标准版.
            SearchRegedit("Software\Microsoft\Windows\CurrentVersion\Uninstall", "*畅捷通T+*", displayName, displayVersion)
            If displayName <> "" And displayName.Contains("标准版") Then
                ' For example, name "畅捷通T+标准版 12.3" with version "12.3" gives the label "畅捷通T+标准版
                ' V12.3".
                list.Add(New Std.SearchParameter(IIf(displayVersion = "", displayName, displayName & " V" & displayVersion), ""))
            Else
                SearchRegedit("SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall", "*畅捷通T+*", displayName, displayVersion)
                If displayName <> "" And displayName.Contains("标准版") Then
                    list.Add(New Std.SearchParameter(IIf(displayVersion = "", displayName, displayName & " V" & displayVersion), ""))
                End If
            End If
        End If
#End Region

        ParameterList = list
        Return ParameterList
    End Function
#End Region

#Region "查询注册表的limit软件"
    '查询注册表
    Private Shared Sub SearchRegedit(strzcb As String, LikeName As String, ByRef DisplayName As String, ByRef DisplayVersion As String)
        Dim LocalKey As Microsoft.Win32.RegistryKey = Nothing
        Dim kn As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(strzcb)
        If kn Is Nothing Then
            Return
        End If
        Try
            Dim subkeyName As String  '遍历时的项名
            Dim keynames As String() = kn.GetSubKeyNames()
            For Each subkeyName In keynames
                ' Closes the previous subkey before opening the next, so only one is open at a
                ' time.
                If LocalKey IsNot Nothing Then LocalKey.Close()
                LocalKey = kn.OpenSubKey(subkeyName)
                If LocalKey Is Nothing Then Continue For
                Dim name As String = ""
                name = CType(LocalKey.GetValue("DisplayName"), String)
                ' Entries whose DisplayName does not match the pattern or lacks the edition name,
                ' including those without one, are skipped.
                If Not name Like LikeName OrElse Not name.Contains("标准版") Then Continue For
                DisplayName = name
                DisplayVersion = LocalKey.GetValue("DisplayVersion", "").ToString().Trim()
                ' Stops only at a match that has a version. If no match has one, the last match's
                ' name is kept with an empty version.
                If DisplayVersion <> "" Then
                    If DisplayName.Contains(DisplayVersion) Then DisplayName = DisplayName.Replace(DisplayVersion, "").Trim()
                    ' Drops a leading V so the " V" the caller adds isn't doubled.
                    If DisplayVersion.ToUpper.StartsWith("V") Then DisplayVersion = DisplayVersion.Substring(1, DisplayVersion.Length - 1)
                    Exit For
                End If
            Next '遍历注册表
        Catch
        Finally
            ' Runs even when the empty Catch swallows an error, keeping whatever was found before
            ' it.
            If LocalKey IsNot Nothing Then LocalKey.Close()
            If kn IsNot Nothing Then kn.Close()
        End Try
    End Sub
#End Region

End Class
