' Looks up the uninstall registry entries under HKEY_LOCAL_MACHINE for a program whose display
' name matches one wildcard pattern, and reports it as a list of at most one SearchParameter.
' InstallResults first calls SearchRegedit on the native Uninstall key. Only if that yields no
' name does it search the Wow6432Node key, which holds 32-bit programs on 64-bit Windows.
' SearchRegedit hands the name and version back through ByRef strings, so the empty strings set
' beforehand are what signal that nothing matched.
Imports Std
Imports Microsoft.Win32

Public Class JSPDJAcc
    Inherits JSPAcc

    '检测当前设备已安装的金算盘财务软件版本
    Protected Overrides Function InstallResults() As List(Of SearchParameter)
        Dim results As List(Of SearchParameter) = Nothing
        Dim list As New List(Of SearchParameter)()
        Dim DisplayVersion As String
        Dim DisplayName As String
        Dim DisplayPath As String = ""
        DisplayVersion = "" : DisplayName = "" : Dim PackageVersion As String = ""
        '搜索在Windows中安装的金算盘财务软件教学培训基地专用版
        If list.Count = 0 Then
            ' Both outputs are passed ByRef; an unmatched search leaves them empty, which is
            ' exactly what the check below tests.
            SearchRegedit("Software\Microsoft\Windows\CurrentVersion\Uninstall", "*金算盘财务软件教学培训基地专用版*", DisplayName, PackageVersion)
            If DisplayName <> "" Then
                ' An empty version yields the bare name; otherwise the name, " V" and the version
                ' are joined, so name N with version n gives "N Vn".
                list.Add(New SearchParameter(If(PackageVersion = "", DisplayName, DisplayName & " V" & PackageVersion), ""))
            Else
                SearchRegedit("SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall", "*金算盘财务软件教学培训基地专用版*", DisplayName, PackageVersion)
                If DisplayName <> "" Then
                    list.Add(New SearchParameter(If(PackageVersion = "", DisplayName, DisplayName & " V" & PackageVersion), ""))
                End If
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
                ' Closing the previous subkey before opening the next keeps at most one subkey
                ' handle open at a time; the last one is closed in Finally.
                If myreg IsNot Nothing Then
                    myreg.Close()
                End If
                myreg = regKey.OpenSubKey(strname)
                If myreg Is Nothing Then
                    Continue For
                End If
                strtemp = ""
                strtemp = CStr(myreg.GetValue("DisplayName"))
                If Not (strtemp Like LikeName) Then
                    Continue For
                End If
                DisplayName = strtemp
                ' A matched entry without DisplayVersion gives an empty version and the scan
                ' goes on.
                DisplayVersion = Convert.ToString(myreg.GetValue("DisplayVersion")).Trim()
                ' Exit For happens only here, so the first match that carries a version wins,
                ' while a name-only match is overwritten by any later match.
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
            If myreg IsNot Nothing Then
                myreg.Close()
            End If
            If regKey IsNot Nothing Then
                regKey.Close()
            End If
        End Try
    End Sub
End Class
