Imports System.IO
Imports Std

''' <summary>
''' The plug-in base as DataInvoke drives it: Init, LoadData, TransferDataSync and the exporters.
''' The tests share TransferManage and TransferObjects, so they run one after another.
''' </summary>
<Collection("Std")>
Public Class StdTests

#Region "Helpers"
    ''' <summary>
    ''' Collects every row that LoadData raises through RowItemLoaded, cast to FinRowItem. The
    ''' handler is attached before LoadData runs, so the list holds the rows in the order they were
    ''' raised.
    ''' </summary>
    Private Shared Function Rows(ByVal plugin As LibBase) As List(Of FinRowItem)
        Dim list As New List(Of FinRowItem)
        AddHandler plugin.RowItemLoaded, Sub(s, e) list.Add(DirectCast(e.InforRow, FinRowItem))
        plugin.LoadData()
        Return list
    End Function

    ''' <summary>
    ''' Init and LoadData on the test plug-in with a fresh exporter and the given tables; returns the
    ''' 2023 row.
    ''' </summary>
    Private Shared Function Prepare(ByVal plugin As TestPlugin, ByVal exporter As TestExporter, ByVal objects As String) As FinRowItem
        ' Init comes first. The shared exporter list and table list are then cleared, so exporters
        ' or tables left over from an earlier test cannot reach this one. Both lists are
        ' singletons, which is why the collection runs its tests one after another.
        plugin.Init(New InitParameter(New Config.ConfigData(), New Config.Model()))
        TransferManage.Instance.ExportCommandList.Clear()
        TransferManage.Instance.ExportCommandList.Add(exporter)
        TransferObjects.Instance.Objects.Clear()
        ' RemoveEmptyEntries makes "" give no tables at all. Enum.Parse throws on a name that is
        ' not in iTableObject. For example, "iAcct,iBal" becomes [iAcct, iBal] in that order.
        For Each o As String In objects.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
            TransferObjects.Instance.Objects.Add(DirectCast([Enum].Parse(GetType(iTableObject), o), iTableObject))
        Next
        ' Single throws unless exactly one raised row has Year 2023. The test set S1 covers 2022
        ' and 2023, so this returns the S1-2023 row.
        Return Rows(plugin).Single(Function(r) r.Year = 2023)
    End Function

    Private Shared Function Transfer(ByVal plugin As TestPlugin, ByVal row As FinRowItem) As String
        ' message stays Nothing if TransferCompleted is never raised, so a later Assert.Equal("",
        ' …) fails instead of passing silently.
        Dim message As String = Nothing
        AddHandler plugin.TransferCompleted, Sub(s, e) message = e.ErrorMessage
        plugin.TransferDataSync(New List(Of RowItem) From {row})
        Return message
    End Function
#End Region

    <Fact>
    Public Sub EveryConfiguredPluginIsALibBaseWhoseInitRunsInitial()
        Dim cfg As New Config.ConfigData()
        Dim models As List(Of Config.Model) = cfg.GetModelTable("")
        Assert.NotEmpty(models)
        Dim failures As New List(Of String)
        For Each m As Config.Model In models
            ' TryCast gives Nothing when the created object is not a LibBase, and that model is
            ' recorded as a failure.
            Dim plugin As LibBase = TryCast(Core.Common.GetObject(m.fObject), LibBase)
            If plugin Is Nothing Then
                failures.Add(m.fObject & ": not created as LibBase")
                Continue For
            End If
            Try
                plugin.Init(New InitParameter(cfg, m))
                ' Every Initial sets the engine, a check or a file picker.
                With plugin.CurrentMainConfig
                    ' A plug-in passes if any one of the three is set. An engine value of 0 counts
                    ' as not set.
                    If .DataBaseType = 0 AndAlso .CheckService.GLChecker.Count = 0 AndAlso .ConnectParamter.SearchFilters.Count = 0 Then
                        failures.Add(m.fObject & ": Initial did not run")
                    End If
                End With
            Catch ex As Exception
                ' Failures are gathered rather than thrown, so one bad plug-in does not hide the
                ' rest. The final Assert.Empty reports them all together.
                failures.Add(m.fObject & ": " & ex.Message)
            End Try
        Next
        Assert.Empty(failures)
    End Sub

    <Fact>
    Public Sub LoadDataRaisesOneRowPerSetAndYearWithUniqueCodes()
        ' The workbook holds trial balances of 甲公司 for 2022 and 2023 and of 乙公司 for 2023, all
        ' from March, and both charts of accounts.
        Dim excel As LibBase = DirectCast(Core.Common.GetObject("LibArea.HSZ_Excel"), LibBase)
        excel.Init(New InitParameter(New Config.ConfigData(), New Config.Model()))
        ' The path is written after Init, the same way the host writes connection inputs after
        ' Initial has filled the configuration.
        excel.CurrentMainConfig.ConnectParamter.DataBase = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "StdTests", "StdTests_balance.xlsx")
        Dim list As List(Of FinRowItem) = Rows(excel)
        Assert.Equal({"甲公司/2022", "甲公司/2023", "乙公司/2023"}, list.Select(Function(r) r.CompanyName & "/" & r.Year))
        ' Codes are unique when the distinct count equals the row count, here 3 = 3.
        Assert.Equal(list.Count, list.Select(Function(r) r.Code).Distinct().Count())
        Assert.All(list, Sub(r)
                             Assert.Equal(3, r.BegPeriod)
                             Assert.Equal(12, r.EndPeriod)
                             ' Each row carries both charts of accounts, even a company with a
                             ' single year.
                             Assert.Equal(2, CType(r.ExpPara("AccountList"), ICollection).Count)
                         End Sub)

        ' One set with two years gives two rows that share ZTID and differ by Year and Code.
        Dim plugin As New TestPlugin()
        plugin.Init(New InitParameter(New Config.ConfigData(), New Config.Model()))
        Dim two As List(Of FinRowItem) = Rows(plugin)
        ' A row code is the set code, a dash and the year, while ZTID keeps the bare set code.
        Assert.Equal({"S1-2022", "S1-2023"}, two.Select(Function(r) r.Code))
        Assert.All(two, Sub(r)
                            Assert.Equal("S1", r.ZTID)
                            Assert.Equal(2022, r.BegYear)
                            Assert.Equal(2023, r.EndYear)
                            Assert.Equal(1, r.BegPeriod)
                            Assert.Equal(3, r.EndPeriod)
                        End Sub)
    End Sub

    ''' <summary>
    ''' TransferDefine and TransferPeriod run even when no tables are requested. iChange alone adds
    ''' TransferBalanceFull. The last case lists its tables out of order, yet the steps keep their
    ''' fixed order, so the order of Objects does not matter.
    ''' </summary>
    <Theory>
    <InlineData("", "TransferDefine,TransferPeriod")>
    <InlineData("iAcctX", "TransferDefine,TransferPeriod,TransferProjectType")>
    <InlineData("iAcct,iAcctX,iZHS", "TransferDefine,TransferPeriod,TransferProjectType,TransferProject,TransferAccount")>
    <InlineData("iAcct,iAcctX,iVch,iChange,iBal", "TransferDefine,TransferPeriod,TransferProjectType,TransferAccount,TransferBalance,TransferBalanceFull,TransferVoucher")>
    <InlineData("iVchD,iBal,iZHS,iAcctX,iAcct", "TransferDefine,TransferPeriod,TransferProjectType,TransferProject,TransferAccount,TransferBalance,TransferVoucher")>
    Public Sub TransferDataSyncRunsTheRequestedStepsInOrderAndExportsEachBatch(ByVal objects As String, ByVal steps As String)
        Dim plugin As New TestPlugin()
        Dim exporter As New TestExporter()
        Dim row As FinRowItem = Prepare(plugin, exporter, objects)

        Assert.Equal("", Transfer(plugin, row))
        ' Every step returns False, which stops none of the others.
        Assert.Equal(steps.Split(","c), plugin.Calls)
        Dim expected As New List(Of String)
        For Each s As String In steps.Split(","c)
            ' Define and Period give constant SELECTs, which a row without a connection can't run.
            If s = "TransferDefine" OrElse s = "TransferPeriod" Then Continue For
            ' Each exported step gives one first batch (Append False). TransferVoucher also gives
            ' a second batch with Append True.
            expected.Add(s & "/False")
            If s = "TransferVoucher" Then expected.Add(s & "/True")
        Next
        Assert.Equal(expected, exporter.Batches.Select(Function(b) b.StepName & "/" & b.Append))
        ' The plug-in and the exporters see the set's own code; the row keeps its unique code.
        Assert.All(exporter.Batches, Sub(b) Assert.Equal("S1/2023", b.Code & "/" & b.Year))
        Assert.Equal({"S1/2023"}, exporter.Completed)
        ' After the transfer the row has its unique code back.
        Assert.Equal("S1-2023", row.Code)
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub TranDataReadsXmlFilesAndRunsSqlOnTheRowConnection(ByVal sqlite As Boolean)
        Dim plugin As New TestPlugin()
        Dim exporter As New TestExporter()
        Dim accounts As New DataTable("acct")
        accounts.Columns.Add("AcctCode", GetType(String))
        accounts.Columns.Add("AcctName", GetType(String))
        accounts.Rows.Add("1001", "Cash")
        accounts.Rows.Add("2001", "Loan")
        ' A Guid in the file name keeps separate runs from colliding. The extension follows the
        ' engine under test.
        Dim file As String = Path.Combine(Path.GetTempPath(), "StdTests_" & Guid.NewGuid.ToString("N") & If(sqlite, ".db", ".xml"))
        Try
            If sqlite Then
                ' An empty file is created before the SQLite provider is made on that path.
                System.IO.File.WriteAllBytes(file, New Byte() {})
                plugin.Conn = Core.ConnectService.Instance.CreateProvider(Core.DataProvider.DbCate.SQLite, file, "")
                plugin.Conn.CommandText = "create table acct(code text, name text); insert into acct values('1001','Cash'); insert into acct values('2001','Loan')"
                ' Execute returns "" when the script succeeds.
                Assert.Equal("", plugin.Conn.Execute())
                plugin.StepData("TransferAccount") = "select code as AcctCode, name as AcctName from acct order by code"
            Else
                accounts.WriteXml(file, XmlWriteMode.WriteSchema)
                plugin.StepData("TransferAccount") = file
            End If
            ' SQL with no connection to run on gives False and no batch.
            plugin.StepData("TransferBalanceFull") = "select 1 as IntPeriod"
            ' StepData is set before Prepare, so the steps read these values when TransferDataSync
            ' runs.
            Dim row As FinRowItem = Prepare(plugin, exporter, "iAcct,iBal,iChange")

            Assert.Equal("", Transfer(plugin, row))
            Dim acct As DataTable = exporter.Find("TransferAccount").Data
            Assert.Equal({"1001/Cash", "2001/Loan"}, acct.Rows.Cast(Of DataRow).Select(Function(r) r("AcctCode") & "/" & r("AcctName")))
            ' "" is no data: True and an empty batch.
            Assert.True(plugin.Results("TransferBalance"))
            Assert.Equal(0, exporter.Find("TransferBalance").Data.Rows.Count)
            ' Only the SQLite case gives the row a connection. Without one, TranData returns False
            ' before any exporter sees the step.
            Assert.Equal(sqlite, plugin.Results("TransferBalanceFull"))
            Assert.Equal(sqlite, exporter.Find("TransferBalanceFull") IsNot Nothing)

            ' GetDefineData and GetPeriodSQL: a constant SELECT, run on the row's connection.
            Assert.Equal(sqlite, exporter.Find("TransferDefine") IsNot Nothing)
            ' The XML case stops here, because Define and Period produce SQL that only runs on a
            ' connection.
            If Not sqlite Then Return
            Dim define As DataRow = exporter.Find("TransferDefine").Data.Rows(0)
            Assert.Equal("S1/Set one/Company/2023/1/3", String.Join("/", {define("Code"), define("Name"), define("CompanyName"), define("Year"), define("BegPeriod"), define("EndPeriod")}))
            Dim periods As DataTable = exporter.Find("TransferPeriod").Data
            ' These are periods 1 to 3 of 2023. February ends on the 28th because 2023 is not a
            ' leap year.
            Assert.Equal({"1/2023-01-01/2023-01-31", "2/2023-02-01/2023-02-28", "3/2023-03-01/2023-03-31"},
                         periods.Rows.Cast(Of DataRow).Select(Function(r) r("IntPeriod") & "/" & r("StartPeriod") & "/" & r("EndPeriod")))
        Finally
            ' The temporary file is deleted even when an assertion fails.
            If System.IO.File.Exists(file) Then System.IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub AFailingStepEndsTheTransferAndReachesTheHost()
        ' FailStep makes the named step fail with the message "failed in TransferAccount".
        Dim plugin As New TestPlugin With {.FailStep = "TransferAccount"}
        Dim exporter As New TestExporter()
        Dim row As FinRowItem = Prepare(plugin, exporter, "iAcct,iBal")
        ' DataResolve throws the message from its TransferCompleted handler.
        AddHandler plugin.TransferCompleted, Sub(s, e)
                                                 If e.ErrorMessage <> "" Then Throw New Exception(e.ErrorMessage)
                                             End Sub
        Dim ex As Exception = Assert.Throws(Of Exception)(Sub() plugin.TransferDataSync(New List(Of RowItem) From {row}))
        Assert.Equal("failed in TransferAccount", ex.Message)
        ' No step after the failing one runs: TransferBalance, which iBal requested, is never
        ' called.
        Assert.Equal({"TransferDefine", "TransferPeriod", "TransferProjectType", "TransferAccount"}, plugin.Calls)
        ' A row whose transfer failed gets no ExportCompleted call.
        Assert.Empty(exporter.Completed)
        ' The unique code is restored even when a step fails.
        Assert.Equal("S1-2023", row.Code)
    End Sub

End Class
