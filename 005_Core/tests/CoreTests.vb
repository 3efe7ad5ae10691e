Imports System.IO
Imports Core
Imports Core.Enums
Imports DbCate = Core.DataProvider.DbCate

''' <summary>The value and date rules every plug-in reads its data through.</summary>
Public Class CommonTests

    ''' <summary>
    ''' Each case is input, kind, default, digits and expected. Text is trimmed, and blank or
    ''' unreadable numbers fall back to the default or to zero. Digits of -1 leave a double
    ''' unrounded. The cases expect "2.345" at two digits to give 2.35, and -1.00005 at four digits
    ''' to give -1.0001.
    ''' </summary>
    <Theory>
    <InlineData(Nothing, iDataFormat.iString, Nothing, -1, "")>
    <InlineData("  A01 ", iDataFormat.iString, Nothing, -1, "A01")>
    <InlineData("", iDataFormat.iInt, Nothing, -1, 0)>
    <InlineData("2015", iDataFormat.iInt, Nothing, -1, 2015)>
    <InlineData("abc", iDataFormat.iInt, Nothing, -1, 0)>
    <InlineData("", iDataFormat.iDouble, 7.0, 2, 7.0)>
    <InlineData("2.345", iDataFormat.iDouble, 0, 2, 2.35)>
    <InlineData(-1.00005, iDataFormat.iDouble, 0, 4, -1.0001)>
    <InlineData(1.23456, iDataFormat.iDouble, 0, -1, 1.23456)>
    <InlineData("2016-03-05 10:20:00", iDataFormat.ShortDate, Nothing, -1, "2016-03-05")>
    Public Sub FormatValue_ConvertsToTheKindWithDefaultAndRounding(value As Object, kind As Integer, defaultValue As Object, digits As Integer, expected As Object)
        ' Expected is compared as an Object, so the result's type counts as well as its value:
        ' iInt must give the Integer 2015, not the text "2015".
        Assert.Equal(expected, Common.FormatValue(value, kind, defaultValue, digits))
    End Sub

    <Fact>
    Public Sub FormatValue_DBNullGivesTheKindsEmptyValueAndDatesReadBack()
        ' Called with no kind, DBNull is read as text and gives "". As a Number it gives 0.0
        ' rather than DBNull.
        Assert.Equal("", Common.FormatValue(DBNull.Value))
        Assert.Equal(0.0, Common.FormatValue(DBNull.Value, iDataFormat.Number))
        ' The Date kind gives a real date that Year can read, so "2016-03-05" comes back as year
        ' 2016.
        Assert.Equal(2016, Year(Common.FormatValue("2016-03-05", iDataFormat.Date)))
    End Sub

    ''' <summary>
    ''' Period 13 takes December's dates. February 2016 ends on the 29th because 2016 is a leap
    ''' year.
    ''' </summary>
    <Theory>
    <InlineData(2016, 2, "2016-02-01", "2016-02-29")>
    <InlineData(2015, 13, "2015-12-01", "2015-12-31")>
    Public Sub PeriodDates_AreTheFirstAndLastDayAsText(y As Integer, period As Integer, beg As String, [end] As String)
        ' Only the form whose third argument is 0 is pinned down here.
        Assert.Equal(beg, Common.GetBegDate(y, period, 0))
        Assert.Equal([end], Common.GetEndDate(y, period))
    End Sub

End Class

''' <summary>The dialect each engine family gets.</summary>
Public Class SQLOperatorTests

    ''' <summary>
    ''' Each row is one engine family's CASE with and without ELSE, its substring and its null
    ''' fallback. Access has no CASE, so the chain becomes nested IIF, and a missing ELSE becomes
    ''' NULL.
    ''' </summary>
    <Theory>
    <InlineData(DbCate.SQLServer, "CASE WHEN a=1 THEN 'x' WHEN a=2 THEN 'y' ELSE 'z' END", "CASE WHEN a=1 THEN 'x' END", "SUBSTRING(code,1,4)", "ISNULL(x.j,p.j)")>
    <InlineData(DbCate.Oracle, "CASE WHEN a=1 THEN 'x' WHEN a=2 THEN 'y' ELSE 'z' END", "CASE WHEN a=1 THEN 'x' END", "SUBSTR(code,1,4)", "NVL(x.j,p.j)")>
    <InlineData(DbCate.DB2, "CASE WHEN a=1 THEN 'x' WHEN a=2 THEN 'y' ELSE 'z' END", "CASE WHEN a=1 THEN 'x' END", "SUBSTR(code,1,4)", "COALESCE(x.j,p.j)")>
    <InlineData(DbCate.MSAccess, "IIF(a=1,'x',IIF(a=2,'y','z'))", "IIF(a=1,'x',NULL)", "MID(code,1,4)", "IIF(ISNULL(x.j),p.j,x.j)")>
    Public Sub Dialect_PerEngineFamily(cate As DbCate, caseWithElse As String, caseWithoutElse As String, substring As String, isNull As String)
        Assert.Equal(caseWithElse, SQLOperator.GetSQLCase(cate, "a=1", "'x'", "a=2", "'y'", "'z'"))
        ' The array form takes condition and result pairs, with an odd last item as the ELSE. It
        ' must build the same text as the argument form.
        Assert.Equal(caseWithElse, SQLOperator.GetSQLCase(cate, New String() {"a=1", "'x'", "a=2", "'y'", "'z'"}))
        Assert.Equal(caseWithoutElse, SQLOperator.GetSQLCase(cate, "a=1", "'x'"))
        Assert.Equal(substring, SQLOperator.GetSQLSubString(cate, "code", 1, 4))
        Assert.Equal(isNull, SQLOperator.GetSQLIsNull(cate, "x.j", "p.j"))
    End Sub

End Class

''' <summary>Providers: copies, a SQLite file and an Excel workbook.</summary>
Public Class DataProviderTests

    ''' <summary>
    ''' The copy changes only the catalog; server, user and engine type carry over.
    ''' </summary>
    <Fact>
    Public Sub CreateProviderFrom_ReturnsAChangedCopyAndLeavesTheSourceAsItWas()
        Dim main As DataProvider = ConnectService.Instance.CreateProvider(DbCate.SQLServer, "master", "srv", "sa", "pw")
        Dim item As DataProvider = ConnectService.CreateProviderFrom(main, ConnectService.UpdateCate.Catalog, "acct01")
        ' This is checked on the source after copying, so the copy must not share the source's
        ' connection model.
        Assert.Equal("master", main.ConnectStringModel.DataBase)
        Assert.Contains("Initial Catalog=master", main.ConnectStringModel.ConnectString)
        Assert.Equal("acct01", item.ConnectStringModel.DataBase)
        Assert.Equal(DbCate.SQLServer, item.ProviderType)
        Assert.Contains("Data Source=srv", item.ConnectStringModel.ConnectString)
        Assert.Contains("User ID=sa", item.ConnectStringModel.ConnectString)
    End Sub

    <Fact>
    Public Sub SQLite_ReadsRowsValuesAndReportsErrorsAsText()
        ' A unique temp name keeps runs apart. Finally removes the file even when an assertion
        ' fails.
        Dim file As String = Path.Combine(Path.GetTempPath(), "core_" & Guid.NewGuid.ToString("N") & ".db")
        Try
            ' SQLite opens a zero-length file as an empty database.
            System.IO.File.WriteAllBytes(file, New Byte() {})
            Dim db As New DataProvider(DbCate.SQLite)
            db.ConnectStringModel = ConnectService.Instance.NewConnectionModel(DbCate.SQLite, file, "", "", "", "", "", "", "", "")
            db.CommandText = "create table Parameter (fKey text, fValue text)"
            ' Execute reports success as "" and failure as the error text; it does not throw.
            Assert.Equal("", db.Execute())
            db.CommandText = "insert into Parameter values (@p0, @p1)"
            ' Arguments bind to @p0 and @p1 in order. Nothing is stored as NULL, and the
            ' apostrophe passes through as a parameter without quoting.
            Assert.Equal("", db.Execute("Year", "2015"))
            Assert.Equal("", db.Execute("O'Brien", Nothing))

            db.CommandText = "select * from Parameter order by fKey"
            Dim dt As DataTable = db.GetDataTable()
            Assert.Equal(2, dt.Rows.Count)
            Assert.Equal("O'Brien", dt.Rows(0)("fKey"))
            Assert.Equal(DBNull.Value, dt.Rows(0)("fValue"))

            db.CommandText = "select fValue from Parameter where fKey='Year'"
            Assert.Equal("2015", db.GetValue())
            db.CommandText = "select fValue from Parameter where fKey='none'"
            ' A query that finds no row gives DBNull, not Nothing.
            Assert.Equal(DBNull.Value, db.GetValue())

            db.CommandText = "update nothing set a=1"
            ' A failing statement's text names the missing table.
            Assert.Contains("nothing", db.Execute())
        Finally
            If System.IO.File.Exists(file) Then System.IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub MSAccess_FailsWithTheOleDbDriversOwnError()
        ' No file exists at this path, so opening it must fail.
        Dim db As DataProvider = ConnectService.Instance.CreateProvider(DbCate.MSAccess, Path.Combine(Path.GetTempPath(), "core_none.mdb"), "")
        db.CommandText = "select 1"
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Function() db.GetDataTable())
        ' The error must come from the OleDb driver, not from a missing object. Execute then
        ' returns that same message as text.
        Assert.IsNotType(Of NullReferenceException)(ex)
        Assert.Contains("System.Data.OleDb.", ex.StackTrace)
        Assert.Equal(ex.Message, db.Execute())
    End Sub

    <Fact>
    Public Sub Excel_ListsSheetsAndReturnsTheCellsAsTextRows()
        Dim xls As String = Path.Combine(Path.GetDirectoryName(GetType(DataProviderTests).Assembly.Location), "CoreTestData", "Balance.xlsx")
        ' Text after the path is appended to the connection string. HDR=NO turns the first sheet
        ' row into data, and IMEX=1 reads mixed columns as text.
        Dim db As DataProvider = ConnectService.Instance.CreateProvider(DbCate.Excel, xls, ";Extended Properties='Excel 8.0;HDR=NO;IMEX=1'")
        Assert.Contains("HDR=NO", db.ConnectStringModel.ConnectString)

        Dim sheets As DataTable = SQLOperator.GetTables(db, "")
        ' Sheet names end in $, come in this order, and are quoted when they contain a space.
        Assert.Equal(New String() {"余额表$", "'My Vouchers$'"}, sheets.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("TABLE_NAME"))).ToArray)

        ' The provider is rebuilt for the same workbook before a sheet is queried.
        db = ConnectService.CreateProviderFrom(db, ConnectService.UpdateCate.iTableChanged, xls)
        db.CommandText = "select * from [" & CStr(sheets.Rows(0)("TABLE_NAME")) & "]"
        Dim all As DataTable = db.GetDataTable()
        ' With HDR=NO the header line is row 0, so the 4 rows include it. Cells come back as text
        ' such as "12.5", and an empty cell is DBNull.
        Assert.Equal(4, all.Rows.Count)
        Assert.Equal("科目代码", all.Rows(0)(0))
        Assert.Equal("12.5", all.Rows(1)(2))
        Assert.Equal(DBNull.Value, all.Rows(3)(1))

        db.CommandText = "select top 2 * from [" & CStr(sheets.Rows(1)("TABLE_NAME")) & "]"
        Dim top As DataTable = db.GetDataTable()
        ' The second sheet holds only its header line, so top 2 yields 1 row; the first sheet
        ' yields 2.
        Assert.Equal(1, top.Rows.Count)
        Assert.Equal("凭证号", top.Rows(0)(0))
        db.CommandText = "select top 2 * from [余额表$]"
        Assert.Equal(2, db.GetDataTable().Rows.Count)
    End Sub

End Class

''' <summary>The configuration store that lists the plug-ins.</summary>
Public Class ConfigDataTests

    <Fact>
    Public Sub GetModelTable_ReturnsTheRowsTheFragmentSelects()
        Dim cfg As New Config.ConfigData
        ' Init loads the store; GetModelTable depends on it.
        cfg.Init()
        ' The fragment is appended to the store's own filter, so it begins with "and". The count
        ' 101 is tied to the shipped store's contents.
        Dim listed As List(Of Config.Model) = cfg.GetModelTable("and fCate in (select fCode from Category)")
        Assert.Equal(101, listed.Count)
        ' A single code selects one model, whose fObject names the class to create.
        Dim one As List(Of Config.Model) = cfg.GetModelTable(" and fCode='UFU8Acc'")
        Assert.Single(one)
        Assert.Equal("LibUF.UFU8Acc", one(0).fObject)
        Assert.Equal("UF", one(0).fCate)
        ' A fragment that matches nothing gives an empty list, not Nothing.
        Assert.Empty(cfg.GetModelTable(" and fCode='none'"))
    End Sub

    <Fact>
    Public Sub GetObject_GivesNothingForATypeItCannotCreate()
        ' Nothing comes back both for a missing class and for a missing assembly, rather than an
        ' exception.
        Assert.Null(Common.GetObject("LibUF.NoSuchClass"))
        Assert.Null(Common.GetObject("NoSuchAssembly.NoSuchClass"))
    End Sub

End Class
