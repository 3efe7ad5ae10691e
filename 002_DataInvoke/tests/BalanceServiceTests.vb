Imports System.IO
Imports System.Linq
Imports System.Collections.Generic
Imports Microsoft.Win32

''' <summary>
''' BalanceService end to end, as a COM client calls it, over the workbooks of one
''' LibArea.YDZ_Excel account set in data/: the chart of accounts, one sheet per category; the
''' trial balance of 示例公司 for January 2023, with item rows for 1122 and 2202; the vouchers of
''' January and February. The calls share DataResolve's singleton and jchl.db, so they run in
''' one collection, one at a time.
''' </summary>
Public Class BalanceServiceTests

    ''' <summary>
    ''' The three workbooks, joined with ";" as the dbfile element takes them, are looked up in
    ''' DataInvokeTests next to the test assembly.
    ''' </summary>
    Private Shared ReadOnly mFiles As String = String.Join(";",
        New String() {"科目表.xlsx", "科目余额表#示例公司#2023年01月.xlsx", "凭证列表.xlsx"}.Select(
            Function(f) Path.Combine(Path.GetDirectoryName(GetType(BalanceServiceTests).Assembly.Location), "DataInvokeTests", f)))

    Private ReadOnly mService As New DataInvoke.BalanceService()

    ''' <summary>
    ''' Wraps the test's own elements in a YDZ_Excel request. For example,
    ''' "&lt;kjqj&gt;202301&lt;/kjqj&gt;" goes in after dbfile, inside request.
    ''' </summary>
    Private Shared Function Request(ByVal sInner As String) As String
        Return "<request><softtype>Excel</softtype><softcode>YDZ_Excel</softcode><dbfile>" & mFiles & "</dbfile>" & sInner & "</request>"
    End Function

    ''' <summary>
    ''' The envelope, after checking its result code; its payload rows are the Row elements.
    ''' </summary>
    Private Shared Function Reply(ByVal sXml As String, Optional ByVal sCode As String = "0") As XElement
        ' The whole reply is the assert message, so a wrong result code shows the error text. The
        ' default "0" means success; rejections pass "1".
        Dim x As XElement = XElement.Parse(sXml)
        Assert.True(sCode = x.Element("resultcode").Value, sXml)
        Return x
    End Function

    Private Shared Function Rows(ByVal x As XElement, ByVal sList As String) As List(Of XElement)
        ' Takes the Row children of every element named sList, such as "balance" or "voucher".
        Return x.Descendants(sList).Elements("Row").ToList()
    End Function

    Private Shared Function RowOf(ByVal lst As List(Of XElement), ByVal sKey As String, ByVal sValue As String) As XElement
        ' Single fails on no match and on more than one, so it also checks that the key is unique
        ' in the reply.
        Return lst.Single(Function(r) r.Element(sKey).Value = sValue)
    End Function

    Private Shared Function Num(ByVal r As XElement, ByVal sName As String) As Double
        ' Parsed with the invariant culture, so the figures read the same on any test machine's
        ' locale.
        Return Double.Parse(r.Element(sName).Value, Globalization.CultureInfo.InvariantCulture)
    End Function

    <Fact>
    Public Sub GetAccounts_ListsTheWorkbooksAccountSet()
        Dim lst = Rows(Reply(mService.getAccounts(Request(""))), "ztxx")
        Assert.Single(lst)
        Assert.Equal("示例公司", lst(0).Element("FName").Value)
        Assert.Equal("2023", lst(0).Element("FYear").Value)
    End Sub

    <Fact>
    Public Sub GetAcct_GivesAccountsWithAuxiliaryItemsAndTheCodeRule()
        Dim x = Reply(mService.getAcct(Request("")))
        ' Rule "4-2": four digits for level 1 and two more for level 2, which matches 1002 at
        ' level 1 and 100201 at level 2 below.
        Assert.Equal("4-2", x.Descendants("FAcctIDRule").Single().Value)
        Dim lst = Rows(x, "account")
        Assert.Equal(11, lst.Count)
        Assert.Equal("1", RowOf(lst, "FAcctID", "1002").Element("FAcctLevel").Value)
        Assert.Equal("2", RowOf(lst, "FAcctID", "100201").Element("FAcctLevel").Value)
        Dim ar = RowOf(lst, "FAcctID", "1122")
        Assert.Equal("应收账款", ar.Element("FAcctName").Value)
        Assert.Equal("客户", ar.Element("FZHS").Element("Row").Element("FZHSID").Value)
        ' 2202 carries balance direction -1, unlike the other accounts checked here.
        Assert.Equal("-1", RowOf(lst, "FAcctID", "2202").Element("FBalDC").Value)
        ' An account without auxiliary items has no FZHS element at all, not an empty one.
        Assert.Null(RowOf(lst, "FAcctID", "1001").Element("FZHS"))
    End Sub

    ''' <summary>
    ''' January: 1002 has no row of its own and sums its children, 1122 and 2202 sum their item
    ''' rows, the movements come from the voucher lines.
    ''' </summary>
    <Fact>
    Public Sub GetBalance_OnePeriod_GivesTheFigures()
        Dim lst = Rows(Reply(mService.getBalance(Request("<kjqj>202301</kjqj>"))), "balance")
        Assert.Equal(11, lst.Count)
        Assert.All(lst, Sub(r) Assert.Equal("1", r.Element("FPeriod").Value))
        Dim bank = RowOf(lst, "FAcctCode", "1002")
        ' Bank: opening 50000 + debit 2000 − credit 0 = closing 52000, with net movement FBQSJFS
        ' 2000.
        Assert.Equal({50000.0, 2000, 0, 52000, 2000}, {Num(bank, "FQCYE"), Num(bank, "FBQJF"), Num(bank, "FBQDF"), Num(bank, "FQMYE"), Num(bank, "FBQSJFS")})
        Dim ar = RowOf(lst, "FAcctCode", "1122")
        ' 8000 + 11300 − 2000 = 17300. The whole closing lies on the debit side: FQMJF 17300,
        ' FQMDF 0.
        Assert.Equal({8000.0, 11300, 2000, 17300, 17300, 0}, {Num(ar, "FQCYE"), Num(ar, "FBQJF"), Num(ar, "FBQDF"), Num(ar, "FQMYE"), Num(ar, "FQMJF"), Num(ar, "FQMDF")})
        Dim ap = RowOf(lst, "FAcctCode", "2202")
        ' January is the first period, so the year opening FNCYE equals the period opening of
        ' 6000. The closing stays 6000 on the credit side, FQMDF.
        Assert.Equal({6000.0, 6000, 0, 6000, 6000}, {Num(ap, "FQCYE"), Num(ap, "FNCYE"), Num(ap, "FNCJF"), Num(ap, "FNCDF"), Num(ap, "FQMDF")})
        Dim income = RowOf(lst, "FAcctCode", "6001")
        ' No opening, and a credit of 10000 gives a closing of 10000. Both the period and the year
        ' net movement read 10000.
        Assert.Equal({0.0, 10000, 10000, 10000, 10000}, {Num(income, "FQCYE"), Num(income, "FBQDF"), Num(income, "FBQSJFS"), Num(income, "FQMYE"), Num(income, "FBNSJFS")})
    End Sub

    ''' <summary>
    ''' January to February: the opening of January, the movements of both, the closing of
    ''' February, and the year's figures up to February.
    ''' </summary>
    <Fact>
    Public Sub GetBalance_Range_OpensAtTheStartAndClosesAtTheEnd()
        ' A range request: "202301-202302" covers January through February.
        Dim lst = Rows(Reply(mService.getBalance(Request("<kjqj>202301-202302</kjqj>"))), "balance")
        Dim ap = RowOf(lst, "FAcctCode", "2202")
        Assert.Equal("1-2", ap.Element("FPeriod").Value)
        ' 6000 + 0 − 4000 = 2000 closing. The 4000 debit appears as FBNJF and as a net movement of
        ' −4000; the year opening stays 6000.
        Assert.Equal({6000.0, 4000, 0, 2000, 4000, -4000, 6000, 2000}, {Num(ap, "FQCYE"), Num(ap, "FBQJF"), Num(ap, "FBQDF"), Num(ap, "FQMYE"), Num(ap, "FBNJF"), Num(ap, "FBNSJFS"), Num(ap, "FNCYE"), Num(ap, "FQMDF")})
        Dim bank = RowOf(lst, "FAcctCode", "1002")
        ' 50000 + 2000 − 4000 = 48000 over the two months.
        Assert.Equal({50000.0, 2000, 4000, 48000}, {Num(bank, "FQCYE"), Num(bank, "FBQJF"), Num(bank, "FBQDF"), Num(bank, "FQMYE")})
    End Sub

    <Theory>
    <InlineData("<kmjc>1</kmjc>", "1001,1002,1122,2202,2221,4001,4002,6001,6602")>
    <InlineData("<kmcode>1002</kmcode>", "1002,100201,100202")>
    <InlineData("<kmcode>2202</kmcode><kmcode>1001</kmcode>", "1001,2202")>
    Public Sub GetBalance_KeepsTheLevelsAndAccountsAsked(ByVal sFilter As String, ByVal sCodes As String)
        Dim lst = Rows(Reply(mService.getBalance(Request("<kjqj>202301</kjqj>" & sFilter))), "balance")
        ' Codes come back in ascending order whatever order kmcode gave them. kmjc 1 keeps the
        ' nine four-digit codes; kmcode 1002 brings its children too.
        Assert.Equal(sCodes, String.Join(",", lst.Select(Function(r) r.Element("FAcctCode").Value)))
    End Sub

    <Fact>
    Public Sub GetVoucher_GivesThePeriodsLinesNumberedWithTheirItems()
        Dim lst = Rows(Reply(mService.getVoucher(Request("<kjqj>202301</kjqj>"))), "voucher")
        ' Seven voucher lines fall in January, each marked period 1.
        Assert.Equal(7, lst.Count)
        Assert.All(lst, Sub(r) Assert.Equal("1", r.Element("FperdNumber").Value))
        Dim sale = lst.Where(Function(r) r.Element("FVchNO").Value = "2").ToList()
        Assert.Equal("1,2,3", String.Join(",", sale.Select(Function(r) r.Element("FVchRowId").Value)))
        Assert.Equal("2023-01-10", sale(0).Element("FVchDate").Value)
        Assert.Equal("张三", sale(0).Element("FBillerName").Value)
        Assert.Equal("应收账款", sale(0).Element("FAcctName").Value)
        ' The same 11300 as the January debit of 1122 in GetBalance_OnePeriod.
        Assert.Equal(11300, Num(sale(0), "FDAmount_n"))
        Dim item = sale(0).Element("FZHS").Element("Row")
        Assert.Equal({"C02", "客户乙"}, {item.Element("FZHSNO").Value, item.Element("FZHSName").Value})
        Assert.Equal(10000, Num(RowOf(sale, "FAcctID", "6001"), "FCAmount_n"))
    End Sub

    <Theory>
    <InlineData("", "传入参数不能为空！")>
    <InlineData("<request><dbfile>a.xlsx</dbfile></request>", "财务软件代码不能为空")>
    <InlineData("<kjqj>20231</kjqj>", "会计期间只能输入4位（YYYY）或6位格式（YYYYMM）")>
    <InlineData("<kjqj>202302-202301</kjqj>", "截止月份不能小于起始月份")>
    <InlineData("<kjqj>202301</kjqj><ztdm>nosuch</ztdm>", "无效的账套代码")>
    Public Sub GetBalance_RejectsABadRequest(ByVal sRequest As String, ByVal sMessage As String)
        ' Only the kjqj cases are wrapped in a full request. The empty string and the request
        ' without softcode go in as they stand.
        If sRequest.StartsWith("<kjqj>") Then sRequest = Request(sRequest)
        Dim x = Reply(mService.getBalance(sRequest), "1")
        ' Rejections carry result code "1", and the message is compared after trimming.
        Assert.Equal(sMessage, x.Element("errormsg").Value.Trim())
    End Sub

    ''' <summary>
    ''' LibArea.JSPAcc finds its product under HKLM\SOFTWARE\gasoft\STD (Mono's file-backed registry).
    ''' </summary>
    <Fact>
    Public Sub GetSoftWare_ListsARegisteredProductOnly()
        Const sKey As String = "SOFTWARE\gasoft\STD"
        ' The key is written into HKLM. The Finally below deletes it even when the call fails, so
        ' the second call sees it gone.
        Using k As RegistryKey = Registry.LocalMachine.CreateSubKey(sKey)
            k.SetValue("NAME", "TestLedger")
            k.SetValue("VERSION", "1.0")
            k.SetValue("PATH", Path.GetTempPath())
            k.SetValue("DATABASE", "ACCESS")
        End Using
        Dim lstWith As List(Of XElement)
        Try
            lstWith = Rows(Reply(mService.getSoftWare()), "SoftWare")
        Finally
            Registry.LocalMachine.DeleteSubKeyTree(sKey)
        End Try
        ' softname joins NAME and VERSION: "TestLedger" and "1.0" give "TestLedger V1.0".
        Assert.Contains(lstWith, Function(r) r.Element("softcode").Value = "JSPAcc" AndAlso r.Element("softname").Value = "TestLedger V1.0")
        ' A second call after the deletion checks that the listing follows the registry at call
        ' time.
        Dim lstWithout = Rows(Reply(mService.getSoftWare()), "SoftWare")
        Assert.DoesNotContain(lstWithout, Function(r) r.Element("softname").Value.StartsWith("TestLedger"))
    End Sub

    ''' <summary>
    ''' LibArea.AY2000SQL97 lists 安易2000ERP from HKCU\Anyi2000 for SQLServer; LibArea.AY3xDBF, next in
    ''' order, throws on an uninstall key with an empty UninstallString and so lists nothing.
    ''' </summary>
    <Fact>
    Public Sub GetSoftWare_APlugInThatThrowsListsNothing()
        Const sServer As String = "Anyi2000 for SQLServer"
        Const sUninstall As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\安易账务集成系统 BalanceServiceTests"
        ' The server name under HKCU is what the AY2000SQL97 listing is expected to rely on.
        Using k As RegistryKey = Registry.CurrentUser.CreateSubKey(sServer)
            k.SetValue("ServerName", "TestServer")
        End Using
        Using k As RegistryKey = Registry.LocalMachine.CreateSubKey(sUninstall)
            ' An empty UninstallString under the uninstall key is what the AY3xDBF plug-in is
            ' expected to throw on.
            k.SetValue("UninstallString", "")
        End Using
        Dim lst As List(Of XElement)
        Try
            lst = Rows(Reply(mService.getSoftWare()), "SoftWare")
        Finally
            Registry.CurrentUser.DeleteSubKeyTree(sServer)
            Registry.LocalMachine.DeleteSubKeyTree(sUninstall)
        End Try
        Assert.Contains(lst, Function(r) r.Element("softcode").Value = "AY2000SQL97" AndAlso r.Element("softname").Value = "安易2000ERP")
        ' AY3xDBF's throw leaves no 安易2000ERP entry of its own, while AY2000SQL97's entry still
        ' comes through.
        Assert.DoesNotContain(lst, Function(r) r.Element("softcode").Value = "AY3xDBF" AndAlso r.Element("softname").Value = "安易2000ERP")
    End Sub

End Class
