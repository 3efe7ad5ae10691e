' Reads an Access-based general ledger and feeds its contents to the Std.LibFinCollect transfer
' pipeline as SQL strings. The ledger is reached either through a master database that lists
' companies or through a single data file. Initial registers the file filters and the tables each
' service needs, and InstallResults and AutoGet locate the install folder and the master file.
' GetAccounts turns every company into a FinRowItem with its own provider, start period and
' current period. GetYears and the Transfer overrides then build Access SQL from CurrentRowItem's
' year and period range and hand it to CurrentTransfer.TranData. Whether ConnectParamter.DataBase
' ends in ".sys" picks the branch in GetAccounts, in the period lookup and in TransferBalance
' alike.
Imports Core
Imports Core.Enums
Imports Extend
Imports System.Data.OleDb
Imports System.IO
''' <summary>
''' Every Transfer override returns the Boolean from CurrentTransfer.TranData. TransferBalanceFull
''' is the only one that calls it several times, and it stops at the first False.
''' </summary>
Public Class AY5xACC
    Inherits Std.LibFinCollect


#Region " 模块初始化及检测 "
    '20091117
    '20100902 修改zhgs=3的数量核算
    Protected Overrides Sub Initial()
        ' Every query below uses Access SQL functions such as iif, isnull, val, left and top, so
        ' this setting has to stay in step with them.
        Me.CurrentMainConfig.DataBaseType = DataProvider.DbCate.Access
        ' The first filter matches the master file by its exact name and the second matches any
        ' .mdb. GetAccounts tells the two apart by checking whether the chosen path ends in
        ' ".sys".
        Me.CurrentMainConfig.ConnectParamter.SearchFilters.Add(New Std.SearchFilter("安易帐套文件", "anyisys.sys", False))
        Me.CurrentMainConfig.ConnectParamter.SearchFilters.Add(New Std.SearchFilter("安易数据文件 (*.mdb)", "*.mdb", False))

        ' Each checker pairs a service with a table it reads. The Account_Bal_Get entries name the
        ' balance tables and dimension masters that TransferBalance joins, so the two lists line
        ' up.
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Enums.ServiceType.Account_Info_Get, "a_km"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Enums.ServiceType.Account_Bal_Get, "a_kmye"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Enums.ServiceType.Account_Bal_Get, "a_km"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Enums.ServiceType.Account_Bal_Get, "a_wlye"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Enums.ServiceType.Account_Bal_Get, "a_wl"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Enums.ServiceType.Account_Bal_Get, "a_bmye"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Enums.ServiceType.Account_Bal_Get, "a_bm"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Enums.ServiceType.Account_Bal_Get, "a_xmye"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Enums.ServiceType.Account_Bal_Get, "a_xm"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Enums.ServiceType.Account_Bal_Get, "a_bmwl"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Enums.ServiceType.Account_Bal_Get, "a_bmxm"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Enums.ServiceType.Account_Bal_Get, "a_xmwl"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Enums.ServiceType.Account_Blc_Get, "a_kmye"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Enums.ServiceType.Account_Blc_Get, "a_km"))


        ' a_qj is the period table read by GetYears and by the period lookup in GetAccounts.
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Enums.ServiceType.Period_Get, "a_qj"))
        ' a_bm, a_wl and a_xm are the three sources that TransferProject and TransferProjectType
        ' union under the type codes D, C and P.
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Enums.ServiceType.Project_Get, "a_bm"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Enums.ServiceType.Project_Get, "a_wl"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Enums.ServiceType.Project_Get, "a_xm"))

        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Enums.ServiceType.ProjectType_Get, "a_bm"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Enums.ServiceType.ProjectType_Get, "a_wl"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Enums.ServiceType.ProjectType_Get, "a_xm"))
        ' The voucher head and body tables are the pair that TransferVoucher joins on pzh, yr and
        ' mon.
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Enums.ServiceType.Voucher_Get, "a_pzHead"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Enums.ServiceType.Voucher_Get, "a_pzBody"))

    End Sub
#End Region

#Region " 自动检测及安装部分 "

    ''' <summary>
    ''' Takes the folder in CurrentSearchResult.Parameter and appends the master file name. It
    ''' stores the full path as the connection database only when that file exists, so an empty
    ''' folder or a missing file leaves DataBase as it was. The Boolean result is False on every
    ''' path.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean
        Dim bln As Boolean = False
        Dim fp As String = Me.CurrentSearchResult.Parameter
        If Not Common.CheckEmpty(fp) Then
            fp += "\" & "anyisys.sys"
            If File.Exists(fp) Then
                Me.CurrentMainConfig.ConnectParamter.DataBase = fp
            End If
        End If
        bln = False
        Return bln
    End Function

    '由于缺少文档,未实验,如需使用请改为1.先查询注册表.2判断固定路径及名称组3启动时获取
    Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of Std.SearchParameter)
        Dim t_List As System.Collections.Generic.List(Of Std.SearchParameter) = Nothing

        Dim d As New List(Of Std.SearchParameter)
        Dim SII As New Hashtable
        Dim ITP As New ArrayList
        Dim sKeys As String
        Dim strTemp As String
        sKeys = ""
        strTemp = ""
        ' The shortcut is looked for first under the fixed all-users Start Menu path and then
        ' under the current user's Programs folder. In both cases xGetPath reduces its target to
        ' the containing folder.
        strTemp = "C:\ProgramData\Microsoft\Windows\Start Menu\Programs\安易财务V5E\总账.lnk"
        If File.Exists(strTemp) Then
            strTemp = Lnkrder(strTemp)
            strTemp = xGetPath(strTemp)
        Else
            strTemp = Environment.GetFolderPath(Environment.SpecialFolder.Programs) & "\安易财务V5E\总账.lnk"
            If File.Exists(strTemp) Then
                strTemp = Lnkrder(strTemp)
                strTemp = xGetPath(strTemp)
            Else
                ' With neither shortcut present the function leaves without setting a result, so
                ' the caller receives Nothing rather than an empty list.
                Exit Function
            End If
            'C:\ProgramData\Microsoft\Windows\Start Menu\Programs\安易财务V5E\总账3.70.lnk
        End If
        ' Exactly one search parameter is returned, pairing a fixed label with the folder that
        ' holds the shortcut's target.
        sKeys = "安易财务V5@(Access)"
        d.Add(New Std.SearchParameter(sKeys, strTemp))
        Return d
    End Function
    ''' <summary>
    ''' Returns the text before the last backslash, after dropping one trailing backslash. Example:
    ''' "D:\App\bin\gl.exe" has 17 characters and the first backslash of its reverse is at position
    ''' 7, so Left(…, 10) gives "D:\App\bin". Input without any backslash gives an empty string, and
    ''' so does "D:\" once it is trimmed to "D:".
    ''' </summary>
    Private Function xGetPath(ByVal sPath As String) As String
        Dim sx As String = ""  '暂存路径

        If Strings.Right(sPath, 1) = "\" Then
            sPath = Strings.Left(sPath, Strings.Len(sPath) - 1)
        End If
        If InStr(1, sPath, "\", CompareMethod.Binary) = 0 Then
            sx = ""
        Else
            sx = Strings.Left(sPath, Strings.Len(sPath) - InStr(1, StrReverse(sPath), "\", CompareMethod.Binary))
        End If
        Return sx
    End Function
    '安易的快捷方式实际上是一个安易执行文件
    '路径C:\ProgramData\Microsoft\Windows\Start Menu\Programs\安易财务V5A
    Shared Function Lnkrder(ByVal LnkPath As String) As String
        ' Returns an empty string when the file is missing or its name does not end in ".lnk".
        ' Otherwise it asks the script shell COM object for the shortcut's target through late
        ' binding, and any COM failure is rethrown to the caller.
        Lnkrder = ""
        If File.Exists(LnkPath) = False Or Microsoft.VisualBasic.Strings.Right(LnkPath, 4) <> ".lnk" Then
            Exit Function
        End If
        Dim WSH As Object
        Dim MyShortcut As Object
        Try
            WSH = CreateObject("wscript.shell")
            MyShortcut = WSH.CreateShortcut(LnkPath)
            Lnkrder = MyShortcut.targetpath
        Catch ex As Exception
            Throw
        End Try
    End Function


#End Region

#Region " 年度期间账套 "

    ''' <summary>
    ''' Builds one FinRowItem per company. A ".sys" path is treated as the master database listing
    ''' companies in a_dwdm, and any other path as a data file whose companies sit in a_dw. In both
    ''' cases a non-database load replaces the query with a one-row table made from the file name.
    ''' Every row gets its own provider, its period range from the period lookup and its data path
    ''' in ExpPara("path"), and rows whose lookup returns 0 are left out.
    ''' </summary>
    Protected Overrides Function GetAccounts() As System.Collections.Generic.List(Of Std.FinRowItem)
        Dim datalist As New List(Of Std.FinRowItem)
        Dim vdt
        Dim strSQL As String = ""
        Dim filename As String
        filename = Me.CurrentMainConfig.ConnectParamter.DataBase

        ' An empty database path ends the function with no list at all. Callers therefore get
        ' Nothing here, but an empty list when every company is skipped.
        If Common.CheckEmpty(filename) Then
            Exit Function
        Else
            ' MainConn is rebuilt from the selected file before anything is read. The company
            ' query below runs on it, and TransferBalance later reads a_dwdm through the same
            ' MainConn.
            Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.AllFile, filename)
            If filename.EndsWith(".sys") Then
                '通过帐套文件获取mdb文件路径
                If Me.AccountLoadCate = Std.StdEnum.LoadCate.DataBase Then
                    ' The loop reads this result by position: 0 code, 1 name, 2 company name (dwmc
                    ' again), 3 qyqj and 4 the data file path. The path is built in SQL from the
                    ' master file's folder, with single quotes doubled so the literal stays valid.
                    ' For folder "D:\Acc" and dwdm "001" it is "D:\Acc\data\001\data.mdb".
                    strSQL = "SELECT dwdm"
                    strSQL &= vbCrLf & ",dwmc"
                    strSQL &= vbCrLf & ",dwmc "
                    strSQL &= vbCrLf & ",qyqj"
                    strSQL &= vbCrLf & ",'" & xGetPath(filename).Replace("'", "''") & "\data\' + dwdm + '\data.mdb'"
                    strSQL &= vbCrLf & " FROM a_dwdm "
                    strSQL &= vbCrLf & " ORDER BY 1"

                    Me.CurrentMainConfig.MainConn.CommandText = strSQL
                    vdt = Me.CurrentMainConfig.MainConn.GetDataTable
                Else
                    ' The one-row table keeps its five columns in the same order as the query,
                    ' because the loop reads them by index. Its path column is the opened file
                    ' itself.
                    If Not File.Exists(filename) Then Exit Function
                    Dim dt1 As New DataTable
                    dt1.Columns.Add("Fcode")
                    dt1.Columns.Add("Fname")
                    dt1.Columns.Add("FAisName")
                    dt1.Columns.Add("FAisYear")
                    dt1.Columns.Add("FFullPath")
                    Dim row1 As DataRow = dt1.NewRow
                    row1("Fcode") = String.Format("000", 1)
                    row1("Fname") = FileOperator.GetFileNameWOExt(filename)
                    row1("FAisYear") = ""
                    row1("FAisName") = FileOperator.GetFileNameWOExt(filename)
                    row1("FFullPath") = filename
                    dt1.Rows.Add(row1)
                    vdt = dt1
                End If
                ' vdt is declared without a type, so this check and the row access in the loop are
                ' late-bound.
                If Common.CheckEmpty(vdt) Then
                    '账套信息获取失败!
                    Exit Function
                Else
                    Dim i As Integer
                    Dim fr As Std.FinRowItem
                    For i = 0 To vdt.Rows.Count - 1
                        fr = New Std.FinRowItem
                        fr.Code = vdt.Rows(i)(0)
                        fr.Name = vdt.Rows(i)(1)
                        fr.CompanyName = vdt.Rows(i)(2)
                        Dim d As DataProvider

                        ' Each company gets its own provider, created from MainConn for the path
                        ' in column 4. It becomes fr.ItemConn, which GetYears later queries.
                        d = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.AllFile, vdt.Rows(i)(4).ToString.Trim)
                        ' qyqj is read as yyyymm: "200904" gives year "2009" and month "04". A
                        ' value shorter than six characters leaves both unset here, and the
                        ' period lookup below then skips this company.
                        Dim qyqj As String = Core.Common.FormatValue(vdt.rows(i)(3), iDataFormat.String).ToString
                        If qyqj.Length >= 6 Then
                            fr.AcctInfo_UseYear = qyqj.Substring(0, 4)
                            fr.AcctInfo_UseMonth = qyqj.Substring(4, 2)
                        End If
                        '取当前数据库设置
                        If Me.OnGetKingDeeOption(d, _
                        fr.AcctInfo_UseYear, fr.AcctInfo_UseMonth, fr.AcctInfo_CurrentYear, fr.AcctInfo_CurrentMonth, _
                        Core.Common.FormatValue(vdt.Rows(i).Item(3), iDataFormat.String)) = 0 Then
                            '数据库设置获取失败，请检查数据库(账号) 
                            Continue For
                        End If

                        ' Reaching this line means the lookup returned 1. The four period values
                        ' were passed ByRef, so they now hold what the lookup assigned, replacing
                        ' the year and month set from qyqj above.
                        fr.ExpPara.Add("path", vdt.Rows(i)(4).ToString.Trim)
                        fr.ItemConn = d

                        datalist.Add(fr)
                    Next
                End If
            Else
                ' Here the opened file itself holds the company table. Every row's path points at
                ' data.mdb in the same folder as the opened file, and column 3 is the constant 1,
                ' which this branch never reads.
                If Me.AccountLoadCate = Std.StdEnum.LoadCate.DataBase Then
                    strSQL = "SELECT dwdm"
                    strSQL &= vbCrLf & ",dwmc"
                    strSQL &= vbCrLf & ",dwmc "
                    strSQL &= vbCrLf & ",1"
                    strSQL &= vbCrLf & ",'" & xGetPath(filename).Replace("'", "''") & "\data.mdb'"
                    strSQL &= vbCrLf & " FROM a_dw "
                    strSQL &= vbCrLf & " ORDER BY 1"
                    Me.CurrentMainConfig.MainConn.CommandText = strSQL
                    vdt = Me.CurrentMainConfig.MainConn.GetDataTable
                Else
                    If Not File.Exists(filename) Then Exit Function
                    Dim dt1 As New DataTable
                    dt1.Columns.Add("Fcode")
                    dt1.Columns.Add("Fname")
                    dt1.Columns.Add("FAisName")
                    dt1.Columns.Add("FAisYear")
                    dt1.Columns.Add("FFullPath")
                    Dim row1 As DataRow = dt1.NewRow
                    row1("Fcode") = String.Format("000", 1)
                    row1("Fname") = FileOperator.GetFileNameWOExt(filename)
                    row1("FAisYear") = ""
                    row1("FAisName") = FileOperator.GetFileNameWOExt(filename)
                    row1("FFullPath") = filename
                    dt1.Rows.Add(row1)
                    vdt = dt1
                End If
                If Common.CheckEmpty(vdt) Then
                    '账套信息获取失败
                    Exit Function
                Else
                    Dim i As Integer
                    Dim fr As Std.FinRowItem
                    For i = 0 To vdt.Rows.Count - 1
                        fr = New Std.FinRowItem
                        fr.Code = vdt.Rows(i)(0)
                        fr.Name = vdt.Rows(i)(1)
                        fr.CompanyName = vdt.Rows(i)(2)
                        Dim d As DataProvider

                        d = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.AllFile, vdt.Rows(i)(4).ToString.Trim)

                        ' An empty string is passed as qyqj because the lookup picks its branch
                        ' from the configured path, not from this argument. For a non-".sys" path
                        ' it reads the start period from a_qj instead.
                        If OnGetKingDeeOption(d, fr.AcctInfo_UseYear, fr.AcctInfo_UseMonth, fr.AcctInfo_CurrentYear, fr.AcctInfo_CurrentMonth, "") = 0 Then
                            '数据库设置获取失败，请检查数据库(账号) 
                            Continue For
                        End If
                        fr.ExpPara.Add("path", vdt.Rows(i)(4).ToString.Trim)
                        fr.ItemConn = d

                        datalist.Add(fr)
                    Next
                End If
            End If
        End If
        ' The list may be empty when every company's lookup failed.
        Return datalist
    End Function
    ''' <summary>
    ''' Fills the start and current year and period for one company and returns 1. It returns 0 when
    ''' the work throws or when a repeated read comes back blank. All four outputs are zeroed first,
    ''' so a failure leaves them at 0. The branch follows the configured database path: ".sys" takes
    ''' the start from str (yyyymm) and the current period from a_qj, while any other path takes
    ''' both from a_qj in db.
    ''' </summary>
    Private Function OnGetKingDeeOption(ByVal db As DataProvider, _
    ByRef FStartYear As Integer, ByRef FStartPeriod As Integer, _
    ByRef FCurrYear As Integer, ByRef FCurrPeriod As Integer, str As String) _
    As Integer
        '20091117
        Dim x As Integer = 0
        Dim ny As String = ""
        Dim ny24 As String = ""
        Dim filename As String
        filename = Me.CurrentMainConfig.ConnectParamter.DataBase
        Try
            FStartYear = 0
            FStartPeriod = 0
            FCurrYear = 0
            FCurrPeriod = 0

            If filename.EndsWith(".sys") Then

                ' For str "200904" this gives FStartYear 2009 and FStartPeriod 4. A str shorter
                ' than six characters makes Substring throw, and the Catch turns that into a
                ' result of 0.
                FStartYear = Core.Common.FormatValue(str.Substring(0, 4), iDataFormat.Int)
                FStartPeriod = Core.Common.FormatValue(str.Substring(4, 2), iDataFormat.Int)

                db.CommandText = ""
                ' The current period is the first a_qj row with yjbz '0'. When there is none, the
                ' current period is set equal to the start period.
                db.CommandText = " select top 1 ny from a_qj where yjbz='0'"
                ny = Core.Common.FormatValue(db.GetValue, iDataFormat.String)
                If ny = "" Then
                    FCurrYear = FStartYear
                    FCurrPeriod = FStartPeriod
                Else

                    ' The same command runs a second time. A blank value here leaves the current
                    ' period at 0 and exits the Try without setting x, so GetAccounts skips the
                    ' company.
                    ny = Core.Common.FormatValue(db.GetValue, iDataFormat.String)
                    If ny = "" Then Exit Try
                    ' The value is round-tripped through an integer and its text sliced: "200907"
                    ' gives 2009 and 7, with the strings converted implicitly on assignment.
                    FCurrYear = Core.Common.FormatValue(ny, iDataFormat.Int).ToString.Substring(0, 4)
                    FCurrPeriod = Core.Common.FormatValue(ny, iDataFormat.Int).ToString.Substring(4, 2)
                End If
                x = 1
            Else
                db.CommandText = ""
                ' The earliest ny in a_qj gives the start. With no rows ny is empty, so Substring
                ' throws and the result stays 0.
                db.CommandText = " select top 1 ny from a_qj order by 1"
                ny = Core.Common.FormatValue(db.GetValue, iDataFormat.String)
                FStartYear = Core.Common.FormatValue(ny.Substring(0, 4), iDataFormat.Int)
                FStartPeriod = Core.Common.FormatValue(ny.Substring(4, 2), iDataFormat.Int)

                db.CommandText = ""
                ny = ""
                ' The earliest period with yjbz '0' becomes the current one. If there is none, the
                ' empty branch leaves the current year and period at 0 while the result is still
                ' 1.
                db.CommandText = " select top 1 ny from a_qj where yjbz='0' order by 1"
                ny = Core.Common.FormatValue(db.GetValue, iDataFormat.String)
                If ny = "" Then
                Else
                    ny = Core.Common.FormatValue(db.GetValue, iDataFormat.String)
                    If ny = "" Then Exit Try
                    FCurrYear = Core.Common.FormatValue(ny, iDataFormat.Int).ToString.Substring(0, 4)
                    FCurrPeriod = Core.Common.FormatValue(ny, iDataFormat.Int).ToString.Substring(4, 2)
                End If
                x = 1
            End If
        Catch ex As Exception
            '数据库(账套)设置获取失败，请更改账套路径以重新设置 
        End Try

        Return x
    End Function

    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function

    ''' <summary>
    ''' Lists every year from the smallest to the largest four-character prefix of ny in a_qj, read
    ''' through the current company's provider. Example: prefixes from "2008" to "2010" give 2008,
    ''' 2009 and 2010. It returns Nothing in four cases: the provider's database file does not
    ''' exist, the query returns nothing, the minimum is not positive, or the minimum exceeds the
    ''' maximum.
    ''' </summary>
    Protected Overrides Function GetYears() As System.Collections.Generic.List(Of Integer)
        Dim _dataList As New List(Of Integer)
        Dim sql As String
        ' With min and max taken over the whole table the query yields a single row, so DISTINCT
        ' and ORDER BY do not change the result.
        sql = "select distinct min(left(ny,4))"
        sql &= " ,max(left(ny,4)) "
        sql &= " from a_qj "
        sql &= " Order by 1"
        Dim dt As DataTable
        Dim i, iMin, iMax As Integer

        If File.Exists(Core.Common.FormatValue(Me.CurrentRowItem.ItemConn.ConnectStringModel.DataBase, iDataFormat.String)) Then '检查是否为单个mdb文件
            Me.CurrentRowItem.ItemConn.CommandText = sql
            dt = Me.CurrentRowItem.ItemConn.GetDataTable                        '根据SQL从MDB获取具体内容
            If Core.Common.CheckEmpty(dt) Then Exit Function                 '没有内容就退出

            iMin = Core.Common.FormatValue(dt.Rows(0)(0), iDataFormat.Int) '检查数据
            iMax = Core.Common.FormatValue(dt.Rows(0)(1), iDataFormat.Int)
            If iMin <= 0 Or iMin > iMax Then Exit Function


            For i = iMin To iMax
                _dataList.Add(i)
            Next

            If _dataList.Count > 0 Then     '没有结果,就退出
                Return _dataList      '获取结果并返回
            Else
                Exit Function
            End If
        Else
            Exit Function
        End If
    End Function
    Protected Overrides Function GetPeriods() As System.Collections.Generic.List(Of Integer)
        Return Nothing
    End Function

#End Region

#Region " 按月序时账套数据 "
    Protected Overrides Function TransferDefine() As Boolean
        Return Me.CurrentTransfer.TranData(Me.GetDefineData)
    End Function
    ''' <summary>
    ''' Period rows come from the base class's GetPeriodSQL, called with the year type and 0; this
    ''' class adds no period SQL of its own.
    ''' </summary>
    Protected Overrides Function TransferPeriod() As Boolean
        Dim bln As Boolean = False
        bln = Me.CurrentTransfer.TranData(Me.GetPeriodSQL(Enums.ePeriodType.Year, 0))
        Return bln
    End Function
    ''' <summary>
    ''' Lists every detail item of the three dimension tables for the year as flat projects: level
    ''' 1, detail, no parent. The type codes C, D and P are the ones TransferAccount writes into
    ''' AcctProjTypeCode1 to 3. The result is sorted by type, then code.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim str As String = ""
        '获取全部辅助核算
        '2用于动态设置C用于坐标定位
        str = "SELECT 'C'" & Me.AppendColName("ProjTypeCode")
        ' Only the first SELECT carries column names through AppendColName, and the later union
        ' branches take their names from it. All three branches must therefore keep the same six
        ' columns in the same order.
        str &= vbCrLf & ",wldm" & Me.AppendColName("ProjCode")
        str &= vbCrLf & ",wlmc" & Me.AppendColName("ProjName")
        str &= vbCrLf & ",''" & Me.AppendColName("ProjParentCode")
        str &= vbCrLf & ",1" & Me.AppendColName("ProjLevel")
        str &= vbCrLf & ",1" & Me.AppendColName("ProjIsDetail")
        str &= vbCrLf & " FROM a_wl"
        ' The year is concatenated without quotes, so yr is compared as a number. Only rows
        ' flagged WLMX '1' are kept, and the other two branches filter on BMMX and XMMX the same
        ' way.
        str &= vbCrLf & " where yr = " & Me.CurrentRowItem.Year
        str &= vbCrLf & " and WLMX='1'"
        str &= vbCrLf & " union all"
        str &= vbCrLf & " SELECT 'D'"
        str &= vbCrLf & ",BMDM"
        str &= vbCrLf & ",BMMC"
        str &= vbCrLf & ",''"
        str &= vbCrLf & ",1"
        str &= vbCrLf & ",1"
        str &= vbCrLf & " FROM a_bm"
        str &= vbCrLf & " where yr = " & Me.CurrentRowItem.Year
        str &= vbCrLf & " and BMMX='1'"
        str &= vbCrLf & " union all"
        str &= vbCrLf & " SELECT 'P'"
        str &= vbCrLf & ",XMDM"
        str &= vbCrLf & ",XMMC"
        str &= vbCrLf & ",''"
        str &= vbCrLf & ",1"
        str &= vbCrLf & ",1"
        str &= vbCrLf & " FROM a_xm"
        str &= vbCrLf & " where yr = " & Me.CurrentRowItem.Year
        str &= vbCrLf & " and XMMX='1'"
        str &= vbCrLf & " order by 1,2"
        Return Me.CurrentTransfer.TranData(str)
    End Function
    ''' <summary>
    ''' Each branch pairs a constant code and caption with SELECT DISTINCT. A type therefore yields
    ''' one row when its table has any row for the year, and no row when it has none.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim str As String = ""
        str = "SELECT distinct 'C'" & Me.AppendColName("ProjTypeCode")
        str &= vbCrLf & ",'往来单位'" & Me.AppendColName("ProjTypeName")
        str &= vbCrLf & " FROM a_wl"
        str &= vbCrLf & " where yr = " & Me.CurrentRowItem.Year
        str &= vbCrLf & " union all"
        str &= vbCrLf & " SELECT distinct 'D'"
        str &= vbCrLf & ",'部门核算'"
        str &= vbCrLf & " FROM a_bm"
        str &= vbCrLf & " where yr = " & Me.CurrentRowItem.Year
        str &= vbCrLf & " union all"
        str &= vbCrLf & " SELECT distinct 'P'"
        str &= vbCrLf & ",'项目核算'"
        str &= vbCrLf & " FROM a_xm"
        str &= vbCrLf & " where yr = " & Me.CurrentRowItem.Year
        str &= vbCrLf & " ORDER BY 1"

        Return Me.CurrentTransfer.TranData(str)
    End Function
    ''' <summary>
    ''' Produces one row per a_km account of the year. AcctDC is +1 for kmxz '1' or '4' and -1
    ''' otherwise, the same sign rule the balance queries apply.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        '需要处理SLHSUNIT,具体内容
        'zhgs

        Dim str As String = ""
        str = "SELECT kmdm" & Me.AppendColName("AcctCode")
        str &= vbCrLf & ",kmmc" & Me.AppendColName("AcctName")
        str &= vbCrLf & ",KMXZ" & Me.AppendColName("AcctCate")
        str &= vbCrLf & ",iif(kmxz= '1' or kmxz='4',1,-1)" & Me.AppendColName("AcctDC")
        '0,2,1去掉了零借零贷3
        str &= vbCrLf & ",val(wl)+val(bm)+val(xm) " & Me.AppendColName("AcctProjCount")
        ' Each dimension has a fixed slot: C for wl in slot 1, D for bm in slot 2 and P for xm in
        ' slot 3, matching the order of ProjCode1 to 3 in TransferBalance and TransferVoucher. An
        ' account with wl '1', bm '1' and xm '0' gets AcctProjCount 2 from val over the three
        ' flags, and codes C, D and NULL.
        str &= vbCrLf & ",iif(wl='1','C',NULL) " & Me.AppendColName("AcctProjTypeCode1")
        str &= vbCrLf & ",iif(bm='1','D',NULL) " & Me.AppendColName("AcctProjTypeCode2")
        str &= vbCrLf & ",iif(xm='1','P',NULL) " & Me.AppendColName("AcctProjTypeCode3")
        ' zhgs '3' sets FX_SFSLHS and zhgs '2' sets FX_SFQMTH. TransferBalance joins
        ' foreign-currency balances only for zhgs '2', and TransferVoucher takes jldw as the unit
        ' only for zhgs '3'.
        str &= vbCrLf & ",iif(zhgs='3','1','0')" & Me.AppendColName("FX_SFSLHS")
        str &= vbCrLf & ",jldw" & Me.AppendColName("FX_SLHSUnit")
        str &= vbCrLf & ",iif(zhgs='2','1','0')" & Me.AppendColName("FX_SFQMTH")
        str &= vbCrLf & ",wbdm" & Me.AppendColName("FX_WBBZ")
        str &= vbCrLf & " FROM a_km "
        str &= vbCrLf & " where yr=" & Me.CurrentRowItem.Year
        str &= vbCrLf & " Order By kmdm"

        Return Me.CurrentTransfer.TranData(str)
    End Function
    ''' <summary>
    ''' Builds one union query of opening balances for the year. It has a base part over a_kmye with
    ''' a left join to foreign-currency balances, then six parts over the dimension balance tables.
    ''' The ".sys" branch starts the opening amounts from the year-opening columns and adds
    ''' accumulated debits and credits up to the company's start month. The other branch starts from
    ''' period 1 movements and fixes the accumulated and foreign-movement columns at 0.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim str As String = ""
        Dim filename As String
        filename = Me.CurrentMainConfig.ConnectParamter.DataBase
        If filename.EndsWith(".sys") Then
            Dim strx As String
            Dim kk As String
            Dim dtx As DataTable
            ' The company's qyqj comes from the master database through MainConn, with ZTID quoted
            ' and its single quotes doubled.
            strx = "select qyqj from a_dwdm where dwdm= '" & Me.CurrentRowItem.ZTID.ToString.Replace("'", "''") & "'"
            Me.CurrentMainConfig.MainConn.CommandText = strx
            dtx = Me.CurrentMainConfig.MainConn.GetDataTable

            ' i is the month part of qyqj, so "200904" gives 4. The code expects a row for this
            ' ZTID with at least six characters; without that, Rows(0) or Substring throws out of
            ' the method.
            Dim i As Integer = Core.Common.FormatValue(Core.Common.FormatValue(dtx.Rows(0)(0), Core.Enums.iDataFormat.String).ToString.Trim.Substring(4, 2), Core.Enums.iDataFormat.Int)
            ' s1 and s2 are the opening amount and quantity at BegPeriod: year-opening debit minus
            ' credit, plus the net of every earlier month, times the account sign. Example: ncjfye
            ' 500 and ncdfye 200 with BegPeriod 3, where months 1 and 2 net 50 and 20, give 370
            ' for kmxz '1' and -370 for kmxz '2'.
            Dim s1 As String = "(y.ncjfye - y.ncdfye"
            Dim s2 As String = "(y.ncjfsl - y.ncdfsl"
            For j As Integer = 1 To Me.CurrentRowItem.BegPeriod - 1
                s1 &= " + y.jfje" & j & " - y.dfje" & j
                s2 &= " + y.jfsl" & j & " - y.dfsl" & j
            Next
            ' s1 and s2 refer to y and k by alias. Every part that embeds them must name its
            ' balance table y and its a_km join k, and that balance table needs the same ncjfye,
            ' jfjeN and jfslN columns.
            s1 &= " ) * iif(k.kmxz= '1' or k.kmxz='4',1,-1)"
            s2 &= " ) * iif(k.kmxz= '1' or k.kmxz='4',1,-1)"

            '通过帐套文件处理(因为键值的问题,得出的结果绝对不是期初余额表和期末余额表报表的各种数额的简化处理,而且没有进行包含期初凭证的重新加凭证处理)
            '期初余额直接取数
            str = "select a.kmdm " & Me.AppendColName("AcctCode")
            ' The outer SELECT names the 15 output columns. Every later union part has to supply
            ' 15 values in this order, which is why each one pads its remaining columns with empty
            ' strings.
            For j As Integer = 1 To 3
                '将对应的 辅助核算从1-3 当空置
                str &= vbCrLf & ",a.fzhs" & j & " " & Me.AppendColName("ProjCode" & j)
            Next
            str &= vbCrLf & ",a.LJ_JF " & Me.AppendColName("FX_LJ_JF")
            str &= vbCrLf & ",a.LJ_DF " & Me.AppendColName("FX_LJ_DF")
            str &= vbCrLf & ",a.LJ_JF_SL " & Me.AppendColName("FX_LJ_JF_SL")
            str &= vbCrLf & ",a.LJ_DF_SL " & Me.AppendColName("FX_LJ_DF_SL")

            str &= vbCrLf & ",iif(isnull(z.wbdm), 0, z.wbdm) " & Me.AppendColName("FX_CurNO")
            str &= vbCrLf & ",iif(isnull(z.wbmc), 0, z.wbmc) " & Me.AppendColName("FX_CurName")
            str &= vbCrLf & ",iif(isnull(z.wb_yuanbi),0, z.wb_yuanbi) " & Me.AppendColName("FX_BAmount_s")
            str &= vbCrLf & ",iif(isnull(z.wb_jje),0, z.wb_jje) " & Me.AppendColName("FX_LJ_JF_WB")
            str &= vbCrLf & ",iif(isnull(z.wb_dje),0, z.wb_dje) " & Me.AppendColName("FX_LJ_DF_WB")
            str &= vbCrLf & ",a.QCYE " & Me.AppendColName("BegBal")
            str &= vbCrLf & ",a.QCSL " & Me.AppendColName("BegQty")

            ' Access needs the nested parentheses around the joined derived tables a and z; the
            ' matching close comes after the ON clause.
            str &= vbCrLf & "from"
            str &= vbCrLf & "("
            str &= vbCrLf & "("
            str &= vbCrLf & "SELECT y.kmdm as kmdm"
            '只把辅助核算固定为空值,其他根据需要动态确定是否ext
            For j As Integer = 1 To 3
                str &= vbCrLf & ",'' "
                Select Case j
                    Case 1
                        str &= vbCrLf & " as fzhs1"
                    Case 2
                        str &= vbCrLf & " as fzhs2"
                    Case 3
                        str &= vbCrLf & " as fzhs3"
                End Select
            Next

            ' The LJ columns sum months 1 to i-1, where i is the start month from qyqj, not
            ' BegPeriod. For i = 4 the loop builds "(jfje1+jfje2+jfje3)". For i = 1 the columns
            ' are the literal 0, because the loop would not run and "(" would stay unclosed.
            Dim LJ_JF As String = "("
            Dim LJ_DF As String = "("
            Dim LJ_JF_SL As String = "("
            Dim LJ_DF_SL As String = "("

            If 1 = i Then           '如果是第一期初,借贷还有数量全部为0
                str &= vbCrLf & ",0 as LJ_JF"
                str &= vbCrLf & ",0 as LJ_DF"
                str &= vbCrLf & ",0 as LJ_JF_SL"
                str &= vbCrLf & ",0 as LJ_DF_SL"
            Else
                For j As Integer = 1 To i - 1
                    If j <> i - 1 Then
                        LJ_JF &= "jfje" & j & "+"
                        LJ_DF &= "dfje" & j & "+"
                        LJ_JF_SL &= "jfsl" & j & "+"
                        LJ_DF_SL &= "dfsl" & j & "+"
                    Else
                        LJ_JF &= "jfje" & j & ")"
                        LJ_DF &= "dfje" & j & ")"
                        LJ_JF_SL &= "jfsl" & j & ")"
                        LJ_DF_SL &= "dfsl" & j & ")"
                    End If
                Next
                str &= vbCrLf & "," & LJ_JF & "as LJ_JF"
                str &= vbCrLf & "," & LJ_DF & "as LJ_DF"
                str &= vbCrLf & "," & LJ_JF_SL & "as LJ_JF_SL"
                str &= vbCrLf & "," & LJ_DF_SL & "as LJ_DF_SL"
            End If

            ' Base rows carry placeholder currency columns; the currency values in the output come
            ' from z through the outer SELECT.
            str &= vbCrLf & ",'' as CurNo"
            str &= vbCrLf & ",'' as CurName"
            str &= vbCrLf & ",'' as BAmount_s"
            str &= vbCrLf & ",'' as LJ_JF_WB"
            str &= vbCrLf & ",'' as LJ_DF_WB"

            str &= vbCrLf & "," & s1 & " as QCYE"
            str &= vbCrLf & "," & s2 & " as QCSL"

            str &= vbCrLf & " FROM a_kmye y"
            str &= vbCrLf & " inner Join a_km k on y.kmdm=k.kmdm and y.yr=k.yr"
            str &= vbCrLf & " WHERE y.yr=" & Me.CurrentRowItem.Year
            str &= vbCrLf & " )a"
            str &= vbCrLf & " left join "
            str &= vbCrLf & " ("
            str &= vbCrLf & " SELECT y.kmdm as wb_kmdm"
            str &= vbCrLf & ",y.wbdm as wbdm"
            str &= vbCrLf & ",w.wbmc as wbmc"
            '外币账要用WBKMYE中的ncjfye可计算期初余额(so nvl下来取得期初余额)
            str &= vbCrLf & ",(y.ncjfye - y.ncdfye ) * iif(k.kmxz= '1' or k.kmxz='4',1,-1) as wb_yuanbi"
            ' The foreign-movement sums follow the same rule as the LJ columns, over jfwbN and
            ' dfwbN, again with literal zeros when i is 1.
            Dim LJ_JFWB As String = "("
            Dim LJ_DFWB As String = "("
            If 1 = i Then           '如果是第一期初,借贷还有数量全部为0
                str &= vbCrLf & ",0 as wb_jje"
                str &= vbCrLf & ",0 as wb_dje"
            Else
                For j As Integer = 1 To i - 1
                    If j <> i - 1 Then
                        LJ_JFWB &= "jfwb" & j & "+"
                        LJ_DFWB &= "dfwb" & j & "+"
                    Else
                        LJ_JFWB &= "jfwb" & j & ")"
                        LJ_DFWB &= "dfwb" & j & ")"
                    End If
                Next
                str &= vbCrLf & "," & LJ_JFWB & "as wb_jje"
                str &= vbCrLf & "," & LJ_DFWB & "as wb_dje"
            End If
            ' z holds only accounts with zhgs '2', joined to their currency balances and names. An
            ' account with several currency rows for the year matches several z rows, so its base
            ' row repeats once per currency. Accounts without any currency row get 0 through the
            ' isnull checks in the outer SELECT.
            str &= vbCrLf & " FROM (a_km k"
            str &= vbCrLf & "  inner Join a_wbye y on k.kmdm=y.kmdm and k.yr=y.yr"
            str &= vbCrLf & ") inner join a_wb w on y.wbdm=w.wbdm and y.yr=w.yr"
            str &= vbCrLf & " where k.yr= " & Me.CurrentRowItem.Year
            str &= vbCrLf & " and k.zhgs= '2'"

            str &= vbCrLf & " )z"
            str &= vbCrLf & " on a.kmdm=z.wb_kmdm"

            str &= vbCrLf & " )"

            'before处理
            str &= vbCrLf & vbCrLf & " Union All" & vbCrLf

            ' Each dimension part keeps only accounts whose three flags match its combination
            ' exactly, and only detail items of the joined master. An account with wl '1' also has
            ' its total row in the base part, so the output holds one row with empty codes plus
            ' one per item. An account with all three flags set matches none of the six parts.
            str &= vbCrLf & " SELECT y.kmdm "
            str &= vbCrLf & ",y.wldm "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & "," & s1
            str &= vbCrLf & "," & s2
            str &= vbCrLf & " FROM (a_km k"
            str &= vbCrLf & "   inner Join a_wlye y on k.kmdm=y.kmdm and k.yr=y.yr"
            str &= vbCrLf & " ) inner Join a_wl w on k.yr=w.yr and y.wldm=w.wldm"
            str &= vbCrLf & " WHERE k.yr=" & Me.CurrentRowItem.Year
            str &= vbCrLf & " and k.wl='1' and k.bm='0' and k.xm='0'"
            str &= vbCrLf & " and w.wlmx='1'"

            str &= vbCrLf & vbCrLf & " Union All" & vbCrLf

            str &= vbCrLf & " SELECT y.kmdm "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",y.bmdm "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & "," & s1
            str &= vbCrLf & "," & s2
            str &= vbCrLf & " FROM (a_km k"
            str &= vbCrLf & "   inner Join a_bmye y on k.kmdm=y.kmdm and k.yr=y.yr"
            str &= vbCrLf & " ) inner Join a_bm b on k.yr=b.yr and y.bmdm=b.bmdm"
            str &= vbCrLf & " WHERE k.yr=" & Me.CurrentRowItem.Year
            str &= vbCrLf & " and k.wl='0' and k.bm='1' and k.xm='0'"
            str &= vbCrLf & " and b.bmmx='1'"


            str &= vbCrLf & vbCrLf & " Union All" & vbCrLf

            str &= vbCrLf & " SELECT y.kmdm "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",y.xmdm "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & "," & s1
            str &= vbCrLf & "," & s2
            str &= vbCrLf & " FROM (a_km k"
            str &= vbCrLf & "   inner Join a_xmye y on k.kmdm=y.kmdm and k.yr=y.yr"
            str &= vbCrLf & " ) inner Join a_xm x on k.yr=x.yr and y.xmdm=x.xmdm"
            str &= vbCrLf & " WHERE k.yr=" & Me.CurrentRowItem.Year
            str &= vbCrLf & " and k.wl='0' and k.bm='0' and k.xm='1'"
            str &= vbCrLf & " and x.xmmx='1'"

            str &= vbCrLf & vbCrLf & " Union All" & vbCrLf

            str &= vbCrLf & " SELECT y.kmdm "
            str &= vbCrLf & ",y.wldm "
            str &= vbCrLf & ",y.bmdm "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & "," & s1
            str &= vbCrLf & "," & s2
            str &= vbCrLf & " FROM ((a_km k"
            str &= vbCrLf & "  inner Join a_bmwl y on k.kmdm=y.kmdm and k.yr=y.yr"
            str &= vbCrLf & ") inner Join a_bm b on k.yr=b.yr and y.bmdm=b.bmdm"
            str &= vbCrLf & ") inner Join a_wl w on k.yr=w.yr and y.wldm=w.wldm"
            str &= vbCrLf & " WHERE k.yr=" & Me.CurrentRowItem.Year
            str &= vbCrLf & " and k.wl='1' and k.bm='1' and k.xm='0'"
            str &= vbCrLf & " and b.bmmx='1'"
            str &= vbCrLf & " and w.wlmx='1'"

            str &= vbCrLf & vbCrLf & " Union All" & vbCrLf

            str &= vbCrLf & " SELECT y.kmdm "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",y.bmdm "
            str &= vbCrLf & ",y.xmdm "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & "," & s1
            str &= vbCrLf & "," & s2
            str &= vbCrLf & " FROM ((a_km k"
            str &= vbCrLf & "  inner Join a_bmxm y on k.kmdm=y.kmdm and k.yr=y.yr"
            str &= vbCrLf & ") inner Join a_bm b on k.yr=b.yr and y.bmdm=b.bmdm"
            str &= vbCrLf & ") inner Join a_xm x on k.yr=x.yr and y.xmdm=x.xmdm"
            str &= vbCrLf & " WHERE k.yr=" & Me.CurrentRowItem.Year
            str &= vbCrLf & " and k.wl='0' and k.bm='1' and k.xm='1'"
            str &= vbCrLf & " and b.bmmx='1'"
            str &= vbCrLf & " and x.xmmx='1'"


            str &= vbCrLf & vbCrLf & " Union All" & vbCrLf

            str &= vbCrLf & " SELECT y.kmdm "
            str &= vbCrLf & ",y.wldm "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",y.xmdm "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & "," & s1
            str &= vbCrLf & "," & s2
            str &= vbCrLf & " FROM ((a_km k"
            str &= vbCrLf & "  inner Join a_xmwl y on k.kmdm=y.kmdm and k.yr=y.yr"
            str &= vbCrLf & ") inner Join a_xm x on k.yr=x.yr and y.xmdm=x.xmdm"
            str &= vbCrLf & ") inner Join a_wl w on k.yr=w.yr and y.wldm=w.wldm"
            str &= vbCrLf & " WHERE k.yr=" & Me.CurrentRowItem.Year
            str &= vbCrLf & " and k.wl='1' and k.bm='0' and k.xm='1'"
            str &= vbCrLf & " and x.xmmx='1'"
            str &= vbCrLf & " and w.wlmx='1'"
            str &= vbCrLf & " order by 1"



            '本月借方
            For j As Integer = 1 To 3
                ' These appends continue the ORDER BY, making it "order by 1 ,2 ,3 ,4": account
                ' code, then the three dimension codes.
                str &= vbCrLf & "," & j + 1
            Next


            Return Me.CurrentTransfer.TranData(str)
        Else
            ' Without year-opening columns the opening starts at period 1. BegPeriod 3 gives
            ' "(y.jfje1 - y.dfje1 + y.jfje2 - y.dfje2 )" times the sign. With BegPeriod 1 the loop
            ' does not run, and the period 1 movement is still included.
            Dim s1 As String = "(y.jfje1 - y.dfje1"
            Dim s2 As String = "(y.jfsl1 - y.dfsl1"
            For j As Integer = 2 To Me.CurrentRowItem.BegPeriod - 1
                s1 &= " + y.jfje" & j & " - y.dfje" & j
                s2 &= " + y.jfsl" & j & " - y.dfsl" & j
            Next
            s1 &= " ) * iif(k.kmxz= '1' or k.kmxz='4',1,-1)"
            s2 &= " ) * iif(k.kmxz= '1' or k.kmxz='4',1,-1)"

            '通过总账数据处理(因为键值的问题,得出的结果绝对不是期初余额表和期末余额表报表的各种数额的简化处理,而且没有进行包含期初凭证的重新加凭证处理)
            '期初余额直接取数
            str = "select a.kmdm " & Me.AppendColName("AcctCode")
            For j As Integer = 1 To 3
                '将对应的 辅助核算从1-3 当空置
                str &= vbCrLf & ",a.fzhs" & j & " " & Me.AppendColName("ProjCode" & j)
            Next
            ' In this branch the accumulated debit, credit and quantity columns and the
            ' foreign-movement columns are constant 0; only the foreign year-opening amount comes
            ' from z.
            str &= vbCrLf & ",0 " & Me.AppendColName("FX_LJ_JF")
            str &= vbCrLf & ",0 " & Me.AppendColName("FX_LJ_DF")
            str &= vbCrLf & ",0 " & Me.AppendColName("FX_LJ_JF_SL")
            str &= vbCrLf & ",0 " & Me.AppendColName("FX_LJ_DF_SL")

            str &= vbCrLf & ",iif(isnull(z.wbdm), 0, z.wbdm) " & Me.AppendColName("FX_CurNO")
            str &= vbCrLf & ",iif(isnull(z.wbmc), 0, z.wbmc) " & Me.AppendColName("FX_CurName")
            str &= vbCrLf & ",iif(isnull(z.wb_yuanbi),0, z.wb_yuanbi) " & Me.AppendColName("FX_BAmount_s")
            str &= vbCrLf & ",0 " & Me.AppendColName("FX_LJ_JF_WB")
            str &= vbCrLf & ",0 " & Me.AppendColName("FX_LJ_DF_WB")
            str &= vbCrLf & ",a.QCYE " & Me.AppendColName("BegBal")
            str &= vbCrLf & ",a.QCSL " & Me.AppendColName("BegQty")

            str &= vbCrLf & "from"
            str &= vbCrLf & "("
            str &= vbCrLf & "("
            str &= vbCrLf & "SELECT y.kmdm as kmdm"
            '只把辅助核算固定为空值,其他根据需要动态确定是否ext
            For j As Integer = 1 To 3
                str &= vbCrLf & ",'' "
                Select Case j
                    Case 1
                        str &= vbCrLf & " as fzhs1"
                    Case 2
                        str &= vbCrLf & " as fzhs2"
                    Case 3
                        str &= vbCrLf & " as fzhs3"
                End Select
            Next
            str &= vbCrLf & ",0 as LJ_JF"
            str &= vbCrLf & ",0 as LJ_DF"
            str &= vbCrLf & ",0 as LJ_JF_SL"
            str &= vbCrLf & ",0 as LJ_DF_SL"
            str &= vbCrLf & ",'' as CurNo"
            str &= vbCrLf & ",'' as CurName"
            str &= vbCrLf & ",'' as BAmount_s"
            str &= vbCrLf & ",'' as LJ_JF_WB"
            str &= vbCrLf & ",'' as LJ_DF_WB"

            str &= vbCrLf & "," & s1 & " as QCYE"
            str &= vbCrLf & "," & s2 & " as QCSL"

            str &= vbCrLf & " FROM a_kmye y"
            str &= vbCrLf & " inner Join a_km k on y.kmdm=k.kmdm and y.yr=k.yr"
            str &= vbCrLf & " WHERE y.yr=" & Me.CurrentRowItem.Year
            str &= vbCrLf & " )a"
            str &= vbCrLf & " left join "
            str &= vbCrLf & " ("
            str &= vbCrLf & " SELECT y.kmdm as wb_kmdm"
            str &= vbCrLf & ",y.wbdm as wbdm"
            str &= vbCrLf & ",w.wbmc as wbmc"
            '外币账要用WBKMYE中的ncjfye可计算期初余额(so nvl下来取得期初余额)
            str &= vbCrLf & ",(y.ncjfye - y.ncdfye ) * iif(k.kmxz= '1' or k.kmxz='4',1,-1) as wb_yuanbi"
            str &= vbCrLf & ",0 as wb_jje"
            str &= vbCrLf & ",0 as wb_dje"

            str &= vbCrLf & " FROM (a_km k"
            str &= vbCrLf & "  inner Join a_wbye y on k.kmdm=y.kmdm and k.yr=y.yr"
            str &= vbCrLf & ") inner join a_wb w on y.wbdm=w.wbdm and y.yr=w.yr"
            str &= vbCrLf & " where k.yr= " & Me.CurrentRowItem.Year
            str &= vbCrLf & " and k.zhgs= '2'"

            str &= vbCrLf & " )z"
            str &= vbCrLf & " on a.kmdm=z.wb_kmdm"

            str &= vbCrLf & " )"

            'before处理
            str &= vbCrLf & vbCrLf & " Union All" & vbCrLf

            ' The dimension parts match those of the ".sys" branch, using this branch's s1 and s2.
            str &= vbCrLf & " SELECT y.kmdm "
            str &= vbCrLf & ",y.wldm "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & "," & s1
            str &= vbCrLf & "," & s2
            str &= vbCrLf & " FROM (a_km k"
            str &= vbCrLf & "   inner Join a_wlye y on k.kmdm=y.kmdm and k.yr=y.yr"
            str &= vbCrLf & " ) inner Join a_wl w on k.yr=w.yr and y.wldm=w.wldm"
            str &= vbCrLf & " WHERE k.yr=" & Me.CurrentRowItem.Year
            str &= vbCrLf & " and k.wl='1' and k.bm='0' and k.xm='0'"
            str &= vbCrLf & " and w.wlmx='1'"

            str &= vbCrLf & vbCrLf & " Union All" & vbCrLf

            str &= vbCrLf & " SELECT y.kmdm "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",y.bmdm "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & "," & s1
            str &= vbCrLf & "," & s2
            str &= vbCrLf & " FROM (a_km k"
            str &= vbCrLf & "   inner Join a_bmye y on k.kmdm=y.kmdm and k.yr=y.yr"
            str &= vbCrLf & " ) inner Join a_bm b on k.yr=b.yr and y.bmdm=b.bmdm"
            str &= vbCrLf & " WHERE k.yr=" & Me.CurrentRowItem.Year
            str &= vbCrLf & " and k.wl='0' and k.bm='1' and k.xm='0'"
            str &= vbCrLf & " and b.bmmx='1'"


            str &= vbCrLf & vbCrLf & " Union All" & vbCrLf

            str &= vbCrLf & " SELECT y.kmdm "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",y.xmdm "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & "," & s1
            str &= vbCrLf & "," & s2
            str &= vbCrLf & " FROM (a_km k"
            str &= vbCrLf & "   inner Join a_xmye y on k.kmdm=y.kmdm and k.yr=y.yr"
            str &= vbCrLf & " ) inner Join a_xm x on k.yr=x.yr and y.xmdm=x.xmdm"
            str &= vbCrLf & " WHERE k.yr=" & Me.CurrentRowItem.Year
            str &= vbCrLf & " and k.wl='0' and k.bm='0' and k.xm='1'"
            str &= vbCrLf & " and x.xmmx='1'"

            str &= vbCrLf & vbCrLf & " Union All" & vbCrLf

            str &= vbCrLf & " SELECT y.kmdm "
            str &= vbCrLf & ",y.wldm "
            str &= vbCrLf & ",y.bmdm "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & "," & s1
            str &= vbCrLf & "," & s2
            str &= vbCrLf & " FROM ((a_km k"
            str &= vbCrLf & "  inner Join a_bmwl y on k.kmdm=y.kmdm and k.yr=y.yr"
            str &= vbCrLf & ") inner Join a_bm b on k.yr=b.yr and y.bmdm=b.bmdm"
            str &= vbCrLf & ") inner Join a_wl w on k.yr=w.yr and y.wldm=w.wldm"
            str &= vbCrLf & " WHERE k.yr=" & Me.CurrentRowItem.Year
            str &= vbCrLf & " and k.wl='1' and k.bm='1' and k.xm='0'"
            str &= vbCrLf & " and b.bmmx='1'"
            str &= vbCrLf & " and w.wlmx='1'"

            str &= vbCrLf & vbCrLf & " Union All" & vbCrLf

            str &= vbCrLf & " SELECT y.kmdm "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",y.bmdm "
            str &= vbCrLf & ",y.xmdm "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & "," & s1
            str &= vbCrLf & "," & s2
            str &= vbCrLf & " FROM ((a_km k"
            str &= vbCrLf & "  inner Join a_bmxm y on k.kmdm=y.kmdm and k.yr=y.yr"
            str &= vbCrLf & ") inner Join a_bm b on k.yr=b.yr and y.bmdm=b.bmdm"
            str &= vbCrLf & ") inner Join a_xm x on k.yr=x.yr and y.xmdm=x.xmdm"
            str &= vbCrLf & " WHERE k.yr=" & Me.CurrentRowItem.Year
            str &= vbCrLf & " and k.wl='0' and k.bm='1' and k.xm='1'"
            str &= vbCrLf & " and b.bmmx='1'"
            str &= vbCrLf & " and x.xmmx='1'"


            str &= vbCrLf & vbCrLf & " Union All" & vbCrLf

            str &= vbCrLf & " SELECT y.kmdm "
            str &= vbCrLf & ",y.wldm "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",y.xmdm "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & ",'' "
            str &= vbCrLf & "," & s1
            str &= vbCrLf & "," & s2
            str &= vbCrLf & " FROM ((a_km k"
            str &= vbCrLf & "  inner Join a_xmwl y on k.kmdm=y.kmdm and k.yr=y.yr"
            str &= vbCrLf & ") inner Join a_xm x on k.yr=x.yr and y.xmdm=x.xmdm"
            str &= vbCrLf & ") inner Join a_wl w on k.yr=w.yr and y.wldm=w.wldm"
            str &= vbCrLf & " WHERE k.yr=" & Me.CurrentRowItem.Year
            str &= vbCrLf & " and k.wl='1' and k.bm='0' and k.xm='1'"
            str &= vbCrLf & " and x.xmmx='1'"
            str &= vbCrLf & " and w.wlmx='1'"
            str &= vbCrLf & " order by 1"



            '本月借方
            For j As Integer = 1 To 3
                ' The same ORDER BY extension as in the other branch, giving "order by 1 ,2 ,3
                ' ,4".
                str &= vbCrLf & "," & j + 1
            Next


            Return Me.CurrentTransfer.TranData(str)
        End If
    End Function
    ''' <summary>
    ''' Sends one query per period from BegPeriod to EndPeriod. Each row carries the account code,
    ''' the period number, the opening amount and quantity before that period, and the period's
    ''' debit and credit movement. The first period calls TranData with one argument, and later
    ''' periods also pass True.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim bln As Boolean = False
        Dim str As String = ""
        For i = Me.CurrentRowItem.BegPeriod To Me.CurrentRowItem.EndPeriod

            '使用year+预定格式来得到dataset  
            Dim s1 As String = "(y.ncjfye - y.ncdfye"
            ' For period i the opening adds months 1 to i-1 to the year opening. i = 1 gives just
            ' ncjfye - ncdfye, and i = 3 adds the net of months 1 and 2.
            Dim s2 As String = "(y.ncjfsl - y.ncdfsl"
            For j As Integer = 1 To i - 1
                s1 &= " + y.jfje" & j & " - y.dfje" & j
                s2 &= " + y.jfsl" & j & " - y.dfsl" & j
            Next
            s1 &= " ) * iif(k.kmxz= '1' or k.kmxz='4',1,-1)"
            s2 &= " ) * iif(k.kmxz= '1' or k.kmxz='4',1,-1)"

            str = "SELECT y.kmdm " & Me.AppendColName("Code")
            str &= vbCrLf & "," & i & Me.AppendColName("IntPeriod")
            str &= vbCrLf & "," & s1 & Me.AppendColName("BegBal")
            str &= vbCrLf & "," & s2 & Me.AppendColName("BegQty")
            str &= vbCrLf & ",jfje" & i & Me.AppendColName("DebitBal")
            str &= vbCrLf & ",dfje" & i & Me.AppendColName("CreditBal")
            str &= vbCrLf & ",jfsl" & i & Me.AppendColName("DebitQty")
            str &= vbCrLf & ",dfsl" & i & Me.AppendColName("CreditQty")
            str &= vbCrLf & " FROM a_kmye y"
            str &= vbCrLf & " inner Join a_km k on y.kmdm=k.kmdm and y.yr=k.yr"
            str &= vbCrLf & " WHERE y.yr=" & Me.CurrentRowItem.Year
            str &= vbCrLf & "order by 1"
            ' Only the first period takes the one-argument call; every following period goes
            ' through the two-argument form with True.
            If i = Me.CurrentRowItem.BegPeriod Then
                If Not Me.CurrentTransfer.TranData(str) Then Return False
            Else
                If Not Me.CurrentTransfer.TranData(str, True) Then Return False
            End If
        Next
        ' This returns False as soon as a period's TranData fails, and True when the loop
        ' finishes, including when BegPeriod is greater than EndPeriod.
        bln = True
        Return bln
    End Function
    ''' <summary>
    ''' Reads every line of posted vouchers (jz '1') for months BegPeriod to EndPeriod of the year,
    ''' excluding the sts value named in the WHERE clause. It joins currency rates and account data,
    ''' and lines come out ordered by date, voucher number and line seq.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim str As String = ""
        str = "SELECT NULL" & Me.AppendColName("Flag")
        str &= vbCrLf & ",m.pzrq" & Me.AppendColName("MakeDate")
        str &= vbCrLf & ",m.mon" & Me.AppendColName("IntPeriod")
        ' pzh is split at a fixed width: the first eight characters, trimmed, form VchGroup and
        ' the rest forms GroupNum. Example: "AB      0012" gives "AB" and "0012".
        str &= vbCrLf & ",trim(left(m.pzh,8))" & Me.AppendColName("VchGroup")
        str &= vbCrLf & ",right(m.pzh,Len(m.pzh)-8)" & Me.AppendColName("GroupNum")
        str &= vbCrLf & ",m.fj" & Me.AppendColName("AttachmentCount")
        str &= vbCrLf & ",b.kmdm" & Me.AppendColName("AcctCode")
        str &= vbCrLf & ",b.wl" & Me.AppendColName("ProjCode1")
        str &= vbCrLf & ",b.bm" & Me.AppendColName("ProjCode2")
        str &= vbCrLf & ",b.xm" & Me.AppendColName("ProjCode3")
        str &= vbCrLf & ",b.zy" & Me.AppendColName("Summary")
        str &= vbCrLf & ",b.j_je" & Me.AppendColName("DebitBal")
        str &= vbCrLf & ",b.d_je" & Me.AppendColName("CreditBal")
        str &= vbCrLf & ",b.jfsl" & Me.AppendColName("DebitQty")
        str &= vbCrLf & ",b.dfsl" & Me.AppendColName("CreditQty")
        str &= vbCrLf & ",m.lr" & Me.AppendColName("MakeUser")
        ' A line without a matching a_wb row gets rate 0 through the left join and the isnull
        ' check, so its FX_Amount_s is 0 too.
        str &= vbCrLf & ",round(iif(isnull(w.wbfl),0,w.wbfl),6)" & Me.AppendColName("FX_Rate")
        str &= vbCrLf & ",iif(k.zhgs='3',k.jldw,'')" & Me.AppendColName("FX_UnitID")
        ' FX_Price is the debit amount over the debit quantity when that quantity is non-zero.
        ' Otherwise it is the credit amount over the credit quantity, and otherwise 0. Example:
        ' j_je 300 with jfsl 3 gives 100. The zero checks keep the division from running on a zero
        ' quantity.
        str &= vbCrLf & ",iif((iif(isnull(b.jfsl),0,b.jfsl)<>0),(b.j_je/b.jfsl),( "
        str &= vbCrLf & "iif((iif(isnull(b.dfsl),0,b.dfsl)<>0),(b.d_je/b.dfsl),0) "
        str &= vbCrLf & "))" & Me.AppendColName("FX_Price")
        ' FX_Amount_s is the net foreign amount (jfwb - dfwb) times the rate rounded to six
        ' places.
        str &= vbCrLf & ",(b.jfwb-b.dfwb) * round(iif(isnull(w.wbfl),0,w.wbfl),6)" & Me.AppendColName("FX_Amount_s")
        str &= vbCrLf & ",w.wbdm" & Me.AppendColName("FX_CurNO")
        str &= vbCrLf & ",w.wbmc" & Me.AppendColName("FX_CurName")

        str &= vbCrLf & " FROM ((a_pzHead m "
        ' Head and body are matched on voucher number, year and month, so a body line only joins
        ' the head of its own period.
        str &= vbCrLf & " Inner Join a_pzBody b on m.pzh=b.pzh and m.yr=b.yr and m.mon = b.mon ) "
        '别小看这个外币表(a_wb!)因为更新不及时在部分数据库中很容易查不到
        str &= vbCrLf & " left join a_wb w on w.wbdm = b.wbdm and w.yr = b.yr "
        ' The account join is a left join, so lines whose account is missing from a_km still come
        ' through. Their null zhgs makes FX_UnitID an empty string.
        str &= vbCrLf & " )left join a_km k on b.kmdm=k.kmdm and b.yr =k.yr  " '需要得到数量核算信息,如jldw以从无到有,所以需要修改!
        str &= vbCrLf & " WHERE m.yr=" & Me.CurrentRowItem.Year
        str &= vbCrLf & "  and m.jz='1'"
        '1审核2记账%(起止月期间)
        str &= vbCrLf & " and m.sts <> '作废'"
        ' BegPeriod and EndPeriod go into BETWEEN unquoted, so both ends of the month range are
        ' included.
        str &= vbCrLf & " and m.mon between " & Me.CurrentRowItem.BegPeriod & " and " & Me.CurrentRowItem.EndPeriod

        '20091219 流水号(有特殊情况)v
        str &= vbCrLf & " order by m.pzrq,m.pzh,b.seq"

        Return Me.CurrentTransfer.TranData(str)
    End Function

    '21个科目类别
    '16个物料表
    '17个受控单位
    '14个业务单据头
    '15个业务单据体
    Protected Overrides Function TransferICCate() As Boolean
        Dim str As String = ""
        Return Me.CurrentTransfer.TranData(str)
    End Function

    Protected Overrides Function TransferICType() As Boolean
        Dim str As String = ""
        str = ""
        Return Me.CurrentTransfer.TranData(str)
    End Function

    Protected Overrides Function TransferICItem() As Boolean
        Dim str As String = ""
        Return Me.CurrentTransfer.TranData(str)
    End Function

    Protected Overrides Function TransferICStock() As Boolean
        Dim str As String = ""
        Return Me.CurrentTransfer.TranData(str)
    End Function

    Protected Overrides Function TransferICBussType() As Boolean
        Dim str As String = ""
        Return Me.CurrentTransfer.TranData(str)
    End Function

    Protected Overrides Function TransferICBal() As Boolean
        Dim str As String = ""
        Return Me.CurrentTransfer.TranData(str)
    End Function

    Protected Overrides Function TransferICList() As Boolean
        Dim str As String = ""
        Return Me.CurrentTransfer.TranData(str)
    End Function

    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim str As String = ""
        Return Me.CurrentTransfer.TranData(str)
    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim str As String = ""
        Return Me.CurrentTransfer.TranData(str)
    End Function

    Protected Overrides Function TransferWage() As Boolean
        Dim str As String = ""
        Return Me.CurrentTransfer.TranData(str)
    End Function

    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim str As String = ""
        Return Me.CurrentTransfer.TranData(str)
    End Function

    Protected Overrides Function TransferFA_Card() As Boolean
        Dim str As String = ""
        Return Me.CurrentTransfer.TranData(str)
    End Function

    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim str As String = ""
        Return Me.CurrentTransfer.TranData(str)
    End Function
#End Region

End Class
