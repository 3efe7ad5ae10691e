' Lists an installed T6 server product by passing "T6*Server*" to a four-argument SearchRegedit
' and adding the found display name, without version, as the only entry; the T3 subclasses
' override this with their own search.
Imports System.Data.SqlClient
Imports Std

Public Class UFT6SQL : Inherits UFU9SQL

    ''' <summary>
    ''' 安装成功后，数据库外文件的查找路径（注册表、快捷方式、文件等）
    ''' </summary>
    Protected Overrides Function InstallResults() As List(Of SearchParameter)

        Dim reValue As List(Of SearchParameter) = Nothing

        Dim SearchParas = New List(Of SearchParameter)
        ''注册表搜索
        Dim displayname As String = ""
        Dim displayversion As String = ""
        Dim installpath As String = ""

        SearchRegedit("T6*Server*", displayname, displayversion, installpath)
        If (displayname <> "") Then
            SearchParas.Add(New SearchParameter(displayname, ""))
        End If

        reValue = SearchParas
        Return reValue
    End Function

End Class
