Imports System.IO
Imports System.Linq
Imports System.Collections.Generic

''' <summary>
''' BalanceService over the Excel plug-ins, each on the workbooks of data/ it reads:
''' 科目余额表#标题公司#2023年01月 (YDZ_Excel): a title row and a 编制单位 row above the trial balance
''' header, 1001 opening 1000; read with the chart 科目表 of BalanceServiceTests.
''' 202301甲公司-科目表-2013小企业 and 202303乙公司-科目表-2013小企业 (YD_Excel): the same balances
''' (1001 debit 100, 2001 and 4001 credit) of two companies, from January and from March.
''' 发生额及余额表, 丙公司会计科目表, 丙公司凭证 (DZF_Excel): 丙公司's January balance of 1001 only, its
''' chart (1001, 1122 with 客户, 6001) and one voucher: 1122 debit 500 for customer C01, 6001 credit 500.
''' 科目余额表_2023 (QMX_Excel) and 戊公司-科目余额表_2023 (ZYD_Excel): a balance sheet of 丁公司 and
''' 戊公司 with no date caption, so the year comes from the file name, and the company's chart sheet.
''' 科目余额表_2022年01月_己公司, 科目余额表_2023年03月_庚公司, 科目表_己庚, 2022凭证表, 2023凭证表
''' (YQDZ_Excel): 1001 of 己公司 (2022) and 庚公司 (2023), the chart (1001, 1122, 6001), and one voucher
''' a year, 1122 debit 500 for customer C01, named 客户甲 in 2022 and 客户乙 in 2023.
''' 科目余额表-2023年第1期-甲公司 and -乙公司, 科目列表-2013小企业 (WB_Excel): 1001 debit and 4001 credit,
''' 100 for 甲公司 and 300 for 乙公司; the chart leaves 1001's 余额方向 blank.
''' The calls share DataResolve's singleton and jchl.db with BalanceServiceTests, one at a time.
''' </summary>
Public Class ExcelPlugInTests

    Private ReadOnly mService As New DataInvoke.BalanceService()

    Private Shared Function Request(ByVal sSoftCode As String, ByVal sFiles As String, ByVal sInner As String) As String
        Dim sDir As String = Path.Combine(Path.GetDirectoryName(GetType(ExcelPlugInTests).Assembly.Location), "DataInvokeTests")
        Dim sPaths As String = String.Join(";", sFiles.Split(";"c).Select(Function(f) Path.Combine(sDir, f)))
        Return "<request><softtype>Excel</softtype><softcode>" & sSoftCode & "</softcode><dbfile>" & sPaths & "</dbfile>" & sInner & "</request>"
    End Function

    ''' <summary>
    ''' The payload rows of a reply whose result code is 0.
    ''' </summary>
    Private Shared Function Rows(ByVal sXml As String, ByVal sList As String) As List(Of XElement)
        Dim x As XElement = XElement.Parse(sXml)
        Assert.True("0" = x.Element("resultcode").Value, sXml)
        Return x.Descendants(sList).Elements("Row").ToList()
    End Function

    <Fact>
    Public Sub YDZ_HeaderBelowTitleRows_IsNoAccount()
        Dim lst = Rows(mService.getBalance(Request("YDZ_Excel", "科目表.xlsx;科目余额表#标题公司#2023年01月.xlsx", "<kjqj>202301</kjqj><kmcode>1001</kmcode>")), "balance")
        Assert.Equal("1000", lst.Single().Element("FQCYE").Value)
    End Sub

    <Fact>
    Public Sub YD_TwoCompanies_EachStartsInItsOwnMonth()
        Dim lst = Rows(mService.getBalance(Request("YD_Excel", "202301甲公司-科目表-2013小企业.xlsx;202303乙公司-科目表-2013小企业.xlsx", "<kjqj>202301</kjqj><kmcode>1001</kmcode>")), "balance")
        Assert.Equal({"1", "100"}, {lst.Single().Element("FPeriod").Value, lst.Single().Element("FQCYE").Value})
    End Sub

    <Fact>
    Public Sub DZF_VoucherItemOnAccountWithoutBalance_VouchersAreGiven()
        Dim lst = Rows(mService.getVoucher(Request("DZF_Excel", "发生额及余额表.xlsx;丙公司会计科目表.xlsx;丙公司凭证.xlsx", "<kjqj>202301</kjqj>")), "voucher")
        Assert.Equal("1122,6001", String.Join(",", lst.Select(Function(r) r.Element("FAcctID").Value)))
    End Sub

    ''' <summary>
    ''' Each company-year names customer C01 as its own vouchers do: the second is not given the
    ''' first one's items, nor the first the second one's.
    ''' </summary>
    <Theory>
    <InlineData("-2022", "客户甲")>
    <InlineData("-2023", "客户乙")>
    Public Sub YQDZ_TwoCompanyYears_EachKeepsItsOwnItems(ByVal sCode As String, ByVal sName As String)
        Dim lst = Rows(mService.getVoucher(Request("YQDZ_Excel", "科目余额表_2022年01月_己公司.xlsx;科目余额表_2023年03月_庚公司.xlsx;科目表_己庚.xlsx;2022凭证表.xlsx;2023凭证表.xlsx",
            "<ztdm>" & sCode & "</ztdm><kjqj>" & sCode.Substring(1) & "</kjqj>")), "voucher")
        Assert.Equal(sName, lst.Single(Function(r) r.Element("FAcctID").Value = "1122").Element("FZHS").Element("Row").Element("FZHSName").Value)
    End Sub

    Private Function WBOpening(ByVal sCode As String, ByVal sAcct As String) As String
        Dim lst = Rows(mService.getBalance(Request("WB_Excel", "科目列表-2013小企业.xlsx;科目余额表-2023年第1期-甲公司.xlsx;科目余额表-2023年第1期-乙公司.xlsx",
            "<ztdm>" & sCode & "</ztdm><kjqj>202301</kjqj>")), "balance")
        Return lst.Single(Function(r) r.Element("FAcctCode").Value = sAcct).Element("FQCYE").Value
    End Function

    <Fact>
    Public Sub WB_TwoCompanies_EachReadsItsOwnBalanceFile()
        Assert.Equal("300", WBOpening("-2023-2", "4001"))
    End Sub

    <Fact>
    Public Sub WB_BlankDirection_IsDebitAsInTheChart()
        Assert.Equal("100", WBOpening("-2023", "1001"))
    End Sub

    <Theory>
    <InlineData("QMX_Excel", "科目余额表_2023.xlsx", "丁公司")>
    <InlineData("ZYD_Excel", "戊公司-科目余额表_2023.xlsx", "戊公司")>
    Public Sub YearFromFileName_ListsTheCompany(ByVal sSoftCode As String, ByVal sFile As String, ByVal sCompany As String)
        Dim r = Rows(mService.getAccounts(Request(sSoftCode, sFile, "")), "ztxx").Single()
        Assert.Equal({sCompany, "2023"}, {r.Element("FName").Value, r.Element("FYear").Value})
    End Sub

End Class
