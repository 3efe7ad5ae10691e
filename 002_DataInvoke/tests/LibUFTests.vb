Imports System.Collections.Generic
Imports Microsoft.Win32

''' <summary>
''' The uninstall-key scans of LibUF, seen through BalanceService.getSoftWare (Mono's file-backed
''' registry).
''' </summary>
Public Class LibUFTests

    ''' <summary>
    ''' LibUF.UFCJT3ProSQL lists its edition when another edition with a version is the entry the
    ''' scan meets first.
    ''' </summary>
    <Fact>
    Public Sub GetSoftWare_ListsTheProfessionalEditionAfterAnotherEdition()
        Const sUninstall As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall"
        Dim sKeys As String() = {"libuftests a", "libuftests b"}
        For Each s As String In sKeys
            Registry.LocalMachine.CreateSubKey(sUninstall & "\" & s).Close()
        Next
        Dim sNames As New List(Of String)
        Try
            ' The entry listed first gets the other edition, the second the professional one (Mono
            ' lists key names in lower case).
            Dim sOrder As New List(Of String)
            Using k As RegistryKey = Registry.LocalMachine.OpenSubKey(sUninstall)
                For Each s As String In k.GetSubKeyNames()
                    If Array.IndexOf(sKeys, s.ToLowerInvariant()) >= 0 Then sOrder.Add(s)
                Next
            End Using
            Using k As RegistryKey = Registry.LocalMachine.OpenSubKey(sUninstall & "\" & sOrder(0), True)
                k.SetValue("DisplayName", "畅捷通T+ 普及版")
                k.SetValue("DisplayVersion", "12.0")
            End Using
            Using k As RegistryKey = Registry.LocalMachine.OpenSubKey(sUninstall & "\" & sOrder(1), True)
                k.SetValue("DisplayName", "畅捷通T+ 专业版")
                k.SetValue("DisplayVersion", "12.0")
            End Using
            Dim x As XElement = XElement.Parse(New DataInvoke.BalanceService().getSoftWare())
            Assert.Equal("0", x.Element("resultcode").Value)
            For Each r As XElement In x.Descendants("SoftWare").Elements("Row")
                If r.Element("softcode").Value = "UFCJT3ProSQL" Then sNames.Add(r.Element("softname").Value)
            Next
        Finally
            For Each s As String In sKeys
                Registry.LocalMachine.DeleteSubKeyTree(sUninstall & "\" & s)
            Next
        End Try
        Assert.Equal(New String() {"畅捷通T+ 专业版 V12.0"}, sNames.ToArray())
    End Sub

End Class
