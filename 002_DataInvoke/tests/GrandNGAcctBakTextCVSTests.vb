Imports System.IO

''' <summary>
''' LibArea.GrandNGAcctBakTextCVS lists its account set from the header of a backup file, without
''' a database, so BalanceService's getAccounts runs it end to end.
''' </summary>
Public Class GrandNGAcctBakTextCVSTests

    ''' <summary>
    ''' A backup file that is not there lists no account set; the reply says so rather than
    ''' carrying a null reference error.
    ''' </summary>
    <Fact>
    Public Sub GetAccounts_MissingBackupFile_ListsNoAccountSet()
        Dim sFile As String = Path.Combine(Path.GetTempPath(), "ZWDATA" & Guid.NewGuid().ToString("N") & ".VAL")
        Dim sRequest As String = "<request><softtype>GRAND</softtype><softcode>GrandNGAcctBakTextCVS</softcode><dbfile>" & sFile & "</dbfile></request>"
        Dim x As XElement = XElement.Parse(New DataInvoke.BalanceService().getAccounts(sRequest))
        Assert.Equal("1", x.Element("resultcode").Value)
        Assert.Equal("没有账套数据", x.Element("errormsg").Value.Trim())
    End Sub

End Class
