Imports System.Data
Imports System.IO
Imports Core

''' <summary>
''' FXExport.FXBalance as DataResolve adds it, handed one row's steps as a transfer hands them over.
''' It writes the jchl.db BalanceServiceTests read, so it runs one collection at a time with them.
''' </summary>
Public Class FXBalanceTests

    ''' <summary>
    ''' The SQL plug-ins (AY8xSQL and others) put the item code of a TransferBalance item row in
    ''' AcctProjTypeCode1..; those rows must not add to the account's own opening.
    ''' </summary>
    <Fact>
    Public Sub ExportCompleted_ItemRowsByTypeCode_AreNotAddedToTheAccountsOwnOpening()
        Dim export = DirectCast(Common.GetObject("FXExport.FXBalance"), Std.ITransferExport)
        Dim row As New Std.FinRowItem With {.Year = 2023, .BegPeriod = 1, .EndPeriod = 1}
        Dim acct As New DataTable()
        acct.Columns.Add("AcctCode")
        acct.Rows.Add("1122")
        Dim bal As New DataTable()
        For Each sName As String In {"AcctCode", "AcctProjTypeCode1", "AcctProjTypeCode2", "AcctProjTypeCode3", "BegBal"}
            bal.Columns.Add(sName)
        Next
        bal.Rows.Add("1122", "", "", "", "8000")
        bal.Rows.Add("1122", "C01", "", "", "5000")
        bal.Rows.Add("1122", "C02", "", "", "3000")

        Dim db As New DataProvider(DataProvider.DbCate.SQLite)
        db.ConnectStringModel = ConnectService.Instance.NewConnectionModel(DataProvider.DbCate.SQLite,
            Path.Combine(Path.GetDirectoryName(export.GetType().Assembly.Location), "jchl.db"), "", "", "", "", "", "", "", "")
        ' Whatever filters an earlier BalanceService call left: any year, periods 1 to 12, every account.
        db.CommandText = "update Parameter set fValue = case fKey when 'BegPeriod' then '1' when 'EndPeriod' then '12' else '' end"
        Assert.Equal("", db.Execute())

        export.ExportData(row, "TransferAccount", acct, False)
        export.ExportData(row, "TransferBalance", bal, False)
        export.ExportCompleted(row)

        db.CommandText = "select fBegBal from bal where fCode = '1122' and fPeriod = 1"
        Assert.Equal(8000.0, CDbl(db.GetValue()))
    End Sub

End Class
