' Reports whether a program whose uninstall display name matches the eERP-B wildcard pattern is
' installed, as a list holding at most one SearchParameter with the name and, when known, its
' version. InstallResults searches the native HKEY_LOCAL_MACHINE Uninstall key and falls back to
' the Wow6432Node key only when no name came back. SearchRegedit scans the subkeys and returns its
' results through ByRef strings.
Imports Std
Imports Microsoft.Win32

''' <summary>
''' 金算盘软件
''' </summary>
Public Class JSPERPBAcc
    Inherits JSPAcc
    '检测当前设备已安装的金算盘财务软件版本
    Protected Overrides Function InstallResults() As List(Of SearchParameter)
        Dim results As List(Of SearchParameter) = Nothing
        Dim list As New List(Of SearchParameter)()
        Dim DisplayVersion As String
        Dim DisplayName As String
        Dim DisplayPath As String = ""
        DisplayVersion = "" : DisplayName = "" : Dim PackageVersion As String = ""
        '搜索在Windows中安装的金算盘eERP-B软件版本
        SearchRegedit("Software\Microsoft\Windows\CurrentVersion\Uninstall", "*金算盘eERP-B*", DisplayName, PackageVersion)
        If DisplayName <> "" Then
            list.Add(New SearchParameter(If(PackageVersion = "", DisplayName, DisplayName & " V" & PackageVersion), ""))
        Else
            ' Reached only when the native view matched nothing; the ByRef strings are still
            ' empty, so any result here comes solely from the 32-bit view.
            SearchRegedit("SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall", "*金算盘eERP-B*", DisplayName, PackageVersion)
            If DisplayName <> "" Then
                list.Add(New SearchParameter(If(PackageVersion = "", DisplayName, DisplayName & " V" & PackageVersion), ""))
            End If
        End If
        results = list

        Return results
    End Function

    Private Shared Sub SearchRegedit(strzcb As String, LikeName As String, ByRef DisplayName As String, ByRef DisplayVersion As String)
        Dim myreg As RegistryKey = Nothing
        Dim regKey As RegistryKey = Registry.LocalMachine.OpenSubKey(strzcb)
        If regKey Is Nothing Then
            Return
        End If
        Dim KeyNames As String()
        Dim strname As String
        Dim strtemp As String
        Try
            KeyNames = regKey.GetSubKeyNames()
            For i As Integer = 0 To KeyNames.Length - 1
                strname = KeyNames(i)
                If myreg IsNot Nothing Then
                    myreg.Close()
                End If
                myreg = regKey.OpenSubKey(strname)
                If myreg Is Nothing Then
                    Continue For
                End If
                strtemp = ""
                ' A subkey with no DisplayName yields Nothing, which fails the Like test and is
                ' skipped.
                strtemp = CStr(myreg.GetValue("DisplayName"))
                If Not (strtemp Like LikeName) Then
                    Continue For
                End If
                DisplayName = strtemp
                ' Convert.ToString turns a missing value into an empty string, so a match without
                ' DisplayVersion keeps its name, leaves the version empty, and the scan continues
                ' looking for a later match.
                DisplayVersion = Convert.ToString(myreg.GetValue("DisplayVersion")).Trim()
                If DisplayVersion <> "" Then
                    '显示名称中包含版本号时，将版本号从名称中去掉
                    If DisplayName.Contains(DisplayVersion) Then
                        DisplayName = DisplayName.Replace(DisplayVersion, "").Trim()
                    End If
                    '版本号以V开头时，去掉前缀V
                    If DisplayVersion.ToUpper().StartsWith("V") Then
                        DisplayVersion = DisplayVersion.Substring(1, DisplayVersion.Length - 1)
                    End If
                    Exit For
                End If
            Next
        Catch

        Finally
            ' Any exception is swallowed, and the outputs keep whatever was assigned before it;
            ' the keys are still closed here.
            If myreg IsNot Nothing Then
                myreg.Close()
            End If
            If regKey IsNot Nothing Then
                regKey.Close()
            End If
        End Try
    End Sub
End Class
