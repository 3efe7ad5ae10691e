' Reports whether a T3 edition whose uninstall name matches "T3-标准版*" is installed, by scanning
' the HKLM Uninstall subkeys. SearchRegedit fills the name and version through ByRef arguments.
' InstallResults then adds one SearchParameter labelled with name, " V" and version, or returns an
' empty list.
Imports Microsoft.Win32
Imports Std

Public Class UFT3StdSQL : Inherits UFT6SQL

    ''' <summary>
    ''' 安装成功后，数据库外文件的查找路径（注册表、快捷方式、文件等）
    ''' </summary>
    Protected Overrides Function InstallResults() As List(Of SearchParameter)

        Dim reValue As List(Of SearchParameter) = Nothing

        Dim SearchParas = New List(Of SearchParameter)
        ''注册表搜索
        Dim displayname As String = ""
        Dim displayversion As String = ""

        SearchRegedit("T3-标准版*", displayname, displayversion)
        ' If the version is empty, the name is replaced by the fixed edition name. Example:
        ' "T3-标准版 V11.0" with version "V11.0" becomes "T3-标准版" and "11.0", which gives "T3-标准版
        ' V11.0".
        If (displayname <> "") Then
            If displayversion = "" Then displayname = "T3-标准版"
            SearchParas.Add(New SearchParameter(displayname & " V" & displayversion, ""))
        End If

        reValue = SearchParas
        Return reValue
    End Function

    Private Shared Sub SearchRegedit(ByVal LikeName As String, ByRef DisplayName As String, ByRef DisplayVersion As String)
        Dim subKey As RegistryKey = Nothing
        Dim uninstallKey As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall")
        If uninstallKey Is Nothing Then
        Else
            Try
                For Each keyName As String In uninstallKey.GetSubKeyNames()
                    ' Each subkey is closed before the next opens. Any exception ends the scan
                    ' silently with whatever values were already set.
                    If subKey IsNot Nothing Then subKey.Close()
                    subKey = uninstallKey.OpenSubKey(keyName)
                    If subKey Is Nothing Then Continue For
                    Dim name As String = ""
                    name = CStr(subKey.GetValue("DisplayName"))
                    If name Like LikeName Then
                        DisplayName = name
                        DisplayVersion = subKey.GetValue("DisplayVersion", "").ToString().Trim()
                        ' The scan stops only at a match that has a version. A match without one
                        ' may be replaced by a later entry.
                        If DisplayVersion <> "" Then
                            If DisplayName.Contains(DisplayVersion) Then DisplayName = DisplayName.Replace(DisplayVersion, "").Trim()
                            If DisplayVersion.ToUpper().StartsWith("V") Then DisplayVersion = DisplayVersion.Substring(1, DisplayVersion.Length - 1)
                            Exit For
                        End If
                    End If
                Next
            Catch ex As Exception
            Finally
                If subKey IsNot Nothing Then subKey.Close()
                If uninstallKey IsNot Nothing Then uninstallKey.Close()
            End Try
        End If
    End Sub

End Class
