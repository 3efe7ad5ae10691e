' Reads an accounting package's Access .GDB data files and turns their ledger, inventory,
' fixed-asset and payroll tables into SQL batches handed to CurrentTransfer.TranData, by
' overriding the hooks of LibFinCollect. Initial sets the database type, the file filter and the
' table checks. InstallResults and AutoGet find the install folder from the registry and the .gdb
' files in its data folder, storing the file list as one semicolon-joined string in
' ConnectParamter.DataBase. GetAccounts splits that string back into one FinRowItem per file, each
' with its own DataProvider in ItemConn, and GetYears and GetPeriods offer choices for the
' selected item. The Transfer methods then put CurrentRowItem's Year, BegPeriod and EndPeriod into
' their SQL. The inventory ones read an ExistIC flag that GetAccounts sets to False and
' TransferDefine refreshes.
Imports Core
Imports Core.Enums
Imports Std
Imports System.IO
Imports Extend
''' <summary>
''' Every method works through members inherited from LibFinCollect: CurrentMainConfig for settings
''' and checks, CurrentSearchResult for the located install, CurrentRowItem for the selected data
''' file with its Year, BegPeriod, EndPeriod, ExpPara and ItemConn, and CurrentTransfer to receive
''' the built SQL. The Transfer methods query CurrentRowItem.ItemConn directly, so they assume
''' CurrentRowItem is one of the items GetAccounts built.
''' </summary>
Public Class JSPAcc
    Inherits LibFinCollect
    '初始化
    Protected Overrides Sub Initial()
        '初始化参数
        CurrentMainConfig.DataBaseType = DataProvider.DbCate.Access
        ' Registers the file-dialog filter for *.GDB data files, the same extension AutoGet
        ' searches for in the install's data folder.
        CurrentMainConfig.ConnectParamter.SearchFilters.Add(New SearchFilter("金算盘数据文件 (*.GDB)", "*.GDB", False))
        '获得检查
        With Me.CurrentMainConfig.CheckService
            ' Each Checker pairs a numeric code with a name, and the four lists group these pairs
            ' into GL, IC, FA and Wage sets. The pairs are not unique by either field: Account
            ' appears under 104, 105, 110 and 106, and code 105 covers seven names. The names are
            ' the tables and columns that the matching Transfer queries below read, such as
            ' AccountDaily for the balances and Voucher, VoucherDetail and VoucherType for
            ' TransferVoucher.
            .GLChecker.Add(New Checker(104, "Account"))
            .GLChecker.Add(New Checker(105, "AccountDaily"))
            .GLChecker.Add(New Checker(105, "Account"))
            .GLChecker.Add(New Checker(105, "Department"))
            .GLChecker.Add(New Checker(105, "Employee"))
            .GLChecker.Add(New Checker(105, "Class1"))
            .GLChecker.Add(New Checker(105, "Class2"))
            .GLChecker.Add(New Checker(110, "AccountDaily"))
            .GLChecker.Add(New Checker(110, "Account"))

            .GLChecker.Add(New Checker(101, "AccountPeriod"))
            .GLChecker.Add(New Checker(108, "Customer"))
            .GLChecker.Add(New Checker(108, "Department"))
            .GLChecker.Add(New Checker(108, "Employee"))
            .GLChecker.Add(New Checker(108, "Class1"))
            .GLChecker.Add(New Checker(108, "Class2"))
            .GLChecker.Add(New Checker(109, "Customer"))
            .GLChecker.Add(New Checker(109, "Department"))
            .GLChecker.Add(New Checker(109, "Employee"))
            .GLChecker.Add(New Checker(109, "Class1"))
            .GLChecker.Add(New Checker(109, "Class2"))
            .GLChecker.Add(New Checker(106, "Voucher"))
            .GLChecker.Add(New Checker(106, "VoucherDetail"))
            .GLChecker.Add(New Checker(106, "VoucherType"))
            .GLChecker.Add(New Checker(106, "Account"))
            .GLChecker.Add(New Checker(106, "Customer"))
            .GLChecker.Add(New Checker(106, "Department"))
            .GLChecker.Add(New Checker(106, "Employee"))
            .GLChecker.Add(New Checker(106, "Class1"))
            .GLChecker.Add(New Checker(106, "Class2"))

            ' The IC names match the inventory queries. ItemDaily2 feeds TransferICBal.
            ' ItemActivity, ItemActivityDetail, ReceiptType and ActivityType feed the document,
            ' purchase and sale queries. Tax, ItemUnit and Currencys are the lookups that the
            ' purchase and sale queries left-join.
            .ICChecker.Add(New Checker(206, "AccountPeriod"))
            .ICChecker.Add(New Checker(206, "ItemDaily2"))
            .ICChecker.Add(New Checker(204, "Department"))
            .ICChecker.Add(New Checker(204, "Employee"))
            .ICChecker.Add(New Checker(204, "Class1"))
            .ICChecker.Add(New Checker(204, "Class2"))
            .ICChecker.Add(New Checker(209, "ItemActivity"))
            .ICChecker.Add(New Checker(209, "ItemActivityDetail"))
            .ICChecker.Add(New Checker(209, "ActivityType"))
            .ICChecker.Add(New Checker(209, "ReceiptType"))
            .ICChecker.Add(New Checker(209, "Item"))
            .ICChecker.Add(New Checker(209, "Customer"))
            .ICChecker.Add(New Checker(209, "Operator"))
            .ICChecker.Add(New Checker(209, "Tax"))
            .ICChecker.Add(New Checker(209, "ItemUnit"))
            .ICChecker.Add(New Checker(209, "Currencys"))

            ' blnIsDetail is a column, not a table. It is the flag TransferICCate filters ItemType
            ' on and TransferBalance filters Account on.
            .ICChecker.Add(New Checker(201, "blnIsDetail"))
            .ICChecker.Add(New Checker(203, "Item"))
            .ICChecker.Add(New Checker(203, "ItemType"))
            .ICChecker.Add(New Checker(203, "ItemNature"))
            .ICChecker.Add(New Checker(203, "ItemUnit"))
            .ICChecker.Add(New Checker(207, "ItemActivity"))
            .ICChecker.Add(New Checker(207, "ItemActivityDetail"))
            .ICChecker.Add(New Checker(207, "ReceiptType"))

            .ICChecker.Add(New Checker(207, "Operator"))
            .ICChecker.Add(New Checker(207, "Item"))
            .ICChecker.Add(New Checker(207, "Customer"))
            .ICChecker.Add(New Checker(207, "Position"))
            .ICChecker.Add(New Checker(210, "ItemActivity"))
            .ICChecker.Add(New Checker(210, "ItemActivityDetail"))
            .ICChecker.Add(New Checker(210, "ActivityType"))
            .ICChecker.Add(New Checker(210, "ReceiptType"))

            .ICChecker.Add(New Checker(210, "Item"))
            .ICChecker.Add(New Checker(210, "Customer"))
            .ICChecker.Add(New Checker(210, "Operator"))
            .ICChecker.Add(New Checker(210, "Tax"))
            .ICChecker.Add(New Checker(210, "ItemUnit"))
            .ICChecker.Add(New Checker(210, "Currencys"))
            .ICChecker.Add(New Checker(205, "Position"))
            .ICChecker.Add(New Checker(202, "ItemNature"))

            ' TransferFA_Card, TransferFA_Cate and TransferFA_Depreciation read FIXEDCARD,
            ' FIXEDTYPE, FIXEDALTER and FixedBalance. AccountPeriod is listed with them because
            ' the depreciation query takes each period's end date from it.
            .FAChecker.Add(New Checker(404, "FIXEDCARD"))
            .FAChecker.Add(New Checker(404, "FIXEDTYPE"))
            .FAChecker.Add(New Checker(404, "FIXEDALTER"))
            .FAChecker.Add(New Checker(401, "FIXEDTYPE"))
            .FAChecker.Add(New Checker(406, "FixedBalance"))
            .FAChecker.Add(New Checker(406, "FIXEDCARD"))
            .FAChecker.Add(New Checker(406, "AccountPeriod"))

            ' The wage entries list every table TransferWage joins. They also include ViewField,
            ' which TransferWage reads first to decide which Salary columns to export.
            .WageChecker.Add(New Checker(301, "ViewField"))
            .WageChecker.Add(New Checker(301, "Salary"))
            .WageChecker.Add(New Checker(301, "SalaryList"))
            .WageChecker.Add(New Checker(301, "SalaryField"))
            .WageChecker.Add(New Checker(301, "Employee"))
            .WageChecker.Add(New Checker(301, "EmployeeType"))
        End With
    End Sub
    ''' <summary>
    ''' Fills ConnectParamter.DataBase from the install folder found by the search step and reports
    ''' whether any data file was found. Each early return leaves the result False: no install path,
    ''' no data subfolder, or no .gdb file in it.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean
        Dim bResult As Boolean = False
        If CurrentSearchResult.Parameter = "" Then Return bResult
        ' Data files are looked for in a subfolder named data under the install path, so an
        ' install at <dir> is searched in <dir>\data.
        Dim sDir As String = System.IO.Path.Combine(CurrentSearchResult.Parameter, "data")
        If System.IO.Directory.Exists(sDir) = False Then Return bResult
        Dim objFiles As ArrayList = FileOperator.FindFiles(sDir, "*.gdb")
        If objFiles Is Nothing OrElse objFiles.Count = 0 Then Return bResult
        ' The list is stored as one string joined with ';', so two files a and b become 'a;b'.
        ' GetAccounts splits on the same separator, so the separator must not occur inside a file
        ' path.
        CurrentMainConfig.ConnectParamter.DataBase = String.Join(";", CType(objFiles.ToArray(GetType(String)), String()))
        bResult = True
        Return bResult
    End Function
    '获得安装结果列表
    Protected Overrides Function InstallResults() As List(Of SearchParameter)
        Dim objResults As List(Of SearchParameter) = Nothing
        Dim objInstallResults As New List(Of SearchParameter)
        Dim sUserName As String = "", sPath As String = "", sStdPath As String = "", sVersion As String = ""
        ' All four values come from one key under HKEY_LOCAL_MACHINE. NAME is the display label,
        ' VERSION an optional label suffix, PATH the folder passed as the SearchParameter's second
        ' argument, and DATABASE the storage kind.
        sStdPath = RegistryHelper.GetValue(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\gasoft\STD", "NAME")
        sVersion = RegistryHelper.GetValue(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\gasoft\STD", "VERSION")
        sPath = RegistryHelper.GetValue(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\gasoft\STD", "PATH")
        sUserName = RegistryHelper.GetValue(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\gasoft\STD", "DATABASE")
        ' At most one result is produced. An install is listed only when NAME is non-empty and
        ' DATABASE equals 'ACCESS'; otherwise the returned list is empty, never Nothing.
        If sStdPath <> "" Then
            If sUserName = "ACCESS" Then
                ' The label gets ' V' plus the version only when VERSION is non-empty. NAME 'X'
                ' with VERSION '9' gives 'X V9', and an empty VERSION gives just 'X'.
                objInstallResults.Add(New SearchParameter(sStdPath & IIf(sVersion = "", "", " V" & sVersion), sPath))
            End If
        End If
        objResults = objInstallResults
        Return objResults
    End Function

    ''' <summary>
    ''' Tests whether a data file can be opened for reading by opening it and closing it at once.
    ''' The result turns False only when File.OpenRead or Close throws. An empty path, or one
    ''' File.Exists does not find, takes the early Exit Try with the result still True, so
    ''' GetAccounts keeps such entries.
    ''' </summary>
    Private Function CheckFile(ByVal sFile As String) As Boolean
        Dim bResult As Boolean = True
        Dim objStream As FileStream = Nothing
        Try
            If sFile = "" OrElse File.Exists(sFile) = False Then Exit Try
            objStream = File.OpenRead(sFile)
            objStream.Close()
        Catch ex As Exception
            bResult = False
        Finally
            ' FileStream allows Close and Dispose after an earlier Close, so this block releases
            ' the handle on every path, including one where the first Close threw.
            If objStream IsNot Nothing Then
                objStream.Close()
                objStream.Dispose()
                objStream = Nothing
            End If
        End Try
        Return bResult
    End Function
    '获得核算单位资料
    Protected Overrides Function GetAccounts() As List(Of FinRowItem)
        Dim objResults As List(Of FinRowItem) = Nothing
        Dim objList As New List(Of FinRowItem)
        Dim objRowItem As FinRowItem
        ' Returns Nothing, not an empty list, when no data files were recorded, so callers have to
        ' handle a null result.
        If Common.CheckEmpty(CurrentMainConfig.ConnectParamter.DataBase) Then Return objResults
        Dim sFileNames() As String = Split(CurrentMainConfig.ConnectParamter.DataBase, ";")
        Dim db As DataProvider
        Dim sCode As String = ""
        ' One FinRowItem is built per listed file, in list order. The index i also supplies the
        ' item code, so a file that CheckFile rejects leaves a gap: if the second of three files
        ' fails, the codes are 000 and 002.
        For i As Integer = 0 To sFileNames.Length - 1
            If CheckFile(sFileNames(i)) = False Then Continue For
            ' Each item gets its own DataProvider over its file, kept in ItemConn. Every later
            ' query for that item runs on this provider, including the Business and AccountPeriod
            ' reads just below.
            db = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.Access, sFileNames(i))
            objRowItem = New FinRowItem
            ' The index is zero-padded to at least three digits: i = 7 gives '007', and from i =
            ' 1000 on the code has four digits.
            objRowItem.Code = String.Format("{0:000}", i)
            ' The item name is the file name without its extension. The company name is the
            ' strUserName column of Business, read through OnGetGasOption.
            objRowItem.Name = Common.FormatValue(FileOperator.GetFileNameWOExt(sFileNames(i)), iDataFormat.String, Nothing, -1)
            objRowItem.CompanyName = Common.FormatValue(OnGetGasOption(db, "strUserName"), iDataFormat.String, Nothing, -1)
            objRowItem.ItemConn = db
            ' ExistIC starts False here, and TransferDefine later replaces it with the result of
            ' OnExistIC. Every inventory Transfer method reads this key, so the entry has to exist
            ' before they run.
            objRowItem.ExpPara.Add("ExistIC", False)
            ' The four AcctInfo properties are passed ByRef. VB copies each property value in and
            ' writes the assigned value back through its setter after the call returns, which is
            ' how the helper fills them.
            OnGetKingDeeOption(db, objRowItem.AcctInfo_UseYear, objRowItem.AcctInfo_UseMonth, objRowItem.AcctInfo_CurrentYear, objRowItem.AcctInfo_CurrentMonth)
            objList.Add(objRowItem)
        Next
        objResults = objList
        Return objResults
    End Function


    '获取金蝶账套信息
    Private Sub OnGetKingDeeOption(ByVal db As DataProvider, ByRef FStartYear As Integer, ByRef FStartPeriod As Integer, ByRef FCurrYear As Integer, ByRef FCurrPeriod As Integer)
        ' All four outputs are reset to 0 first. An empty Business/AccountPeriod result then
        ' leaves the start fields at 0, and a file with no open period leaves the current fields
        ' at 0.
        FStartYear = 0
        FStartPeriod = 0
        FCurrYear = 0
        FCurrPeriod = 0
        ' The start values come from the Business row's strStartDate and the AccountPeriod row
        ' with the same start date. Because this is a left join, a start date that matches no
        ' period still yields a row, with a null bytPeriod. Only the first returned row is used.
        db.CommandText = "select b.strStartDate ,a.bytPeriod  from  (Business b left join  AccountPeriod a on   b.strStartDate=a.strStartDate)"
        Dim objTmp As DataTable = db.GetDataTable
        If Not Common.CheckEmpty(objTmp) Then
            ' Only the year of the start date is kept. The start month comes from the matching
            ' period number, not from the date.
            FStartYear = Common.FormatValue(CDate(objTmp.Rows(0).Item("strStartDate")).Date.Year.ToString, iDataFormat.Number, Nothing, -1)
            FStartPeriod = Common.FormatValue(objTmp.Rows(0).Item("bytPeriod"), iDataFormat.Number, Nothing, -1)
        End If

        ' The current period is the lowest-numbered period whose lngCloseID is 0. If periods 1 to
        ' 3 have a non-zero lngCloseID and period 4 has 0, FCurrPeriod becomes 4 and FCurrYear
        ' becomes the year of period 4's start date.
        db.CommandText = "Select top 1 strStartDate,bytPeriod from AccountPeriod where lngCloseID=0 Order by bytPeriod"
        Dim DataA As DataTable = db.GetDataTable
        If Common.CheckEmpty(DataA) Then Exit Sub
        FCurrYear = Common.FormatValue(CDate(DataA.Rows(0).Item("strStartDate")).Date.Year.ToString, iDataFormat.Number, Nothing, -1)
        FCurrPeriod = Common.FormatValue(DataA.Rows(0).Item("bytPeriod"), iDataFormat.Number, Nothing, -1)

    End Sub
    ''' <summary>
    ''' Re-reads the company name through the selected item's own provider, using the same Business
    ''' column that GetAccounts used for CompanyName.
    ''' </summary>
    Protected Overrides Function GetCompanyName() As String
        Return Common.FormatValue(OnGetGasOption(CurrentRowItem.ItemConn, "strUserName"), iDataFormat.String, Nothing, -1)
    End Function
    ''' <summary>
    ''' Builds 'Select &lt;sKey&gt; from Business' by string concatenation, so sKey has to be a
    ''' plain column name. The result is whatever GetValue returns for that statement, typed as
    ''' Object, and callers here pass it through Common.FormatValue.
    ''' </summary>
    Private Function OnGetGasOption(ByVal db As DataProvider, ByVal sKey As String) As Object
        db.CommandText = "Select " & sKey & " from Business"
        Return db.GetValue
    End Function
    '获得账套年度
    Protected Overrides Function GetYears() As List(Of Integer)
        Dim objResults As List(Of Integer) = Nothing
        Dim objList As New List(Of Integer)
        Dim iStartYear As Integer, iEndYear As Integer
        Dim sSQL As String
        Dim objTemp As New DataTable
        ' The list holds every year from the smallest to the largest intYear, inclusive, even when
        ' a year in between has no AccountYear row. A minimum of N and a maximum of N+2 give N,
        ' N+1 and N+2.
        sSQL = "select min(intYear),max(intYear) from AccountYear"

        CurrentRowItem.ItemConn.CommandText = sSQL
        objTemp = CurrentRowItem.ItemConn.GetDataTable
        ' Returns Nothing rather than an empty list when the query result is empty.
        If Common.CheckEmpty(objTemp) Then Return objResults
        iStartYear = Common.FormatValue(objTemp.Rows(0).Item(0), iDataFormat.Number, Nothing, -1)
        iEndYear = Common.FormatValue(objTemp.Rows(0).Item(1), iDataFormat.Number, Nothing, -1)
        For i As Integer = iStartYear To iEndYear
            objList.Add(i)
        Next
        objResults = objList
        Return objResults
    End Function
    '获得账套期间
    Protected Overrides Function GetPeriods() As List(Of Integer)
        Dim objResults As List(Of Integer) = Nothing
        Dim objList As New List(Of Integer)
        Dim sSQL As String, objTmp As Object
        sSQL = "select p.bytPeriod"
        sSQL &= vbCrLf & ",p.strStartDate"
        sSQL &= vbCrLf & ",p.strEndDate"
        sSQL &= vbCrLf & " From AccountPeriod as p, Business as b"
        ' Keeps the selected year's periods that start on or after the business start date, plus
        ' the period that spans it (ends on or after it and starts on or before it). If the
        ' business starts inside period 4, periods 4 to 12 are returned; for a year wholly after
        ' the start, all of its periods are returned.
        sSQL &= vbCrLf & " where (p.strStartDate >= b.StrStartDate"
        sSQL &= vbCrLf & " or (p.strEndDate >= b.StrStartDate and p.strStartDate <= b.StrStartDate ))"
        sSQL &= vbCrLf & " and p.intYear=" & CurrentRowItem.Year
        CurrentRowItem.ItemConn.CommandText = sSQL
        objTmp = CurrentRowItem.ItemConn.GetDataTable
        ' When no period qualifies, for example when the year lies wholly before the start date or
        ' has no AccountPeriod rows, the list falls back to the fixed range 1 to 12 instead of
        ' being empty.
        If Common.CheckEmpty(objTmp) Then
            For i As Integer = 1 To 12
                objList.Add(i)
            Next
        Else
            For i As Integer = 0 To objTmp.Rows.Count - 1
                ' Only bytPeriod, the first column, goes into the list. The query has no ORDER BY,
                ' so the list follows the database's row order.
                objList.Add(objTmp.Rows(i).Item(0))
            Next
        End If
        objResults = objList
        Return objResults
    End Function

    '定义转换处理
    Protected Overrides Function TransferDefine() As Boolean
        ' ExistIC is refreshed before the definition data is sent. TransferICCate through
        ' TransferIC_Sale build SQL only when this flag is True.
        CurrentRowItem.ExpPara.Item("ExistIC") = OnExistIC()
        Return CurrentTransfer.TranData(GetDefineData)
    End Function
    ''' <summary>
    ''' Checks for at least one inventory document by asking for the top lngActivityID in
    ''' ItemActivity. The flag is True exactly when ItemConn.Execute returns an empty string for
    ''' that command; what that string holds is decided by DataProvider.
    ''' </summary>
    Private Function OnExistIC() As Boolean
        Dim bResult As Boolean = False
        CurrentRowItem.ItemConn.CommandText = "Select top 1 lngActivityID from ItemActivity"
        bResult = CurrentRowItem.ItemConn.Execute = ""
        Return bResult
    End Function
    Protected Overrides Function TransferPeriod() As Boolean
        Dim bResult As Boolean = False
        Dim sSQL As String = ""
        ' Each selected expression is followed by AppendColName with the target field it fills,
        ' here IntPeriod, StartPeriod and EndPeriod. Every Transfer query in this class follows
        ' this pattern. Only the selected year's periods are taken, in period order.
        sSQL = "Select bytPeriod" & AppendColName("IntPeriod")
        sSQL &= vbCrLf & ",strStartDate" & AppendColName("StartPeriod")
        sSQL &= vbCrLf & ",strEndDate" & AppendColName("EndPeriod")
        sSQL &= vbCrLf & " from AccountPeriod"
        sSQL &= vbCrLf & " where intYear = " & CurrentRowItem.Year
        sSQL &= vbCrLf & " order by bytPeriod"

        bResult = CurrentTransfer.TranData(sSQL)
        Return bResult
    End Function
    Protected Overrides Function TransferProject() As Boolean
        Dim sSQL As String = ""
        ' Flattens five auxiliary tables into one project list and tags each row with a type code:
        ' C for Customer, D for Department, E for Employee, X1 for Class1, X2 for Class2. Every
        ' project is written as a top-level detail entry with an empty parent and level 1, so no
        ' hierarchy is carried over.
        sSQL = "select 'C'" & AppendColName("ProjTypeCode")
        sSQL &= vbCrLf & ",strCustomerCode" & AppendColName("ProjCode")
        sSQL &= vbCrLf & ",strCustomerName" & AppendColName("ProjName")
        sSQL &= vbCrLf & ",''" & AppendColName("ProjParentCode")
        sSQL &= vbCrLf & ",1" & AppendColName("ProjLevel")
        sSQL &= vbCrLf & ",1" & AppendColName("ProjIsDetail")
        sSQL &= vbCrLf & " from Customer"

        ' Only the first SELECT carries AppendColName aliases. In a UNION ALL the column names
        ' come from the first SELECT, so the later branches only need the same column order and
        ' count.
        sSQL &= vbCrLf & vbCrLf & " Union All " & vbCrLf

        sSQL &= vbCrLf & " select 'D'"
        sSQL &= vbCrLf & ",strDepartmentCode"
        sSQL &= vbCrLf & ",strFullName"
        sSQL &= vbCrLf & ",''"
        sSQL &= vbCrLf & ",1"
        sSQL &= vbCrLf & ",1"
        sSQL &= vbCrLf & " from Department"

        sSQL &= vbCrLf & vbCrLf & " Union All " & vbCrLf

        sSQL &= vbCrLf & " select 'E'"
        sSQL &= vbCrLf & ",strEmployeeCode"
        sSQL &= vbCrLf & ",strEmployeeName"
        sSQL &= vbCrLf & ",''"
        sSQL &= vbCrLf & ",1"
        sSQL &= vbCrLf & ",1"
        sSQL &= vbCrLf & " from Employee"

        sSQL &= vbCrLf & vbCrLf & " Union All " & vbCrLf

        sSQL &= vbCrLf & " select 'X1'"
        sSQL &= vbCrLf & ",strClassCode"
        sSQL &= vbCrLf & ",strFullName"
        sSQL &= vbCrLf & ",''"
        sSQL &= vbCrLf & ",1"
        sSQL &= vbCrLf & ",1"
        sSQL &= vbCrLf & " from Class1"

        sSQL &= vbCrLf & vbCrLf & " Union All " & vbCrLf

        sSQL &= vbCrLf & " select 'X2'"
        sSQL &= vbCrLf & ",strClassCode"
        sSQL &= vbCrLf & ",strFullName"
        sSQL &= vbCrLf & ",''"
        sSQL &= vbCrLf & ",1"
        sSQL &= vbCrLf & ",1"
        sSQL &= vbCrLf & " from Class2"

        ' ORDER BY 1,2 applies to the whole union and sorts by type code, then project code.
        sSQL &= vbCrLf & " order by 1,2"

        Return CurrentTransfer.TranData(sSQL)
    End Function
    Protected Overrides Function TransferProjectType() As Boolean
        Dim sSQL As String = ""
        ' Emits one row per project type, and only for types whose table has rows. SELECT DISTINCT
        ' of constants returns one row from a non-empty table and none from an empty one. For
        ' example, with no Class2 rows type X2 is left out, which keeps the type list in step with
        ' what TransferProject outputs.
        sSQL = "SELECT distinct 'C'" & AppendColName("ProjTypeCode")
        sSQL &= vbCrLf & ",'往来核算'" & AppendColName("ProjTypeName")
        sSQL &= vbCrLf & " from Customer"

        sSQL &= vbCrLf & vbCrLf & " Union All" & vbCrLf

        sSQL &= vbCrLf & " SELECT distinct 'D'"
        sSQL &= vbCrLf & ",'部门核算'"
        sSQL &= vbCrLf & " from Department"
        sSQL &= vbCrLf & vbCrLf & " Union All " & vbCrLf

        sSQL &= vbCrLf & " SELECT distinct 'E'"
        sSQL &= vbCrLf & ",'人员核算'"
        sSQL &= vbCrLf & " from Employee"

        sSQL &= vbCrLf & vbCrLf & " Union All " & vbCrLf

        sSQL &= vbCrLf & " SELECT distinct 'X1'"
        sSQL &= vbCrLf & ",'核算项目1'"
        sSQL &= vbCrLf & " from Class1"

        sSQL &= vbCrLf & vbCrLf & " Union All " & vbCrLf

        sSQL &= vbCrLf & " SELECT distinct 'X2'"
        sSQL &= vbCrLf & ",'核算项目2'"
        sSQL &= vbCrLf & " from Class2"
        sSQL &= vbCrLf & " order by 1"

        Return CurrentTransfer.TranData(sSQL)
    End Function
    Protected Overrides Function TransferAccount() As Boolean
        Dim sSQL As String = ""
        sSQL = "SELECT a.strAccountCode" & AppendColName("AcctCode")
        sSQL &= vbCrLf & ",a.strAccountName" & AppendColName("AcctName")
        sSQL &= vbCrLf & ",a.lngAccountTypeID" & AppendColName("AcctCate")
        sSQL &= vbCrLf & ",a.intDirection" & AppendColName("AcctDC")
        ' The five boolean flags become 1 or 0 and are added, giving the account's count of
        ' auxiliary dimensions. An account flagged for customer and department yields 2, with
        ' AcctProjTypeCode1 'C', AcctProjTypeCode2 'D' and the other three NULL. Each type keeps a
        ' fixed slot, so slot 3 always holds the employee type and slots are never compacted.
        sSQL &= vbCrLf & ",iif(a.blnIsCustomer,1,0)"
        sSQL &= vbCrLf & "+iif(a.blnIsDepartment,1,0)"
        sSQL &= vbCrLf & "+iif(a.blnIsEmployee,1,0)"
        sSQL &= vbCrLf & "+iif(a.blnIsClass1,1,0)"
        sSQL &= vbCrLf & "+iif(a.blnIsClass2,1,0)" & AppendColName("AcctProjCount")
        sSQL &= vbCrLf & ",iif(a.blnIsCustomer,'C',NULL)" & AppendColName("AcctProjTypeCode1")
        sSQL &= vbCrLf & ",iif(a.blnIsDepartment,'D',NULL)" & AppendColName("AcctProjTypeCode2")
        sSQL &= vbCrLf & ",iif(a.blnIsEmployee,'E',NULL)" & AppendColName("AcctProjTypeCode3")
        sSQL &= vbCrLf & ",iif(a.blnIsClass1,'X1',NULL)" & AppendColName("AcctProjTypeCode4")
        sSQL &= vbCrLf & ",iif(a.blnIsClass2,'X2',NULL)" & AppendColName("AcctProjTypeCode5")
        sSQL &= vbCrLf & ",a.blnIsQuantity" & AppendColName("FX_SFSLHS")
        sSQL &= vbCrLf & ",a.strQuantityUnit" & AppendColName("FX_SLHSUnit")
        sSQL &= vbCrLf & ",a.blnIsCalcExchange" & AppendColName("FX_SFQMTH")
        sSQL &= vbCrLf & ",cur.strCurrencyCode" & AppendColName("FX_WBBZ")
        sSQL &= vbCrLf & " FROM (Account a"
        ' Only currency rows with lngCurrencyID above 1 are joined, so an account without such a
        ' row gets a NULL currency code. Because the filter sits in the left join's ON clause, no
        ' account is dropped. An account linked to two such currencies appears twice, once per
        ' currency.
        sSQL &= vbCrLf & " Left  Join AccountCurrency ac on (a.lngAccountID=ac.lngAccountID and ac.lngCurrencyID >1))"
        sSQL &= vbCrLf & " Left  Join Currencys cur on ac.lngCurrencyID=cur.lngCurrencyID"
        sSQL &= vbCrLf & " Order By strAccountCode"
        Return CurrentTransfer.TranData(sSQL)
    End Function
    Protected Overrides Function TransferBalance() As Boolean
        Dim sSQL As String = ""

        ' sStartTime is the day before Business.strStartDate, as returned by getstarttime. Only
        ' the second branch uses it, to pick the AccountDaily rows dated that day.
        sSQL = "select  strStartDate from  Business"
        Dim sStartTime As String = getstarttime(sSQL)
        ' Two variants of the same opening-balance query. When the transfer year is later than the
        ' start year, or the books started in period 1, the cumulative FX_LJ columns are a
        ' constant 0. Otherwise they are summed from rows dated sStartTime. The joins, filters and
        ' remaining columns are the same in both branches.
        If CurrentRowItem.AcctInfo_UseYear < CurrentRowItem.Year OrElse CurrentRowItem.AcctInfo_UseMonth = 1 Then
            sSQL = ""
            sSQL = "select p.strAccountCode" & AppendColName("AcctCode")
            ' Writes five NULL project columns so the account-level rows line up, after the UNION
            ' ALL, with the five project code columns of the detail branch.
            For i As Integer = 1 To 5
                sSQL &= vbCrLf & ",NULL"
                Select Case i - 1
                    Case 0 : sSQL &= AppendColName("ProjCode1")
                    Case 1 : sSQL &= AppendColName("ProjCode2")
                    Case 2 : sSQL &= AppendColName("ProjCode3")
                    Case 3 : sSQL &= AppendColName("ProjCode4")
                    Case 4 : sSQL &= AppendColName("ProjCode5")
                    Case 5 : sSQL &= AppendColName("ProjCode6")
                End Select
            Next
            ' The opening balance is net debit minus credit, scaled by the grouped account's
            ' intDirection: debits 100 and credits 30 with intDirection -1 give -70. Quantity
            ' follows the same rule. Foreign amounts count only rows whose lngCurrencyID is not 1,
            ' so rows in currency 1 add 0.
            sSQL &= vbCrLf & ",Sum(b.dblPostedDebit - b.dblPostedCredit) * p.intDirection " & AppendColName("BegBal")
            sSQL &= vbCrLf & ",Sum(b.dblQuantityPostedDebit - b.dblQuantityPostedCredit) * p.intDirection " & AppendColName("BegQty")
            sSQL &= vbCrLf & ",cur.strCurrencyCode" & AppendColName("FX_CurNO")
            sSQL &= vbCrLf & ",cur.strCurrencyName" & AppendColName("FX_CurName")
            sSQL &= vbCrLf & ",Sum(iif(b.lngCurrencyID= 1,0, (b.dblCurrencyPostedDebit - b.dblCurrencyPostedCredit) * p.intDirection))" & AppendColName("FX_BAmount_s")
            sSQL &= vbCrLf & ",0" & AppendColName("FX_LJ_JF")
            sSQL &= vbCrLf & ",0" & AppendColName("FX_LJ_DF")
            sSQL &= vbCrLf & ",0" & AppendColName("FX_LJ_JF_WB")
            sSQL &= vbCrLf & ",0" & AppendColName("FX_LJ_DF_WB")
            sSQL &= vbCrLf & ",0" & AppendColName("FX_LJ_JF_SL")
            sSQL &= vbCrLf & ",0" & AppendColName("FX_LJ_DF_SL")
            sSQL &= vbCrLf & " FROM ((AccountDaily b"
            sSQL &= vbCrLf & " Inner Join Account a on b.lngAccountID = a.lngAccountID)"
            ' This self-join rolls each posting up to every ancestor account as well as its own.
            ' An AccountDaily row on 1001-01-02 matches p as 1001, 1001-01 and 1001-01-02, since
            ' each is equal to the code or a hyphen-terminated prefix of it. Grouping by p then
            ' gives a balance at every level of the account tree.
            sSQL &= vbCrLf & " Inner Join Account p on (a.strAccountCode Like p.strAccountCode + '-%' or a.strAccountCode = p.strAccountCode))"
            sSQL &= vbCrLf & " Left  Join Currencys cur on b.lngCurrencyID=cur.lngCurrencyID"
            ' Only postings dated before the start of BegPeriod in the selected year count. If
            ' that year and period have no AccountPeriod row, the subquery yields NULL, no posting
            ' qualifies, and this half returns nothing.
            sSQL &= vbCrLf & " Where b.strDate <(select strStartDate from AccountPeriod where intYear= " & CurrentRowItem.Year.ToString & " and bytPeriod = " & CurrentRowItem.BegPeriod.ToString & " )"
            sSQL &= vbCrLf & " Group By p.strAccountCode,p.intDirection,cur.strCurrencyCode,cur.strCurrencyName "
            sSQL &= vbCrLf & vbCrLf & " Union All" & vbCrLf

            ' The second half adds detail-level rows split by auxiliary dimension, only for detail
            ' accounts that use at least one dimension. Each project column holds the matched
            ' code. It holds the placeholder '无' when the account uses that dimension but the
            ' posting's ID finds no record, and NULL when the account does not use the dimension.
            sSQL &= vbCrLf & " select a.strAccountCode"
            sSQL &= vbCrLf & ",iif(a.blnIsCustomer,iif(Isnull(c.strCustomerCode),'无',c.strCustomerCode),NULL)"
            sSQL &= vbCrLf & ",iif(a.blnIsDepartment,iif(Isnull(d.strDepartmentCode),'无',d.strDepartmentCode),NULL)"
            sSQL &= vbCrLf & ",iif(a.blnIsEmployee,iif(Isnull(e.strEmployeeCode),'无',e.strEmployeeCode),NULL)"
            sSQL &= vbCrLf & ",iif(a.blnIsClass1,iif(Isnull(x1.strClassCode),'无',x1.strClassCode),NULL)"
            sSQL &= vbCrLf & ",iif(a.blnIsClass2,iif(Isnull(x2.strClassCode),'无',x2.strClassCode),NULL)"
            ' Here the direction multiplies inside the sum and comes from the posting's own
            ' account, since this branch has no parent join. For the same account this gives the
            ' same sign rule as the first half.
            sSQL &= vbCrLf & ",Sum(a.intDirection * (b.dblPostedDebit - b.dblPostedCredit))"
            sSQL &= vbCrLf & ",Sum(a.intDirection * (b.dblQuantityPostedDebit - b.dblQuantityPostedCredit))"
            sSQL &= vbCrLf & ",cur.strCurrencyCode" & AppendColName("FX_CurNO")
            sSQL &= vbCrLf & ",cur.strCurrencyName" & AppendColName("FX_CurName")
            sSQL &= vbCrLf & ",Sum(iif(b.lngCurrencyID= 1,0, (b.dblCurrencyPostedDebit - b.dblCurrencyPostedCredit) * a.intDirection))" & AppendColName("FX_BAmount_s")
            sSQL &= vbCrLf & ",0" & AppendColName("FX_LJ_JF")
            sSQL &= vbCrLf & ",0" & AppendColName("FX_LJ_DF")
            sSQL &= vbCrLf & ",0" & AppendColName("FX_LJ_JF_WB")
            sSQL &= vbCrLf & ",0" & AppendColName("FX_LJ_DF_WB")
            sSQL &= vbCrLf & ",0" & AppendColName("FX_LJ_JF_SL")
            sSQL &= vbCrLf & ",0" & AppendColName("FX_LJ_DF_SL")
            sSQL &= vbCrLf & " FROM ((((((AccountDaily b"
            sSQL &= vbCrLf & " Inner Join Account a on b.lngAccountID=a.lngAccountID)"
            sSQL &= vbCrLf & " Left  Join Customer c on b.lngCustomerID=c.lngCustomerID)"
            sSQL &= vbCrLf & " Left  Join Department d on b.lngDepartmentID = d.lngDepartmentID)"
            sSQL &= vbCrLf & " Left  Join Employee e on b.lngEmployeeID = e.lngEmployeeID)"
            sSQL &= vbCrLf & " Left  Join Class1 x1 on b.lngClassID1 = x1.lngClassID)"
            sSQL &= vbCrLf & " Left  Join Class2 x2 on b.lngClassID2 = x2.lngClassID)"
            sSQL &= vbCrLf & " Left  Join Currencys cur on b.lngCurrencyID=cur.lngCurrencyID"
            sSQL &= vbCrLf & " Where b.strDate < (select strStartDate from AccountPeriod where intYear= " & CurrentRowItem.Year.ToString & " and bytPeriod = " & CurrentRowItem.BegPeriod.ToString & " )"
            sSQL &= vbCrLf & " and a.blnIsDetail "
            sSQL &= vbCrLf & " and (a.blnIsCustomer"
            sSQL &= vbCrLf & " or a.blnIsDepartment"
            sSQL &= vbCrLf & " or a.blnIsEmployee"
            sSQL &= vbCrLf & " or a.blnIsClass1"
            sSQL &= vbCrLf & " or a.blnIsClass2)"
            ' The GROUP BY repeats the five project expressions exactly, so each output row stands
            ' for one account, direction, currency and combination of project codes.
            sSQL &= vbCrLf & " group by a.strAccountCode"
            sSQL &= vbCrLf & ",iif(a.blnIsCustomer,iif(Isnull(c.strCustomerCode),'无',c.strCustomerCode),NULL)"
            sSQL &= vbCrLf & ",iif(a.blnIsDepartment,iif(Isnull(d.strDepartmentCode),'无',d.strDepartmentCode),NULL)"
            sSQL &= vbCrLf & ",iif(a.blnIsEmployee,iif(Isnull(e.strEmployeeCode),'无',e.strEmployeeCode),NULL)"
            sSQL &= vbCrLf & ",iif(a.blnIsClass1,iif(Isnull(x1.strClassCode),'无',x1.strClassCode),NULL)"
            sSQL &= vbCrLf & ",iif(a.blnIsClass2,iif(Isnull(x2.strClassCode),'无',x2.strClassCode),NULL)"
            sSQL &= vbCrLf & ",a.intDirection,cur.strCurrencyCode,cur.strCurrencyName "
            sSQL &= vbCrLf & " ORDER BY 1"


            ' Appends ',2' through ',6' after 'ORDER BY 1', so the union is sorted by account code
            ' and then the five project code columns. Access sorts NULL first in ascending order,
            ' so an account's own level row comes ahead of its dimension rows.
            For i As Integer = 1 To 5
                sSQL &= vbCrLf & "," & i + 1
            Next

            Return CurrentTransfer.TranData(sSQL)
        Else
            sSQL = ""
            sSQL = "select p.strAccountCode" & AppendColName("AcctCode")
            For i As Integer = 1 To 5
                sSQL &= vbCrLf & ",NULL"
                Select Case i - 1
                    Case 0 : sSQL &= AppendColName("ProjCode1")
                    Case 1 : sSQL &= AppendColName("ProjCode2")
                    Case 2 : sSQL &= AppendColName("ProjCode3")
                    Case 3 : sSQL &= AppendColName("ProjCode4")
                    Case 4 : sSQL &= AppendColName("ProjCode5")
                    Case 5 : sSQL &= AppendColName("ProjCode6")
                End Select
            Next
            sSQL &= vbCrLf & ",Sum(b.dblPostedDebit - b.dblPostedCredit) * p.intDirection " & AppendColName("BegBal")
            sSQL &= vbCrLf & ",Sum(b.dblQuantityPostedDebit - b.dblQuantityPostedCredit) * p.intDirection " & AppendColName("BegQty")
            sSQL &= vbCrLf & ",cur.strCurrencyCode" & AppendColName("FX_CurNO")
            sSQL &= vbCrLf & ",cur.strCurrencyName" & AppendColName("FX_CurName")
            sSQL &= vbCrLf & ",Sum(iif(b.lngCurrencyID= 1,0, (b.dblCurrencyPostedDebit - b.dblCurrencyPostedCredit) * p.intDirection))" & AppendColName("FX_BAmount_s")
            ' FX_LJ_JF and FX_LJ_DF sum debit and credit only over AccountDaily rows whose strDate
            ' equals sStartTime as a text literal. The match therefore depends on strDate being
            ' stored in the same short-date text that FormatValue produces. The _WB columns do the
            ' same for foreign amounts and skip rows in currency 1.
            sSQL &= vbCrLf & ",Sum(iif ( b.strDate='" & Common.FormatValue(sStartTime, iDataFormat.ShortDate, Nothing, -1) & "',b.dblPostedDebit ,0))" & AppendColName("FX_LJ_JF")
            sSQL &= vbCrLf & ",Sum(iif ( b.strDate='" & Common.FormatValue(sStartTime, iDataFormat.ShortDate, Nothing, -1) & "',b.dblPostedCredit ,0))" & AppendColName("FX_LJ_DF")
            sSQL &= vbCrLf & ",Sum(iif(b.strDate='" & Common.FormatValue(sStartTime, iDataFormat.ShortDate, Nothing, -1) & "', iif(b.lngCurrencyID <> 1 , b.dblCurrencyPostedDebit  , 0),0))" & AppendColName("FX_LJ_JF_WB")
            sSQL &= vbCrLf & ",Sum(iif(b.strDate='" & Common.FormatValue(sStartTime, iDataFormat.ShortDate, Nothing, -1) & "', iif(b.lngCurrencyID <> 1 , b.dblCurrencyPostedCredit  , 0 ),0))" & AppendColName("FX_LJ_DF_WB")
            sSQL &= vbCrLf & ",Sum(b.dblQuantityPostedDebit )" & AppendColName("FX_LJ_JF_SL")
            sSQL &= vbCrLf & ",Sum(b.dblQuantityPostedCredit )" & AppendColName("FX_LJ_DF_SL")
            sSQL &= vbCrLf & " FROM ((AccountDaily b"
            sSQL &= vbCrLf & " Inner Join Account a on b.lngAccountID = a.lngAccountID)"
            sSQL &= vbCrLf & " Inner Join Account p on (a.strAccountCode Like p.strAccountCode + '-%' or a.strAccountCode = p.strAccountCode))"
            sSQL &= vbCrLf & " Left  Join Currencys cur on b.lngCurrencyID=cur.lngCurrencyID"
            sSQL &= vbCrLf & " Where b.strDate < (select strStartDate from AccountPeriod where intYear= " & CurrentRowItem.Year.ToString & " and bytPeriod = " & CurrentRowItem.BegPeriod.ToString & " )"
            sSQL &= vbCrLf & " Group By p.strAccountCode,p.intDirection,cur.strCurrencyCode,cur.strCurrencyName "
            sSQL &= vbCrLf & vbCrLf & " Union All" & vbCrLf

            sSQL &= vbCrLf & " select a.strAccountCode"
            sSQL &= vbCrLf & ",iif(a.blnIsCustomer,iif(Isnull(c.strCustomerCode),'无',c.strCustomerCode),NULL)"
            sSQL &= vbCrLf & ",iif(a.blnIsDepartment,iif(Isnull(d.strDepartmentCode),'无',d.strDepartmentCode),NULL)"
            sSQL &= vbCrLf & ",iif(a.blnIsEmployee,iif(Isnull(e.strEmployeeCode),'无',e.strEmployeeCode),NULL)"
            sSQL &= vbCrLf & ",iif(a.blnIsClass1,iif(Isnull(x1.strClassCode),'无',x1.strClassCode),NULL)"
            sSQL &= vbCrLf & ",iif(a.blnIsClass2,iif(Isnull(x2.strClassCode),'无',x2.strClassCode),NULL)"
            sSQL &= vbCrLf & ",Sum(a.intDirection * (b.dblPostedDebit - b.dblPostedCredit))"
            sSQL &= vbCrLf & ",Sum(a.intDirection * (b.dblQuantityPostedDebit - b.dblQuantityPostedCredit))"
            sSQL &= vbCrLf & ",cur.strCurrencyCode" & AppendColName("FX_CurNO")
            sSQL &= vbCrLf & ",cur.strCurrencyName" & AppendColName("FX_CurName")
            sSQL &= vbCrLf & ",Sum(iif(b.lngCurrencyID= 1,0, (b.dblCurrencyPostedDebit - b.dblCurrencyPostedCredit) * a.intDirection))" & AppendColName("FX_BAmount_s")
            sSQL &= vbCrLf & ",Sum(iif ( b.strDate='" & Common.FormatValue(sStartTime, iDataFormat.ShortDate, Nothing, -1) & "',b.dblPostedDebit ,0))" & AppendColName("FX_LJ_JF")
            sSQL &= vbCrLf & ",Sum(iif ( b.strDate='" & Common.FormatValue(sStartTime, iDataFormat.ShortDate, Nothing, -1) & "',b.dblPostedCredit ,0))" & AppendColName("FX_LJ_DF")
            sSQL &= vbCrLf & ",Sum(iif(b.strDate='" & Common.FormatValue(sStartTime, iDataFormat.ShortDate, Nothing, -1) & "', iif(b.lngCurrencyID <> 1 , b.dblCurrencyPostedDebit  , 0),0))" & AppendColName("FX_LJ_JF_WB")
            sSQL &= vbCrLf & ",Sum(iif(b.strDate='" & Common.FormatValue(sStartTime, iDataFormat.ShortDate, Nothing, -1) & "', iif(b.lngCurrencyID <> 1 , b.dblCurrencyPostedCredit  , 0 ),0))" & AppendColName("FX_LJ_DF_WB")
            sSQL &= vbCrLf & ",Sum(b.dblQuantityPostedDebit )" & AppendColName("FX_LJ_JF_SL")
            sSQL &= vbCrLf & ",Sum(b.dblQuantityPostedCredit )" & AppendColName("FX_LJ_DF_SL")
            sSQL &= vbCrLf & " FROM ((((((AccountDaily b"
            sSQL &= vbCrLf & " Inner Join Account a on b.lngAccountID=a.lngAccountID)"
            sSQL &= vbCrLf & " Left  Join Customer c on b.lngCustomerID=c.lngCustomerID)"
            sSQL &= vbCrLf & " Left  Join Department d on b.lngDepartmentID = d.lngDepartmentID)"
            sSQL &= vbCrLf & " Left  Join Employee e on b.lngEmployeeID = e.lngEmployeeID)"
            sSQL &= vbCrLf & " Left  Join Class1 x1 on b.lngClassID1 = x1.lngClassID)"
            sSQL &= vbCrLf & " Left  Join Class2 x2 on b.lngClassID2 = x2.lngClassID)"
            sSQL &= vbCrLf & " Left  Join Currencys cur on b.lngCurrencyID=cur.lngCurrencyID"
            sSQL &= vbCrLf & " Where b.strDate <(select strStartDate from AccountPeriod where intYear= " & CurrentRowItem.Year.ToString & " and bytPeriod = " & CurrentRowItem.BegPeriod.ToString & " )"
            sSQL &= vbCrLf & " and a.blnIsDetail "
            sSQL &= vbCrLf & " and (a.blnIsCustomer"
            sSQL &= vbCrLf & " or a.blnIsDepartment"
            sSQL &= vbCrLf & " or a.blnIsEmployee"
            sSQL &= vbCrLf & " or a.blnIsClass1"
            sSQL &= vbCrLf & " or a.blnIsClass2)"
            sSQL &= vbCrLf & " group by a.strAccountCode"
            sSQL &= vbCrLf & ",iif(a.blnIsCustomer,iif(Isnull(c.strCustomerCode),'无',c.strCustomerCode),NULL)"
            sSQL &= vbCrLf & ",iif(a.blnIsDepartment,iif(Isnull(d.strDepartmentCode),'无',d.strDepartmentCode),NULL)"
            sSQL &= vbCrLf & ",iif(a.blnIsEmployee,iif(Isnull(e.strEmployeeCode),'无',e.strEmployeeCode),NULL)"
            sSQL &= vbCrLf & ",iif(a.blnIsClass1,iif(Isnull(x1.strClassCode),'无',x1.strClassCode),NULL)"
            sSQL &= vbCrLf & ",iif(a.blnIsClass2,iif(Isnull(x2.strClassCode),'无',x2.strClassCode),NULL)"
            sSQL &= vbCrLf & ",a.intDirection,cur.strCurrencyCode,cur.strCurrencyName "

            sSQL &= vbCrLf & " ORDER BY 1"

            For i As Integer = 1 To 5
                sSQL &= vbCrLf & "," & i + 1
            Next
            Return CurrentTransfer.TranData(sSQL)
        End If

    End Function
    ''' <summary>
    ''' Reads a date through ItemConn.GetValue and returns the last day of the previous year as
    ''' text: a value in year Y gives '(Y-1)-12-31'. Any failure, from the query or from CDate, is
    ''' swallowed and yields an empty string.
    ''' </summary>
    Private Function getstartyear(ByVal sql As String) As String
        Dim sreturn As String = ""
        Try
            CurrentRowItem.ItemConn.CommandText = sql
            Dim sTime As String = CurrentRowItem.ItemConn.GetValue
            sreturn = CDate(sTime).AddYears(-1).Date.Year.ToString & "-12-31"
        Catch ex As Exception

        End Try
        Return sreturn
    End Function
    ''' <summary>
    ''' Works like getstartyear but returns the day before the queried date, in the current
    ''' culture's short-date format. On any exception the result is an empty string, and that string
    ''' is what TransferBalance then puts into its FX_LJ filters.
    ''' </summary>
    Private Function getstarttime(ByVal sql As String) As String
        Dim sreturn As String = ""
        Try
            CurrentRowItem.ItemConn.CommandText = sql
            Dim sTime As String = CurrentRowItem.ItemConn.GetValue
            sreturn = CDate(sTime).AddDays(-1).ToShortDateString
        Catch ex As Exception

        End Try
        Return sreturn
    End Function
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim sSQL As String = ""
        ' Sends one query per period from BegPeriod to EndPeriod. Each query gives, for every
        ' account at every level, the balance before that period and the debit and credit totals
        ' within it. TranData gets False for the first period and True for each later one, and the
        ' method returns True whatever TranData returns.
        For i As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod
            sSQL = "select strAccountCode" & AppendColName("Code")
            ' The period number is written into every row as a literal, so i = 3 gives 3 in
            ' IntPeriod.
            sSQL &= vbCrLf & "," & i & AppendColName("IntPeriod")
            sSQL &= vbCrLf & ",Sum(fAmt)" & AppendColName("BegBal")
            sSQL &= vbCrLf & ",Sum(fQty)" & AppendColName("BegQty")
            sSQL &= vbCrLf & ",Sum(Debit)" & AppendColName("DebitBal")
            sSQL &= vbCrLf & ",Sum(Credit)" & AppendColName("CreditBal")
            sSQL &= vbCrLf & ",Sum(QDebit)" & AppendColName("DebitQty")
            sSQL &= vbCrLf & ",Sum(QCredit)" & AppendColName("CreditQty")
            sSQL &= vbCrLf & " FROM ( "
            sSQL &= vbCrLf & "select p.strAccountCode as strAccountCode"
            ' The opening amount is the net posting times p.intDirection, with the sign flipped
            ' when the posting account's direction differs from the parent's. For a net of 70 (100
            ' debit, 30 credit), a.intDirection 1 and p.intDirection -1 give -1 × -1 × 70 = 70.
            sSQL &= vbCrLf & ",Sum(iif(a.intDirection=p.intDirection,1,-1)*p.intDirection * (b.dblPostedDebit - b.dblPostedCredit)) as fAmt "
            sSQL &= vbCrLf & ",Sum(iif(a.intDirection=p.intDirection,1,-1)*p.intDirection * (b.dblQuantityPostedDebit - b.dblQuantityPostedCredit)) as fQty "
            sSQL &= vbCrLf & ",0 as Debit ,0 as Credit,0 as QDebit,0 as QCredit"
            sSQL &= vbCrLf & " FROM (AccountDaily b"
            sSQL &= vbCrLf & " Inner Join Account a on b.lngAccountID = a.lngAccountID)"
            ' Account p is cross-joined with a comma and then filtered in WHERE by the same
            ' code-prefix test as TransferBalance, so each posting also counts toward every
            ' ancestor account.
            sSQL &= vbCrLf & " ,Account as p"
            sSQL &= vbCrLf & " Where b.strDate <(select strStartDate from AccountPeriod where intYear= " & CurrentRowItem.Year.ToString & " and bytPeriod = " & i.ToString & " )"
            sSQL &= vbCrLf & " and (a.strAccountCode Like p.strAccountCode + '-%' or a.strAccountCode = p.strAccountCode)"
            sSQL &= vbCrLf & " Group By p.strAccountCode"
            sSQL &= vbCrLf & " UNION ALL "
            sSQL &= vbCrLf & "select p.strAccountCode as  strAccountCode"
            sSQL &= vbCrLf & ",0 as fAmt"
            sSQL &= vbCrLf & ",0 as fQty"
            sSQL &= vbCrLf & ",Sum(b.dblPostedDebit) as Debit ,Sum(b.dblPostedCredit) as Credit,Sum(b.dblQuantityPostedDebit) as QDebit,Sum(b.dblQuantityPostedCredit) as QCredit"
            sSQL &= vbCrLf & " FROM (AccountDaily b"
            sSQL &= vbCrLf & " Inner Join Account a on b.lngAccountID = a.lngAccountID)"
            sSQL &= vbCrLf & " ,Account as p"
            ' The movement half takes postings from the period's start to its end inclusive, while
            ' the opening half takes only those strictly before the start, so no posting lands in
            ' both halves of one period. Each half fills its own columns and sets the others to 0,
            ' and the outer query adds the two halves per account.
            sSQL &= vbCrLf & " Where ( b.strDate BETWEEN  (select strStartDate from AccountPeriod where intYear= " & CurrentRowItem.Year.ToString & " and bytPeriod = " & i.ToString & " )  AND (select strEndDate from AccountPeriod where intYear= " & CurrentRowItem.Year.ToString & " and bytPeriod = " & i.ToString & " ))"
            sSQL &= vbCrLf & " and (a.strAccountCode Like p.strAccountCode + '-%' or a.strAccountCode = p.strAccountCode)"
            sSQL &= vbCrLf & " Group By p.strAccountCode"
            sSQL &= vbCrLf & " ) "
            sSQL &= vbCrLf & " Group By strAccountCode "
            sSQL &= vbCrLf & " ORDER BY 1"
            CurrentTransfer.TranData(sSQL, i > CurrentRowItem.BegPeriod)
        Next

        Return True
    End Function
    '转换记录处理
    Protected Overrides Function TransferVoucher() As Boolean
        Dim sSQL As String = ""
        ' One row per voucher detail line. lngVoucherID is exported as Flag, so all lines of one
        ' voucher share the same Flag.
        sSQL = "SELECT v.lngVoucherID" & AppendColName("Flag")
        sSQL &= vbCrLf & ",v.strDate" & AppendColName("MakeDate")
        sSQL &= vbCrLf & ",v.bytPeriod" & AppendColName("IntPeriod")
        sSQL &= vbCrLf & ",t.strVoucherTypeName" & AppendColName("VchGroup")
        sSQL &= vbCrLf & ",v.intVoucherNO" & AppendColName("GroupNum")
        sSQL &= vbCrLf & ",v.intNumber" & AppendColName("AttachmentCount")
        sSQL &= vbCrLf & ",a.strAccountCode" & AppendColName("AcctCode")
        sSQL &= vbCrLf & ",iif(a.blnIsCustomer,iif(Isnull(c.strCustomerCode),'无',c.strCustomerCode),NULL)" & AppendColName("ProjCode1")
        sSQL &= vbCrLf & ",iif(a.blnIsDepartment,iif(Isnull(d.strDepartmentCode),'无',d.strDepartmentCode),NULL)" & AppendColName("ProjCode2")
        sSQL &= vbCrLf & ",iif(a.blnIsEmployee,iif(Isnull(e.strEmployeeCode),'无',e.strEmployeeCode),NULL)" & AppendColName("ProjCode3")
        sSQL &= vbCrLf & ",iif(a.blnIsClass1,iif(Isnull(x1.strClassCode),'无',x1.strClassCode),NULL)" & AppendColName("ProjCode4")
        sSQL &= vbCrLf & ",iif(a.blnIsClass2,iif(Isnull(x2.strClassCode),'无',x2.strClassCode),NULL)" & AppendColName("ProjCode5")
        sSQL &= vbCrLf & ",b.strRemark" & AppendColName("Summary")
        ' A line's single amount is split by its direction: intDirection 1 puts it in DebitBal and
        ' any other value in CreditBal. An amount of 500 with direction 1 gives 500 / 0, and with
        ' direction -1 gives 0 / 500. Quantity is split the same way.
        sSQL &= vbCrLf & ",iif(b.intDirection=1,b.dblAmount,0)" & AppendColName("DebitBal")
        sSQL &= vbCrLf & ",iif(b.intDirection=1,0,b.dblAmount)" & AppendColName("CreditBal")
        sSQL &= vbCrLf & ",iif(b.intDirection=1,b.dblQuantity,0)" & AppendColName("DebitQty")
        sSQL &= vbCrLf & ",iif(b.intDirection=1,0,b.dblQuantity)" & AppendColName("CreditQty")
        sSQL &= vbCrLf & ",o.strOperatorName" & AppendColName("MakeUser")
        ' FX_VchState is 1 only for vouchers whose lngVoucherSourceID is 3, and 0 for all others.
        sSQL &= vbCrLf & ",iif(v.lngVoucherSourceID=3,1,0)" & AppendColName("FX_VchState")
        sSQL &= vbCrLf & ",cur.strCurrencyCode" & AppendColName("FX_CurNO")
        sSQL &= vbCrLf & ",cur.strCurrencyName" & AppendColName("FX_CurName")
        sSQL &= vbCrLf & ",b.dblRate" & AppendColName("FX_Rate")
        sSQL &= vbCrLf & ",b.dblPrice" & AppendColName("FX_Price")
        sSQL &= vbCrLf & ",a.strQuantityUnit" & AppendColName("FX_UnitID")
        sSQL &= vbCrLf & ",b.dblAmount" & AppendColName("FX_Amount_s")
        ' Access needs each join after the first wrapped in parentheses, hence the stacked
        ' brackets. Voucher type and account are inner joins, so a line whose type or account
        ' record is missing is dropped. The operator, auxiliary and currency lookups are left
        ' joins and give NULL or the '无' placeholder instead.
        sSQL &= vbCrLf & " FROM (((((((((Voucher v"
        sSQL &= vbCrLf & " Inner Join VoucherDetail b on v.lngVoucherID=b.lngVoucherID)"
        sSQL &= vbCrLf & " Inner Join VoucherType t on v.lngVoucherTypeID=t.lngVoucherTypeID)"
        sSQL &= vbCrLf & " Left  Join Operator o on v.lngOperatorID=o.lngOperatorID)"
        sSQL &= vbCrLf & " Inner Join Account a on b.lngAccountID=a.lngAccountID)"
        sSQL &= vbCrLf & " Left  Join Customer c on b.lngCustomerID=c.lngCustomerID)"
        sSQL &= vbCrLf & " Left  Join Department d on b.lngDepartmentID=d.lngDepartmentID)"
        sSQL &= vbCrLf & " Left  Join Employee e on b.lngEmployeeID=e.lngEmployeeID)"
        sSQL &= vbCrLf & " Left  Join Class1 x1 on b.lngClassID1=x1.lngClassID)"
        sSQL &= vbCrLf & " Left  Join Class2 x2 on b.lngClassID2=x2.lngClassID)"
        sSQL &= vbCrLf & " Left  Join Currencys cur on b.lngCurrencyID=cur.lngCurrencyID"
        ' Takes the selected year, periods from BegPeriod to EndPeriod inclusive, and vouchers not
        ' flagged void. The sort keeps each voucher's lines together and in lngRowID order.
        sSQL &= vbCrLf & " Where v.intYear=" & CurrentRowItem.Year
        sSQL &= vbCrLf & " And v.bytPeriod between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod
        sSQL &= vbCrLf & " and Not v.blnIsVoid"
        sSQL &= vbCrLf & " order by v.bytPeriod,v.lngVoucherTypeID,v.intVoucherNO,b.lngRowID"
        Return CurrentTransfer.TranData(sSQL)
    End Function
    Protected Overrides Function TransferICCate() As Boolean
        Dim sSQL As String = ""
        ' SQL is built only when TransferDefine found inventory documents; otherwise sSQL stays
        ' empty and TranData receives an empty string. The other IC methods below follow the same
        ' pattern.
        If CBool(CurrentRowItem.ExpPara.Item("ExistIC")) Then
            sSQL = "SELECT strItemTypeCode" & AppendColName("ICCode")
            sSQL &= vbCrLf & ",strFullName" & AppendColName("ICName")
            sSQL &= vbCrLf & ",''" & AppendColName("ICParent")
            sSQL &= vbCrLf & ",1" & AppendColName("ICLevel")
            sSQL &= vbCrLf & ",1" & AppendColName("ICIsDetail")
            sSQL &= vbCrLf & " From ItemType"
            ' Only item types flagged as detail are exported, each as a top-level category with an
            ' empty parent.
            sSQL &= vbCrLf & " where blnIsDetail"
            sSQL &= vbCrLf & " Order by strItemTypeCode"
        End If

        Return CurrentTransfer.TranData(sSQL)
    End Function
    Protected Overrides Function TransferICType() As Boolean
        Dim sSQL As String = ""
        If CBool(CurrentRowItem.ExpPara.Item("ExistIC")) Then
            ' Item natures are exported with their numeric ID as the type code. TransferICItem
            ' exports the same ID as ICTypeCode, which links each item to one of these rows.
            sSQL = "SELECT lngItemNatureID" & AppendColName("ICTypeCode")
            sSQL &= vbCrLf & ",strItemNatureName" & AppendColName("ICTypeName")
            sSQL &= vbCrLf & " From ItemNature"
            sSQL &= vbCrLf & " Order by lngItemNatureID"
        End If
        Return CurrentTransfer.TranData(sSQL)
    End Function
    Protected Overrides Function TransferICItem() As Boolean
        Dim sSQL As String = ""
        If CBool(CurrentRowItem.ExpPara.Item("ExistIC")) Then
            sSQL = "SELECT i.strItemCode" & AppendColName("ICItemCode")
            sSQL &= vbCrLf & ",i.strItemName" & AppendColName("ICItemName")
            sSQL &= vbCrLf & ",t.strItemTypeCode" & AppendColName("ICCateCode")
            sSQL &= vbCrLf & ",i.lngItemNatureID" & AppendColName("ICTypeCode")
            sSQL &= vbCrLf & ",i.strItemStyle" & AppendColName("ICItemModel")
            sSQL &= vbCrLf & ",u.strUnitName" & AppendColName("ICItemUnit")
            sSQL &= vbCrLf & ",i.dblPlanPrice" & AppendColName("PlanPrice")
            sSQL &= vbCrLf & ",i.dblSalePrice" & AppendColName("SalePrice")
            sSQL &= vbCrLf & ",i.dblPurchasePrice" & AppendColName("BuyPrice")
            ' GetSQLCase receives condition/value pairs followed by a default. Here strCostMethod
            ' '1' maps to 2, '2' to 3, '3' to 4, '4' to 5, '5' to 6 and '6' to 1, and any other
            ' value maps to 2.
            sSQL &= vbCrLf & "," & SQLOperator.GetSQLCase(CurrentMainConfig.DataBaseType, "n.strCostMethod = '1'", "2", "n.strCostMethod = '2'", "3", "n.strCostMethod = '3'", "4", "n.strCostMethod = '4'", "5", "n.strCostMethod = '5'", "6", "n.strCostMethod = '6'", "1", "2") & AppendColName("PriceFlag")
            sSQL &= vbCrLf & " FROM Item i"
            sSQL &= vbCrLf & ",ItemType  t"
            sSQL &= vbCrLf & ",ItemNature n"
            sSQL &= vbCrLf & ",ItemUnit u"
            ' The comma joins filtered in WHERE act as inner joins, so an item whose type, nature
            ' or stock unit record is missing is left out.
            sSQL &= vbCrLf & " where i.lngItemTypeID = t.lngItemTypeID"
            sSQL &= vbCrLf & " and i.lngItemNatureID = n.lngItemNatureID"
            sSQL &= vbCrLf & " and i.lngStockUnitID = u.lngUnitID"
            sSQL &= vbCrLf & " Order by i.strItemCode"
        End If
        Return CurrentTransfer.TranData(sSQL)
    End Function
    Protected Overrides Function TransferICStock() As Boolean
        Dim sSQL As String = ""
        If CBool(CurrentRowItem.ExpPara.Item("ExistIC")) Then
            ' Warehouses come from Position, as code and full name, sorted by code.
            sSQL = "SELECT strPositionCode" & AppendColName("ICStockCode")
            sSQL &= vbCrLf & ",strFullName" & AppendColName("ICStockName")
            sSQL &= vbCrLf & " FROM [Position]"
            sSQL &= vbCrLf & " Order by strPositionCode"
        End If

        Return CurrentTransfer.TranData(sSQL)
    End Function

    Protected Overrides Function TransferICBussType() As Boolean
        Dim sSQL As String = ""
        If CBool(CurrentRowItem.ExpPara.Item("ExistIC")) Then
            sSQL = "Select a.lngActivityTypeID" & AppendColName("ICBussCode")
            sSQL &= vbCrLf & ",a.strActivityTypeName" & AppendColName("ICBussName")
            ' The business-type flag comes from the first rule that matches. lngReceiptID 2 gives
            ' 0, 4 gives 1 and 18 gives 0. Otherwise a type name containing 入 gives 0, one
            ' containing 出 gives 1, and anything else gives 1. A name containing both characters
            ' gets 0, because the 入 test comes first.
            sSQL &= vbCrLf & "," & SQLOperator.GetSQLCase(CurrentMainConfig.DataBaseType, "r.lngReceiptID=2", "0", "r.lngReceiptID=4", "1", "r.lngReceiptID=18", "0", "instr(1,a.strActivityTypeName,'入')<>0", "0", "instr(1,a.strActivityTypeName,'出')<>0", "1", "1") & AppendColName("ICBussTypeFlag")
            sSQL &= vbCrLf & " from ActivityType a"
            sSQL &= vbCrLf & " inner join ReceiptType r on a.lngReceiptTypeID=r.lngReceiptTypeID"
            ' Only activity types whose receipt kind is 2, 4, 18, 6, 8 or 10 are exported. This is
            ' the same set of receipt kinds that TransferICList filters documents by.
            sSQL &= vbCrLf & " where r.lngReceiptID in (2,4,18,6,8,10)"
            sSQL &= vbCrLf & " order by 1"
        End If

        Return CurrentTransfer.TranData(sSQL)
    End Function
    '转换期间余额
    Protected Overrides Function TransferICBal() As Boolean
        Dim sSQL As String = ""
        If CBool(CurrentRowItem.ExpPara.Item("ExistIC")) Then
            Dim Year As New ArrayList
            Dim StartPeriod As New ArrayList
            Dim EndPeriod As New ArrayList
            ' First reads the selected periods with their start and end dates. The list named Year
            ' receives each bytPeriod value, and StartPeriod and EndPeriod receive the dates as
            ' short-date text.
            sSQL = "Select bytPeriod"
            sSQL &= vbCrLf & ",strStartDate"
            sSQL &= vbCrLf & ",strEndDate"
            sSQL &= vbCrLf & " from AccountPeriod"
            sSQL &= vbCrLf & " where intYear = " & CurrentRowItem.Year
            sSQL &= vbCrLf & " and bytPeriod between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod
            sSQL &= vbCrLf & " order by bytPeriod"
            CurrentRowItem.ItemConn.CommandText = sSQL
            Dim DataC As DataTable = CurrentRowItem.ItemConn.GetDataTable
            If Not Common.CheckEmpty(DataC) Then
                For i As Integer = 0 To DataC.Rows.Count - 1
                    Year.Add(Common.FormatValue(DataC.Rows(i).Item(0), iDataFormat.Number, Nothing, -1))
                    StartPeriod.Add(Common.FormatValue(DataC.Rows(i).Item(1), iDataFormat.ShortDate, Nothing, -1))
                    EndPeriod.Add(Common.FormatValue(DataC.Rows(i).Item(2), iDataFormat.ShortDate, Nothing, -1))
                Next
            End If

            sSQL = ""
            For i As Integer = 0 To Year.Count - 1
                ' i is an Integer used as a Boolean, so the UNION ALL separator is written before
                ' every block except the first (i = 0).
                If i Then
                    sSQL &= vbCrLf & vbCrLf & " union all " & vbCrLf
                End If
                ' One block per period, with the period number from the Year list written as
                ' ICBalPeriod.
                sSQL &= vbCrLf & "SELECT " & Year(i) & AppendColName("ICBalPeriod")
                sSQL &= vbCrLf & ",i.strItemCode" & AppendColName("ICItemCode")
                ' Each block groups the ItemDaily2 rows up to the period's end date by item. Rows
                ' before the period start feed the opening columns, rows from the start on feed
                ' the receive and send columns, and all rows feed the closing columns. For
                ' example, 100 units received before the period, then 30 received and 10 sent
                ' inside it, give ICBegQty 100, ICRecQty 30, ICSendQty 10 and ICEndQty 120.
                sSQL &= vbCrLf & ",SUM(" & SQLOperator.GetSQLCase(CurrentMainConfig.DataBaseType, "d.strDate < '" & StartPeriod(i) & "'", "(d.dblPurchaseQuantity+d.dblEntrustInQuantity+d.dblCheckUpQuantity+d.dblInQuantity) - (d.dblSaleQuantity+d.dblLendQuantity+d.dblStageQuantity+d.dblEntrustOutQuantity+d.dblCheckDownQuantity+d.dblOutQuantity)", "0") & ")" & AppendColName("ICBegQty")
                sSQL &= vbCrLf & ",SUM(" & SQLOperator.GetSQLCase(CurrentMainConfig.DataBaseType, "d.strDate < '" & StartPeriod(i) & "'", "(d.dblPurchaseAmount+d.dblEntrustInAmount+d.dblCheckUpAmount+d.dblInAmount+d.dblCostInAmount+d.dblAdjPriceAdd) - (d.dblSaleCost+d.dblLendCost+d.dblStageCost+d.dblEntrustOutAmount+d.dblCheckDownAmount+d.dblOutAmount+d.dblAdjPriceDec)", "0") & ")" & AppendColName("ICBegBal")
                ' The cumulative ICSum columns, and the ICSum difference columns further down, are
                ' fixed at 0.
                sSQL &= vbCrLf & ",0" & AppendColName("ICSumRecQty")
                sSQL &= vbCrLf & ",0" & AppendColName("ICSumRecBal")
                sSQL &= vbCrLf & ",0" & AppendColName("ICSumSendQty")
                sSQL &= vbCrLf & ",0" & AppendColName("ICSumSendBal")
                sSQL &= vbCrLf & ",SUM(" & SQLOperator.GetSQLCase(CurrentMainConfig.DataBaseType, "d.strDate >= '" & StartPeriod(i) & "'", "d.dblPurchaseQuantity+d.dblEntrustInQuantity+d.dblCheckUpQuantity+d.dblInQuantity", "0") & ")" & AppendColName("ICRecQty")
                sSQL &= vbCrLf & ",SUM(" & SQLOperator.GetSQLCase(CurrentMainConfig.DataBaseType, "d.strDate >= '" & StartPeriod(i) & "'", "d.dblPurchaseAmount+d.dblEntrustInAmount+d.dblCheckUpAmount+d.dblInAmount+d.dblCostInAmount+d.dblAdjPriceAdd", "0") & ")" & AppendColName("ICRecBal")
                sSQL &= vbCrLf & ",SUM(" & SQLOperator.GetSQLCase(CurrentMainConfig.DataBaseType, "d.strDate >= '" & StartPeriod(i) & "'", "d.dblSaleQuantity+d.dblLendQuantity+d.dblStageQuantity+d.dblEntrustOutQuantity+d.dblCheckDownQuantity+d.dblOutQuantity", "0") & ")" & AppendColName("ICSendQty")
                sSQL &= vbCrLf & ",SUM(" & SQLOperator.GetSQLCase(CurrentMainConfig.DataBaseType, "d.strDate >= '" & StartPeriod(i) & "'", "d.dblSaleCost+d.dblLendCost+d.dblStageCost+d.dblEntrustOutAmount+d.dblCheckDownAmount+d.dblOutAmount+d.dblAdjPriceDec", "0") & ")" & AppendColName("ICSendBal")
                sSQL &= vbCrLf & ",SUM((d.dblPurchaseQuantity+d.dblEntrustInQuantity+d.dblCheckUpQuantity+d.dblInQuantity) - (d.dblSaleQuantity+d.dblLendQuantity+d.dblStageQuantity+d.dblEntrustOutQuantity+d.dblCheckDownQuantity+d.dblOutQuantity))" & AppendColName("ICEndQty")
                sSQL &= vbCrLf & ",SUM((d.dblPurchaseAmount+d.dblEntrustInAmount+d.dblCheckUpAmount+d.dblInAmount+d.dblCostInAmount+d.dblAdjPriceAdd) - (d.dblSaleCost+d.dblLendCost+d.dblStageCost+d.dblEntrustOutAmount+d.dblCheckDownAmount+d.dblOutAmount+d.dblAdjPriceDec))" & AppendColName("ICEndBal")
                ' Price-difference columns use the same date split as quantities and amounts. The
                ' incoming side is the purchase, in and cost-in differences, reduced by the
                ' price-adjustment-add fields. The outgoing side is the sale, lend, stage and
                ' cost-out differences, reduced by the price-adjustment-decrease fields.
                sSQL &= vbCrLf & ",SUM(" & SQLOperator.GetSQLCase(CurrentMainConfig.DataBaseType, "d.strDate < '" & StartPeriod(i) & "'", "(d.dblPurchaseDiffDebit-d.dblPurchaseDiffCredit+d.dblInDiffDebit-d.dblInDiffCredit+d.dblCostInDiffDebit-d.dblCostInDiffCredit-d.dblAdjPriceAdd-d.dblAdjPriceAddSaleTax) - (d.dblSaleCostDiff+d.dblLendCostDiff+d.dblStageCostDiff+d.dblCostOutDiff-d.dblAdjPriceDec-d.dblAdjPriceDecSaleTax)", "0") & ")" & AppendColName("ICBegDiff")
                sSQL &= vbCrLf & ",0" & AppendColName("ICSumRecDiff")
                sSQL &= vbCrLf & ",0" & AppendColName("ICSumSendDiff")
                sSQL &= vbCrLf & ",SUM(" & SQLOperator.GetSQLCase(CurrentMainConfig.DataBaseType, "d.strDate >= '" & StartPeriod(i) & "'", "d.dblPurchaseDiffDebit-d.dblPurchaseDiffCredit+d.dblInDiffDebit-d.dblInDiffCredit+d.dblCostInDiffDebit-d.dblCostInDiffCredit-d.dblAdjPriceAdd-d.dblAdjPriceAddSaleTax", "0") & ")" & AppendColName("ICRecDiff")
                sSQL &= vbCrLf & ",SUM(" & SQLOperator.GetSQLCase(CurrentMainConfig.DataBaseType, "d.strDate >= '" & StartPeriod(i) & "'", "d.dblSaleCostDiff+d.dblLendCostDiff+d.dblStageCostDiff+d.dblCostOutDiff-d.dblAdjPriceDec-d.dblAdjPriceDecSaleTax", "0") & ")" & AppendColName("ICSendDiff")
                sSQL &= vbCrLf & ",SUM((d.dblPurchaseDiffDebit-d.dblPurchaseDiffCredit+d.dblInDiffDebit-d.dblInDiffCredit+d.dblCostInDiffDebit-d.dblCostInDiffCredit-d.dblAdjPriceAdd-d.dblAdjPriceAddSaleTax) - (d.dblSaleCostDiff+d.dblLendCostDiff+d.dblStageCostDiff+d.dblCostOutDiff-d.dblAdjPriceDec-d.dblAdjPriceDecSaleTax))" & AppendColName("ICEndDiff")
                sSQL &= vbCrLf & " FROM ItemDaily2 d"
                sSQL &= vbCrLf & " inner join Item i on d.lngItemID=i.lngItemID"
                ' Dates are compared as text against the short-date strings read above. The
                ' before-and-after split therefore holds only when strDate sorts the same way as
                ' that text format.
                sSQL &= vbCrLf & " where d.strDate<='" & EndPeriod(i) & "'"
                sSQL &= vbCrLf & " Group by i.strItemCode"
            Next

            ' ORDER BY 1,2 sorts the whole union by period, then item code.
            sSQL &= vbCrLf & " ORDER BY 1,2"
        End If
        Return CurrentTransfer.TranData(sSQL)
    End Function

    Protected Overrides Function TransferICList() As Boolean
        Dim sSQL As String = ""
        If CBool(CurrentRowItem.ExpPara.Item("ExistIC")) Then
            sSQL = "SELECT m.lngActivityID" & AppendColName("ICListID")
            sSQL &= vbCrLf & ",m.lngActivityTypeID" & AppendColName("ICTypeCode")
            ' The document number is the receipt prefix followed by the number padded to four
            ' digits: prefix 'R' and 37 give 'R0037'. Numbers of five or more digits are kept in
            ' full.
            sSQL &= vbCrLf & ",m.strReceiptNO + format(m.lngReceiptNO,'0000')" & AppendColName("ICListNo")
            sSQL &= vbCrLf & ",m.strDate" & AppendColName("ICListDate")
            ' Warehouse, customer, item and operator are looked up with correlated subqueries for
            ' each detail line rather than joins, so a missing record gives NULL instead of
            ' dropping the line.
            sSQL &= vbCrLf & ",(select strPositionCode from [Position] where lngPositionID=b.lngPositionID) " & AppendColName("ICStockCode")
            sSQL &= vbCrLf & ",'' " & AppendColName("ICSendStockCode")
            sSQL &= vbCrLf & ",(select strCustomerName from Customer where lngCustomerID=m.lngCustomerID)" & AppendColName("ICCustomName")
            sSQL &= vbCrLf & ",(select strItemCode from Item where lngItemID= b.lngItemID)" & AppendColName("ICItemCode")
            ' The unit price is amount over quantity, and a zero quantity gives 0 instead of a
            ' division error: 250 over 10 gives 25.
            sSQL &= vbCrLf & ",iif(b.dblQuantity=0,0,b.dblAmount/b.dblQuantity)" & AppendColName("ICPrice")

            sSQL &= vbCrLf & ",b.dblQuantity" & AppendColName("ICQty")
            sSQL &= vbCrLf & ",b.dblAmount" & AppendColName("ICAmount")
            sSQL &= vbCrLf & ",b.dblPlanPrice" & AppendColName("ICPlanPrice")
            sSQL &= vbCrLf & ",b.dblQuantity * b.dblPlanPrice" & AppendColName("ICPlanAmount")
            sSQL &= vbCrLf & ",m.strNote" & AppendColName("ICSummary")
            sSQL &= vbCrLf & ",(select strOperatorName from Operator where lngOperatorID = m.lngOperatorID)" & AppendColName("ICMaker")
            sSQL &= vbCrLf & " FROM ItemActivity m"
            sSQL &= vbCrLf & "  inner join ItemActivityDetail b on m.lngActivityID = b.lngActivityID"
            sSQL &= vbCrLf & " Where m.intYear = " & CurrentRowItem.Year
            sSQL &= vbCrLf & " and m.bytPeriod between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod
            sSQL &= vbCrLf & " and m.blnIsVoid=0"
            ' Receipt types 8 and 20 are left out of the general document list. TransferIC_Buy
            ' admits type 8 and TransferIC_Sale admits type 20, each within its own receipt kind.
            sSQL &= vbCrLf & " and m.lngReceiptTypeID <> 8"
            sSQL &= vbCrLf & " and m.lngReceiptTypeID <> 20"
            ' Only documents whose receipt type belongs to receipt kinds 2, 4, 18, 6, 8 or 10 are
            ' taken, the same set that TransferICBussType exports.
            sSQL &= vbCrLf & " and m.lngReceiptTypeID in (select lngReceiptTypeID from ReceiptType where lngReceiptID in (2,4,18,6,8,10))"
            sSQL &= vbCrLf & " Order By m.lngActivityID,b.lngRowID"
        End If
        Return CurrentTransfer.TranData(sSQL)
    End Function
    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim sSQL As String = ""
        If CBool(CurrentRowItem.ExpPara.Item("ExistIC")) Then
            ' Exports purchase lines, using the same year, period-range and void filters as the
            ' document list. It is limited to receipt kind 2, and to documents that are receipt
            ' type 8 or have an invoice type other than '0'.
            sSQL = "SELECT m.lngActivityID" & AppendColName("ICBuyID")
            sSQL &= vbCrLf & ",m.strDate" & AppendColName("ICBuyDate")
            ' The category text joins the activity type name and an invoice label with '-'.
            ' strInvoiceType '1' to '7' map to seven fixed labels and any other value to '其它', so
            ' type name A with invoice type '3' gives 'A-营业税发票'.
            sSQL &= vbCrLf & ",a.strActivityTypeName + '-' + " & SQLOperator.GetSQLCase(CurrentMainConfig.DataBaseType, "m.strInvoiceType='1'", "'增殖税专用发票'", "m.strInvoiceType='2'", "'增殖税普通发票'", "m.strInvoiceType='3'", "'营业税发票'", "m.strInvoiceType='4'", "'运输发票'", "m.strInvoiceType='5'", "'免税农副产品收购凭证'", "m.strInvoiceType='6'", "'废旧物资收购凭证'", "m.strInvoiceType='7'", "'收据'", "'其它'") & AppendColName("ICBuyCate")
            sSQL &= vbCrLf & ",m.strReceiptNO + format(m.lngReceiptNO,'0000')" & AppendColName("ICListNO")
            sSQL &= vbCrLf & ",m.strInvoiceNumber" & AppendColName("ICInvoice")
            sSQL &= vbCrLf & ",c.strCustomerName" & AppendColName("ICCustomer")
            sSQL &= vbCrLf & ",y.strCurrencyName" & AppendColName("ICCurrency")
            sSQL &= vbCrLf & ",m.dblRate" & AppendColName("ICExchangeRate")
            sSQL &= vbCrLf & ",i.strItemCode" & AppendColName("ICItemCode")
            sSQL &= vbCrLf & ",b.dblQuantity" & AppendColName("ICQty")
            sSQL &= vbCrLf & ",u.strUnitName" & AppendColName("ICUnit")
            sSQL &= vbCrLf & ",b.dblCurrPriceTax" & AppendColName("ICPrice")
            ' ICAmount is the tax-inclusive line total, amount plus tax, in line with ICHasTax
            ' fixed at 1. The tax rate is stored as a fraction, so a dblPurchaseTaxRate of 13
            ' becomes 0.13.
            sSQL &= vbCrLf & ",b.dblCurrAmount+b.dblCurrTaxAmount" & AppendColName("ICAmount")
            sSQL &= vbCrLf & ",1" & AppendColName("ICHasTax")
            sSQL &= vbCrLf & ",t.dblPurchaseTaxRate/100" & AppendColName("ICTaxRate")
            sSQL &= vbCrLf & ",b.dblCurrTaxAmount" & AppendColName("ICTaxAmount")
            sSQL &= vbCrLf & ",m.strNote" & AppendColName("ICMemo")
            sSQL &= vbCrLf & ",s.strReceiptNO + format(s.lngReceiptNO,'0000')" & AppendColName("ICBefListNO")
            sSQL &= vbCrLf & ",o.strOperatorName" & AppendColName("ICMaker")
            sSQL &= vbCrLf & " FROM (((((((((ItemActivity m"
            sSQL &= vbCrLf & "  inner join ItemActivityDetail b on m.lngActivityID = b.lngActivityID"
            sSQL &= vbCrLf & ") inner join ActivityType a on m.lngActivityTypeID=a.lngActivityTypeID"
            sSQL &= vbCrLf & ") inner join ReceiptType r on m.lngReceiptTypeID=r.lngReceiptTypeID"
            sSQL &= vbCrLf & ") inner join Item i on b.lngItemID=i.lngItemID"
            sSQL &= vbCrLf & ") left  join Customer c on m.lngCustomerID=c.lngCustomerID"
            sSQL &= vbCrLf & ") left  join Operator o on m.lngOperatorID=o.lngOperatorID"
            sSQL &= vbCrLf & ") left  join Tax t on b.lngTaxID=t.lngTaxID"
            sSQL &= vbCrLf & ") left  join ItemUnit u on b.lngUnitID=u.lngUnitID"
            sSQL &= vbCrLf & ") left  join Currencys y on m.lngCurrencyID = y.lngCurrencyID"
            ' ItemActivity is joined a second time, as s, through lngSourceActivityID so the
            ' source document's number can be exported as ICBefListNO. A document without a source
            ' gets NULL there.
            sSQL &= vbCrLf & ") left  join ItemActivity s on m.lngSourceActivityID=s.lngActivityID"
            sSQL &= vbCrLf & " Where m.intYear = " & CurrentRowItem.Year
            sSQL &= vbCrLf & " and m.bytPeriod between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod
            sSQL &= vbCrLf & " and m.blnIsVoid=0"
            sSQL &= vbCrLf & " and r.lngReceiptID = 2"
            sSQL &= vbCrLf & " and (m.lngReceiptTypeID=8 or m.strInvoiceType<>'0')"
            sSQL &= vbCrLf & " Order By m.lngActivityID,b.lngRowID"
        End If
        Return CurrentTransfer.TranData(sSQL)
    End Function
    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim sSQL As String = ""
        If CBool(CurrentRowItem.ExpPara.Item("ExistIC")) Then
            ' Mirrors TransferIC_Buy, using receipt kind 4 and receipt type 20 in place of 2 and
            ' 8. The columns and joins are otherwise the same, including the tax rate taken from
            ' the Tax table's dblPurchaseTaxRate.
            sSQL = "SELECT m.lngActivityID" & AppendColName("ICSaleID")
            sSQL &= vbCrLf & ",m.strDate" & AppendColName("ICSaleDate")
            sSQL &= vbCrLf & ",a.strActivityTypeName + '-' + " & SQLOperator.GetSQLCase(CurrentMainConfig.DataBaseType, "m.strInvoiceType='1'", "'增殖税专用发票'", "m.strInvoiceType='2'", "'增殖税普通发票'", "m.strInvoiceType='3'", "'营业税发票'", "m.strInvoiceType='4'", "'运输发票'", "m.strInvoiceType='5'", "'免税农副产品收购凭证'", "m.strInvoiceType='6'", "'废旧物资收购凭证'", "m.strInvoiceType='7'", "'收据'", "'其它'") & AppendColName("ICSaleCate")
            sSQL &= vbCrLf & ",m.strReceiptNO + format(m.lngReceiptNO,'0000')" & AppendColName("ICListNO")
            sSQL &= vbCrLf & ",m.strInvoiceNumber" & AppendColName("ICInvoice")
            sSQL &= vbCrLf & ",c.strCustomerName" & AppendColName("ICCustomer")
            sSQL &= vbCrLf & ",y.strCurrencyName" & AppendColName("ICCurrency")
            sSQL &= vbCrLf & ",m.dblRate" & AppendColName("ICExchangeRate")
            sSQL &= vbCrLf & ",i.strItemCode" & AppendColName("ICItemCode")
            sSQL &= vbCrLf & ",b.dblQuantity" & AppendColName("ICQty")
            sSQL &= vbCrLf & ",u.strUnitName" & AppendColName("ICUnit")
            sSQL &= vbCrLf & ",b.dblCurrPriceTax" & AppendColName("ICPrice")
            sSQL &= vbCrLf & ",b.dblCurrAmount+b.dblCurrTaxAmount" & AppendColName("ICAmount")
            sSQL &= vbCrLf & ",1" & AppendColName("ICHasTax")
            sSQL &= vbCrLf & ",t.dblPurchaseTaxRate/100" & AppendColName("ICTaxRate")
            sSQL &= vbCrLf & ",b.dblCurrTaxAmount" & AppendColName("ICTaxAmount")
            sSQL &= vbCrLf & ",m.strNote" & AppendColName("ICMemo")
            sSQL &= vbCrLf & ",s.strReceiptNO + format(s.lngReceiptNO,'0000')" & AppendColName("ICBefListNO")
            sSQL &= vbCrLf & ",o.strOperatorName" & AppendColName("ICMaker")
            sSQL &= vbCrLf & " FROM (((((((((ItemActivity m"
            sSQL &= vbCrLf & "  inner join ItemActivityDetail b on m.lngActivityID = b.lngActivityID"
            sSQL &= vbCrLf & ") inner join ActivityType a on m.lngActivityTypeID=a.lngActivityTypeID"
            sSQL &= vbCrLf & ") inner join ReceiptType r on m.lngReceiptTypeID=r.lngReceiptTypeID"
            sSQL &= vbCrLf & ") inner join Item i on b.lngItemID=i.lngItemID"
            sSQL &= vbCrLf & ") left  join Customer c on m.lngCustomerID=c.lngCustomerID"
            sSQL &= vbCrLf & ") left  join Operator o on m.lngOperatorID=o.lngOperatorID"
            sSQL &= vbCrLf & ") left  join Tax t on b.lngTaxID=t.lngTaxID"
            sSQL &= vbCrLf & ") left  join ItemUnit u on b.lngUnitID=u.lngUnitID"
            sSQL &= vbCrLf & ") left  join Currencys y on m.lngCurrencyID = y.lngCurrencyID"
            sSQL &= vbCrLf & ") left  join ItemActivity s on m.lngSourceActivityID=s.lngActivityID"
            sSQL &= vbCrLf & " Where m.intYear = " & CurrentRowItem.Year
            sSQL &= vbCrLf & " and m.bytPeriod between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod
            sSQL &= vbCrLf & " and m.blnIsVoid=0"
            sSQL &= vbCrLf & " and r.lngReceiptID = 4"
            sSQL &= vbCrLf & " and (m.lngReceiptTypeID=20 or m.strInvoiceType<>'0')"
            sSQL &= vbCrLf & " Order By m.lngActivityID,b.lngRowID"
        End If
        Return CurrentTransfer.TranData(sSQL)
    End Function
    Protected Overrides Function TransferWage() As Boolean
        Dim sSQL As String = ""
        ' Lists the Salary columns of type DOUBLE exposed by view 63. Each one is exported as a
        ' separate wage item in its own batch.
        sSQL = " SELECT DISTINCT lngViewFieldID ,strViewFieldDesc, strFieldName"
        sSQL &= vbCrLf & " From ViewField"
        sSQL &= vbCrLf & " WHERE lngViewID =63 "
        sSQL &= vbCrLf & " and UCase(strTableName)='SALARY'"
        sSQL &= vbCrLf & " and UCase(strFieldType)='DOUBLE'"
        CurrentRowItem.ItemConn.CommandText = sSQL
        Dim DatdC As DataTable = CurrentRowItem.ItemConn.GetDataTable
        ' Runs one query per salary field, each giving one row per employee and salary list in the
        ' period range. TranData gets False for the first field and True for the rest, and the
        ' method returns True regardless.
        If DatdC.Rows.Count > 0 Then
            For i As Integer = 0 To DatdC.Rows.Count - 1
                Dim lngViewFieldID As Long = Common.FormatValue(DatdC.Rows(i).Item(0), iDataFormat.Number, Nothing, -1)
                Dim strViewFieldDesc As String = Common.FormatValue(DatdC.Rows(i).Item(1), iDataFormat.String, Nothing, -1)
                ' The field name is uppercased and its 'SALARY.' table prefix replaced with the
                ' alias d, so 'Salary.dblBase' becomes 'd.DBLBASE', which Access resolves without
                ' regard to case.
                Dim strFieldName As String = Replace(UCase(Common.FormatValue(DatdC.Rows(i).Item(2), iDataFormat.String, Nothing, -1)), "SALARY.", "d.")
                sSQL = ""
                ' WageMonth is characters 6 and 7 of strDate, which is the month when the date
                ' text is laid out as yyyy-mm-dd: 'yyyy-07-15' gives '07'.
                sSQL &= vbCrLf & " select mid(s.strDate,6,2)" & AppendColName("WageMonth")
                sSQL &= vbCrLf & ",e.strEmployeeCode" & AppendColName("UserCode")
                sSQL &= vbCrLf & ",e.strEmployeeName" & AppendColName("UserName")
                sSQL &= vbCrLf & ",t.strEmployeeTypeName" & AppendColName("UserType")
                sSQL &= vbCrLf & ",d.blnIsPersonTax" & AppendColName("HasTax")
                ' The field description goes into the SQL as a quoted literal. Any single quote
                ' inside it is doubled, so a description containing an apostrophe stays one
                ' literal.
                sSQL &= vbCrLf & ",'" & Replace(strViewFieldDesc, "'", "''") & "'" & AppendColName("ItemName")
                sSQL &= vbCrLf & "," & strFieldName & AppendColName("ItemValue")
                sSQL &= vbCrLf & ",f.lngSalaryFieldNO"
                sSQL &= vbCrLf & " from Salary d"
                sSQL &= vbCrLf & ",SalaryList s"
                sSQL &= vbCrLf & ",SalaryField f"
                sSQL &= vbCrLf & ",Employee e"
                sSQL &= vbCrLf & ",EmployeeType t"
                ' The month bounds are quoted, so periods 3 to 5 give "between '3' and '5'"; the
                ' year is matched as a number.
                sSQL &= vbCrLf & " where month(s.strDate) between '" & CurrentRowItem.BegPeriod & "' and '" & CurrentRowItem.EndPeriod & "'"
                sSQL &= vbCrLf & " and year(s.strDate) = " & CurrentRowItem.Year
                sSQL &= vbCrLf & " and d.lngSalaryListID = s.lngSalaryListID"
                sSQL &= vbCrLf & " and d.lngSalaryListID = f.lngSalaryListID"
                sSQL &= vbCrLf & " and d.lngEmployeeID = e.lngEmployeeID"
                sSQL &= vbCrLf & " and d.lngEmployeeTypeID = t.lngEmployeeTypeID"
                sSQL &= vbCrLf & " and f.lngViewFieldID = " & lngViewFieldID
                sSQL &= vbCrLf & " order by 1,2,3,4,5,6"
                CurrentTransfer.TranData(sSQL, i > 0)
            Next
        Else
            CurrentTransfer.TranData(sSQL)
        End If
        Return True
    End Function
    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim sSQL As String = ""
        ' Fixed-asset categories are exported flat: every FIXEDTYPE row becomes a top-level detail
        ' entry with an empty parent.
        sSQL = "select strFixedTypeCode" & AppendColName("FACode")
        sSQL &= vbCrLf & ",strFixedTypeName" & AppendColName("FAName")
        sSQL &= vbCrLf & ",''" & AppendColName("FAParent")
        sSQL &= vbCrLf & ",1" & AppendColName("FALevel")
        sSQL &= vbCrLf & ",1" & AppendColName("FAIsDetail")
        sSQL &= vbCrLf & " from FIXEDTYPE"
        sSQL &= vbCrLf & " order by 1"

        Return CurrentTransfer.TranData(sSQL)
    End Function
    Protected Overrides Function TransferFA_Card() As Boolean
        Dim sSQL As String = ""
        ' One row per asset card. FIXEDALTER is joined twice on the card's creating change record,
        ' as b for the date and as e for method, life and amounts, so both aliases point to the
        ' same row.
        sSQL = "select t.strFixedTypeCode" & AppendColName("FACate")
        sSQL &= vbCrLf & ",c.strFixedCardCode" & AppendColName("FACardNO")
        sSQL &= vbCrLf & ",c.strFixedCode" & AppendColName("FACode")
        sSQL &= vbCrLf & ",c.strFixedName" & AppendColName("FAName")
        sSQL &= vbCrLf & ",c.strFixedStyle" & AppendColName("FAModel")
        sSQL &= vbCrLf & ",''" & AppendColName("FAUnit")
        sSQL &= vbCrLf & ",1" & AppendColName("FAQty")
        sSQL &= vbCrLf & ",b.strDate" & AppendColName("FADate")
        ' Switch maps method codes '1' to '6' to fixed labels. Access's Switch returns NULL when
        ' no condition is true, so any other code gives a NULL method.
        sSQL &= vbCrLf & ",Switch( "
        sSQL &= vbCrLf & " e.strDepreciationMethod='1' ,'不计提折旧'"
        sSQL &= vbCrLf & ",e.strDepreciationMethod='2' ,'平均年限法'"
        sSQL &= vbCrLf & ",e.strDepreciationMethod='3' ,'工作量法'"
        sSQL &= vbCrLf & ",e.strDepreciationMethod='4' ,'双倍余额递减法'"
        sSQL &= vbCrLf & ",e.strDepreciationMethod='5' ,'年数总和法'"
        sSQL &= vbCrLf & ",e.strDepreciationMethod='6' ,'分类折旧法')" & AppendColName("FADeprMethod")
        ' Service life is converted to months: an intUseAge of 5 gives 60.
        sSQL &= vbCrLf & ",e.intUseAge*12" & AppendColName("FAYear")
        sSQL &= vbCrLf & ",e.dblAmount" & AppendColName("FAOrgValue")
        sSQL &= vbCrLf & ",e.dblDeprection" & AppendColName("FASumDepr")
        ' FARate is net worth over original value, and a zero original value gives 0: 8000 over
        ' 10000 gives 0.8. FX_AssetValue is original value minus accumulated depreciation, so
        ' 10000 − 2000 gives 8000.
        sSQL &= vbCrLf & ",iif(e.dblAmount=0 ,0 ,e.dblNetWorth/e.dblAmount )" & AppendColName("FARate")
        sSQL &= vbCrLf & ",c.strStartDate" & AppendColName("FX_WUseMonths")
        sSQL &= vbCrLf & ",c.intStartPeriod" & AppendColName("FX_DeprMonths")
        sSQL &= vbCrLf & ",e.dblAmount - e.dblDeprection" & AppendColName("FX_AssetValue")
        sSQL &= vbCrLf & ",0" & AppendColName("FX_AssetDecPreValueT")
        sSQL &= vbCrLf & ",acc1.strAccountName" & AppendColName("FX_AssetCheckAcct")
        sSQL &= vbCrLf & ",acc2.strAccountName" & AppendColName("FX_DeprSumCheckAcctv")
        sSQL &= vbCrLf & "  from ((((FIXEDCARD c"
        sSQL &= vbCrLf & "left join  FIXEDTYPE t on    c.lngFixedTypeID = t.lngFixedTypeID )"
        sSQL &= vbCrLf & "left join  FIXEDALTER b on    c.lngCreateFixedAlterID = b.lngFixedAlterID )"
        sSQL &= vbCrLf & " left join  FIXEDALTER e on    c.lngCreateFixedAlterID = e.lngFixedAlterID)"
        sSQL &= vbCrLf & " Left  Join Account acc1 on c.lngFixedAccountID=acc1.lngAccountID  )"
        sSQL &= vbCrLf & " Left  Join Account acc2 on c.lngDeprectionAccountID=acc2.lngAccountID  "
        sSQL &= vbCrLf & " order by 1,2"

        Return CurrentTransfer.TranData(sSQL)
    End Function
    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim sSQL As String = ""
        ' One row per card per period in the selected range, dated with that period's end date
        ' from AccountPeriod.
        sSQL = "select b.bytPeriod" & AppendColName("FAPeriod")
        sSQL &= vbCrLf & ",p.strEndDate" & AppendColName("FADate")
        sSQL &= vbCrLf & ",c.strFixedCardCode" & AppendColName("FACardNo")
        sSQL &= vbCrLf & ",b.dblCalcAmount" & AppendColName("FABegOrgValue")
        ' The period rate is this period's depreciation over the computed base, and a zero base
        ' gives 0: 50 over 10000 gives 0.005.
        sSQL &= vbCrLf & ",iif(b.dblCalcAmount=0 ,0 ,b.dblDeprection/b.dblCalcAmount)" & AppendColName("FACurRate")
        sSQL &= vbCrLf & ",b.dblDeprection" & AppendColName("FACurDepr")
        sSQL &= vbCrLf & ",''" & AppendColName("FAGroup")
        sSQL &= vbCrLf & ",''" & AppendColName("FAGroupNum")
        sSQL &= vbCrLf & " from FixedBalance b"
        sSQL &= vbCrLf & " ,FIXEDCARD c"
        sSQL &= vbCrLf & " ,AccountPeriod p"
        ' The comma joins act as inner joins, so a balance row whose card, or whose year and
        ' period, has no matching record is dropped. Rows are ordered by period, then card code.
        sSQL &= vbCrLf & " where c.lngFixedCardID = b.lngFixedCardID"
        sSQL &= vbCrLf & " and p.intYear = b.intYear"
        sSQL &= vbCrLf & " and p.bytPeriod = b.bytPeriod"
        sSQL &= vbCrLf & " and b.intYear = " & CurrentRowItem.Year
        sSQL &= vbCrLf & " and b.bytPeriod between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod
        sSQL &= vbCrLf & " order by 1,3"
        Return CurrentTransfer.TranData(sSQL)
    End Function

End Class
