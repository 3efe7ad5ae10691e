' Detects an installed professional edition by scanning the machine-wide Uninstall registry keys.
' InstallResults has SearchRegedit look in the native key first and, if no qualifying name comes
' back, in the Wow6432Node key. SearchRegedit passes the display name and version back through
' ByRef arguments. The result is one SearchParameter built from them, or an empty list.
Imports System.Data.SqlClient
Imports Std
Imports Microsoft.Win32

''' <summary>
''' 畅捷通T3 专业版 用友软件 分析处理类
''' </summary>
Public Class UFCJT3ProSQL
    Inherits UFCJT3SQL
    Protected Overrides Function InstallResults() As List(Of SearchParameter)

        Dim outList As List(Of SearchParameter) = Nothing

        Dim DisplayVersion As String = ""
        Dim DisplayName As String = ""
        Dim outIf As New List(Of SearchParameter)

        If outIf.Count = 0 Then
            SearchRegedit("Software\Microsoft\Windows\CurrentVersion\Uninstall", "*畅捷通T+*", DisplayName, DisplayVersion)

            If DisplayName <> "" And DisplayName.Contains("专业版") = True Then
                ' With name "X 专业版" and version "5.1" this gives "X 专业版 V5.1"; with no version it
                ' gives the name alone.
                outIf.Add(New SearchParameter(IIf(DisplayVersion = "", DisplayName, DisplayName & " V" & DisplayVersion), ""))
            Else
                ' The 32-bit view is searched only when the native key gives no name containing
                ' 专业版.
                SearchRegedit("SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall", "*畅捷通T+*", DisplayName, DisplayVersion)
                If DisplayName <> "" And DisplayName.Contains("专业版") = True Then
                    outIf.Add(New SearchParameter(IIf(DisplayVersion = "", DisplayName, DisplayName & " V" & DisplayVersion), ""))
                End If
            End If
        End If

        outList = outIf

        Return outList

    End Function

    ''' <summary>
    ''' 查找注册表 获取畅捷通软件信息
    ''' </summary>
    ''' <param name="strzcb"></param>
    ''' <param name="LikeName"></param>
    ''' <param name="DisplayName"></param>
    ''' <param name="DisplayVersion"></param>
    Private Shared Sub SearchRegedit(ByVal strzcb As String, ByVal LikeName As String, ByRef DisplayName As String, ByRef DisplayVersion As String)
        Dim RKey As RegistryKey = Nothing
        ' A missing parent key returns at once and leaves the caller's values unchanged.
        Dim RParent As RegistryKey = Registry.LocalMachine.OpenSubKey(strzcb)
        Dim SZcbNames As String
        Dim SDisplayName As String
        If RParent Is Nothing Then
            Return
        End If
        Try
            Dim RSubKeyNames As String() = RParent.GetSubKeyNames()
            Dim i As Integer = 0
            While (i < RSubKeyNames.Length)
                SZcbNames = RSubKeyNames(i)
                ' RKey holds only the current subkey, so the previous one is closed before the
                ' next is opened; Finally closes the last one and the parent.
                If RKey IsNot Nothing Then
                    RKey.Close()
                End If
                RKey = RParent.OpenSubKey(SZcbNames)
                If RKey Is Nothing Then
                    i = i + 1
                    Continue While
                End If
                SDisplayName = ""
                SDisplayName = CStr(RKey.GetValue("DisplayName"))
                ' A subkey without DisplayName yields Nothing, which Like treats as empty, so
                ' OrElse skips it before Contains runs. Here only * is a wildcard; + matches
                ' itself.
                If (Not SDisplayName Like LikeName) OrElse Not SDisplayName.Contains("专业版") Then
                    i = i + 1
                    Continue While
                Else
                    DisplayName = SDisplayName
                    DisplayVersion = Convert.ToString(RKey.GetValue("DisplayVersion", "")).Trim()
                    ' A match with an empty version keeps the loop going, so a later match may
                    ' overwrite DisplayName.
                    If DisplayVersion <> "" Then
                        ' For example, "X 专业版 V5.1" with version "V5.1" becomes "X 专业版" and "5.1",
                        ' so the caller adds " V" only once.
                        If DisplayName.Contains(DisplayVersion) = True Then
                            '去掉
                            DisplayName = DisplayName.Replace(DisplayVersion, "").Trim()

                        End If

                        If DisplayVersion.ToUpper.StartsWith("V") = True Then
                            DisplayVersion = DisplayVersion.Substring(1, DisplayVersion.Length - 1)
                        End If

                        Exit While
                    End If
                End If
                i = i + 1

            End While
        Catch
        Finally
            If RKey IsNot Nothing Then
                RKey.Close()
            End If
            If RParent IsNot Nothing Then
                RParent.Close()
            End If
        End Try
    End Sub

End Class
