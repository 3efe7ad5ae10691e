' Reads general-ledger data out of a finance database reached through a configurable provider,
' defaulting to Oracle, and hands it to the base class as SQL text for each transfer step.
' GetAccounts finds the databases that hold an LSDWCN table and builds one FinRowItem per unit
' listed in their LSBZDW table, each with its own connection and an ExpPara bag of per-unit
' settings. Later calls read and fill that bag through CurrentRowItem: GetPeriods stores m_KJRL
' and m_KMTX, TransferDefine stores iMaxCount and TransferProjectType stores iProjLen, and the
' balance and voucher queries read them back, so those steps must run first. Each Transfer method
' names its result columns with AppendColName and passes the query to CurrentTransfer.TranData.
Imports Core
Imports Core.Common
Imports Core.Enums
Imports Extend
Imports Std

Public Class LCGSOracle
    Inherits LibFinCollect
    ''' <summary>
    ''' Runs before any loading. It fixes the provider type that every later CreateProvider call
    ''' receives, and it registers table checks. Each Checker pairs a numeric code with a table
    ''' name, and one table can sit under several codes, as ZWKMZD does under 104, 105 and 110.
    ''' </summary>
    Protected Overrides Sub Initial()
        '设置默认类型
        '设置默认连接类型
        CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.iORACLE

        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "ZWKMZD"))   '生成总账科目
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "ZWHSGX"))   '科目核算关系
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "ZWFZYE"))   '总账辅助帐期初
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "ZWKMZD"))   '转入期初-科目
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "ZWKMYE"))   '转入期初-余额
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "ZWKMZD"))   '转入期初-科目

        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(101, "LSKJQJ"))  '会计期间
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "LSWLDW"))  '基础资料 往来单位
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "LSBMZD"))  '基础资料 部门
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "LSZGZD"))  '基础资料 职工
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "LSCP"))    '基础资料 产品资料
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "LSHSXM"))  '核算项目
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "LSWLDW"))  '往来单位
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "LSBMZD"))  '部门
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "LSZGZD"))  '职工
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "LSCP"))    '项目核算 产品
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "LSXMLB"))  '项目核算 项目类别

        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "ZWPZK"))             '凭证
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "ZWPZLX"))            '凭证
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "ZWPZFL"))            '凭证
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "ZWFZYS"))            '凭证
    End Sub


    Protected Overrides Function AutoGet() As Boolean
        Dim bResult As Boolean = False
        bResult = True
        Return bResult
    End Function

    Protected Overrides Function InstallResults() As List(Of SearchParameter)

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns Nothing when OnLoadDB gives no rows. Otherwise it returns one item per unit row
    ''' across all databases, which may be an empty list if no database yields units.
    ''' </summary>
    Protected Overrides Function GetAccounts() As List(Of Std.FinRowItem)
        Dim bResult As List(Of Std.FinRowItem) = Nothing

        Dim tblList As New DataTable
        Dim tblItem As DataTable
        Dim itemList As New List(Of FinRowItem)
        Dim idItem As FinRowItem
        Dim idValue As Integer

        tblList = OnLoadDB()
        If CheckEmpty(tblList) Then Exit Function
        For idValue = 0 To tblList.Rows.Count - 1
            ' A database row whose first column is an empty string is skipped. That column is used
            ' both as the database name and as the table owner.
            If tblList.Rows(idValue)(0) = "" Then Continue For
            tblItem = New DataTable
            tblItem = OnLoadAcct(tblList.Rows(idValue)(0))
            If CheckEmpty(tblItem) Then Continue For
            Dim s As Integer
            For s = 0 To tblItem.Rows.Count - 1
                idItem = New FinRowItem
                ' OnLoadAcct returns three columns in this order: the unit code, the code and name
                ' joined by '|', and the plain name. For code 01 and name X, Name therefore
                ' becomes "01|X".
                idItem.Code = FormatValue(tblItem.Rows(s)(0), iDataFormat.iString, Nothing, -1)
                idItem.Name = FormatValue(tblItem.Rows(s)(1), iDataFormat.iString, Nothing, -1)
                idItem.CompanyName = FormatValue(tblItem.Rows(s)(2), iDataFormat.iString, Nothing, -1)
                ' These ExpPara keys are added once here with empty or zero values. Later steps
                ' overwrite them by key, so every key read elsewhere must exist at this point.
                idItem.ExpPara.Add("DBname", tblList.Rows(idValue)(0))
                idItem.ExpPara.Add("m_KJRL", "") '会计日历
                idItem.ExpPara.Add("m_KMTX", "") '科目体系
                idItem.ExpPara.Add("iProjLen", 0) '项目代码长度
                idItem.ExpPara.Add("vProj", Nothing)
                idItem.ExpPara.Add("iMaxCount", 0) '拆分最大个数
                ' Each item gets its own connection to its database. Later per-unit queries use
                ' ItemConn rather than MainConn, which OnLoadAcct keeps reassigning.
                idItem.ItemConn = ConnectService.Instance.CreateProvider(Me.CurrentMainConfig.DataBaseType, tblList.Rows(idValue)(0), CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
                itemList.Add(idItem)
            Next
        Next

        Return itemList

    End Function
    ''' <summary>
    ''' Returns an empty table when no server is set, and GetAccounts then returns Nothing.
    ''' Otherwise it points MainConn at "master" and passes the table name LSDWCN to
    ''' SQLOperator.GetDataBases.
    ''' </summary>
    Private Function OnLoadDB() As DataTable
        Dim tblDB As New DataTable
        Dim bResult As DataTable
        bResult = tblDB
        If CurrentMainConfig.ConnectParamter.Server = "" Then Return bResult
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(Me.CurrentMainConfig.DataBaseType, "master", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)

        tblDB = SQLOperator.GetDataBases(CurrentMainConfig.MainConn, "LSDWCN")

        bResult = tblDB
        Return bResult
    End Function


    ''' <summary>
    ''' Replaces MainConn with a connection to mDBName, so MainConn afterwards points at the last
    ''' database loaded.
    ''' </summary>
    Public Function OnLoadAcct(ByVal mDBName As String) As DataTable
        Dim tblList As DataTable = Nothing
        Dim bResult As DataTable = tblList
        Dim strSql As String
        Dim mOwnerName As String
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(Me.CurrentMainConfig.DataBaseType, mDBName, CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)

        ' On SQL Server the table owner is looked up as the owner of the user table LSDWCN. On
        ' other providers the database name itself is used as the owner prefix.
        If CurrentMainConfig.MainConn.ProviderType = DataProvider.DbCate.iSQLSERVER Then
            strSql = "select u.name "
            strSql += " from sysusers u "
            strSql += " inner join sysobjects o on u.uid=o.uid"
            strSql += " where upper(o.name) = 'LSDWCN' "
            strSql += " and o.type ='U'"
            CurrentMainConfig.MainConn.CommandText = strSql
            mOwnerName = CurrentMainConfig.MainConn.GetValue
        Else
            mOwnerName = mDBName
        End If

        strSql = "Select LSBZDW_DWBH"
        ' The middle column uses each dialect's concatenation operator: + on SQL Server and || on
        ' Oracle.
        If CurrentMainConfig.MainConn.ProviderType = DataProvider.DbCate.iSQLSERVER Then
            strSql += " ,LSBZDW_DWBH + '|' + LSBZDW_DWMC"
        ElseIf CurrentMainConfig.MainConn.ProviderType = DataProvider.DbCate.iORACLE Then
            strSql += " ,LSBZDW_DWBH || '|' ||  LSBZDW_DWMC"
        End If
        strSql += " ,LSBZDW_DWMC "
        strSql += " from " & fn_TBName(mOwnerName, "LSBZDW")
        strSql += " order by 1"
        CurrentMainConfig.MainConn.CommandText = strSql
        tblList = CurrentMainConfig.MainConn.GetDataTable()


        bResult = tblList

        Return bResult
    End Function

    ''' <summary>
    ''' Builds a qualified table name as owner, a dot, the table, an optional four-digit year suffix
    ''' and an optional alias. For example, owner U1, table ZWKMYE, iYear 7 and alias a give
    ''' "U1.ZWKMYE0007 a". An iYear of 0 adds no suffix.
    ''' </summary>
    Private Function fn_TBName(ByVal m_sOwner As String, _
                                ByVal sTableName As String, _
                               Optional ByVal iYear As Long = 0, _
                               Optional ByVal sAliasName As String = "") As String
        sTableName = Trim(sTableName)
        fn_TBName = m_sOwner & "." & sTableName
        If iYear <> 0 Then fn_TBName = fn_TBName & Format(iYear, "0000")
        If sAliasName <> "" Then
            fn_TBName = fn_TBName & " " & sAliasName
        End If
    End Function

    ''' <summary>
    ''' Doubles each single quote so that a value can sit inside a quoted SQL literal: O'K becomes
    ''' O''K. Convert.ToString turns Nothing into an empty string.
    ''' </summary>
    Private Function fn_SQLStr(ByVal vValue As Object) As String
        Return Replace(Convert.ToString(vValue), "'", "''")
    End Function

    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function
    ''' <summary>
    ''' Returns every year from the smallest to the largest LSDWCN_YEAR recorded for the current
    ''' unit, inclusive. A minimum of Y and a maximum of Y+2 give three years. It returns Nothing
    ''' when no row comes back, when either bound is null, or when the bounds are inverted.
    ''' </summary>
    Protected Overrides Function GetYears() As List(Of Integer)
        Dim bResult As List(Of Integer) = Nothing
        Dim iBegYear, iEndYear As Integer
        Dim yearList As New List(Of Integer)
        Dim strSql As String
        strSql = "Select min(LSDWCN_YEAR) "
        strSql += ",max(LSDWCN_YEAR)"
        strSql += " From " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "LSDWCN")
        strSql += " Where LSDWCN_DWBH='" & fn_SQLStr(CurrentRowItem.Code) & "'"
        CurrentRowItem.ItemConn.CommandText = strSql
        Dim tblData As DataTable = CurrentRowItem.ItemConn.GetDataTable()
        If CheckEmpty(tblData) Then Exit Function
        If IsDBNull(tblData.Rows(0)(0)) OrElse IsDBNull(tblData.Rows(0)(1)) Then Exit Function
        iBegYear = CInt(tblData.Rows(0)(0))
        iEndYear = CInt(tblData.Rows(0)(1))
        If iBegYear > iEndYear Then Exit Function
        For idValue = iBegYear To iEndYear
            yearList.Add(idValue)
        Next
        bResult = yearList
        Return bResult
    End Function


    ''' <summary>
    ''' Works on BegYear, not Year. It first stores the unit's calendar and subject-system codes for
    ''' that year, which TransferPeriod and the account, balance and define queries filter on. It
    ''' then returns the period numbers of that year starting from the start period, or Nothing if
    ''' either query comes back empty.
    ''' </summary>
    Protected Overrides Function GetPeriods() As List(Of Integer)
        Dim mYear As Integer
        Dim bResult As List(Of Integer) = Nothing
        Dim mBegQJ As Integer
        Dim strKJRL As String
        Dim strKMTX As String
        Dim strSql As String
        Dim tbl As DataTable = Nothing
        Dim vKJQJ As New ArrayList
        Dim iValue As Integer
        mYear = CurrentRowItem.BegYear
        strSql = "Select  "
        strSql += " LSDWCN_KJRL"
        strSql += ",LSDWCN_KMTX"
        strSql += " From " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "LSDWCN")
        strSql += " Where LSDWCN_DWBH='" & fn_SQLStr(CurrentRowItem.Code) & "' and LSDWCN_YEAR = " & mYear

        CurrentRowItem.ItemConn.CommandText = strSql
        tbl = CurrentRowItem.ItemConn.GetDataTable
        If CheckEmpty(tbl) Then Exit Function
        strKJRL = tbl.Rows(0)(0)
        strKMTX = tbl.Rows(0)(1)
        CurrentRowItem.ExpPara("m_KJRL") = strKJRL '会计日历
        CurrentRowItem.ExpPara("m_KMTX") = strKMTX '会计体系 

        ' The start period is 1 unless the year matches the LS_DWQYND option, in which case it is
        ' LS_DWQYQJ raised to at least 1. Both options are read with bSystem False, so they use
        ' module ZW and are filtered to the current unit.
        If mYear = FormatValue(LC_Option("LS_DWQYND", False), iDataFormat.iLong, Nothing, -1) Then
            mBegQJ = FormatValue(LC_Option("LS_DWQYQJ", False), iDataFormat.iLong, Nothing, -1)
            If mBegQJ <= 0 Then mBegQJ = 1
        Else
            mBegQJ = 1
        End If
        strSql = "Select LSKJQJ_QJXH"
        strSql += " From " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "LSKJQJ", mYear)
        strSql += " Where LSKJQJ_RLDM='" & fn_SQLStr(strKJRL) & "'"
        ' The comparison is made on text, so the start period is padded to two digits: 3 becomes
        ' '03'. This keeps '10' sorting after '03'.
        strSql += " and LSKJQJ_QJXH >='" & Format(mBegQJ, "00") & "'"
        CurrentRowItem.ItemConn.CommandText = strSql
        tbl = CurrentRowItem.ItemConn.GetDataTable()
        If CheckEmpty(tbl) Then Exit Function
        bResult = New List(Of Integer)
        For iValue = 0 To tbl.Rows.Count - 1
            vKJQJ.Add(tbl.Rows(iValue)(0))
            bResult.Add(CInt(tbl.Rows(iValue)(0)))
        Next
        Return bResult


    End Function

    ''' <summary>
    ''' Reads one value from the LSGSCS table of BegYear. bSystem True selects module LS and drops
    ''' the unit filter; False selects module ZW and keeps only the current unit's row. The key is
    ''' written into the query as given, without quote doubling.
    ''' </summary>
    Private Function LC_Option(ByVal sKey As String, Optional ByVal bSystem As Boolean = False) As String
        Dim sValue As String = ""

        Dim sMKID As String = IIf(bSystem, "LS", "ZW")
        Dim strSql As String
        strSql = "Select LSGSCS_VALUE "
        strSql += " From " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "LSGSCS", CurrentRowItem.BegYear)
        strSql += " where LSGSCS_KEY='" & sKey & "'"
        strSql += " and LSGSCS_MKID='" & sMKID & "' "
        If bSystem = False Then
            strSql += " and LSGSCS_HSDW='" & fn_SQLStr(CurrentRowItem.Code) & "'"
        End If
        CurrentRowItem.ItemConn.CommandText = strSql
        sValue = CurrentRowItem.ItemConn.GetValue.ToString
        Return sValue
    End Function

    ''' <summary>
    ''' Stores in iMaxCount the largest number of hyphen-separated segments in any ZWFZYE_XMBH value
    ''' for this unit, year, start period and subject system. For 'A01-B02-C03', the length is 11
    ''' and the length without hyphens is 9, so the count is 2+1=3. It then transfers the base
    ''' class's define data.
    ''' </summary>
    Protected Overrides Function TransferDefine() As Boolean
        Dim bResult As Boolean
        Dim strSql As String = ""
        ' SQL Server spells the length function len, and other providers get length.
        If CurrentRowItem.ItemConn.ProviderType = DataProvider.DbCate.iSQLSERVER Then
            strSql = "select max(len(a.ZWFZYE_XMBH)-len(REPLACE(a.ZWFZYE_XMBH,'-','')))+1"
        Else
            strSql = "select max(length(a.ZWFZYE_XMBH)-length(REPLACE(a.ZWFZYE_XMBH,'-','')))+1"
        End If
        strSql += " FROM  " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "ZWFZYE", CurrentRowItem.Year, "a")
        strSql += ", " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "ZWKMZD", CurrentRowItem.Year, "b")
        strSql += " Where ( a.ZWFZYE_KMBH=b.ZWKMZD_KMBH ) "
        strSql += " and (a.ZWFZYE_DWBH='" & fn_SQLStr(CurrentRowItem.Code) & "')"
        ' Subjects with KMLX 1 are taken for every unit. Subjects with KMLX 2 are taken only when
        ' their DWBH equals the unit code or contains it between commas, as in ',U1,'. The same
        ' filter recurs in the account and balance queries.
        strSql += " and ((b.ZWKMZD_KMLX=2 and ( b.ZWKMZD_DWBH = '" & fn_SQLStr(CurrentRowItem.Code) & "' or b.ZWKMZD_DWBH like '%," & fn_SQLStr(CurrentRowItem.Code) & ",%')) or b.ZWKMZD_KMLX=1)"
        strSql += " and a.ZWFZYE_KJND='" & Format(CurrentRowItem.Year, "0000") & "'"
        strSql += " and a.ZWFZYE_KJQJ='" & Format(CurrentRowItem.BegPeriod, "00") & "' "
        strSql += " and b.ZWKMZD_TX='" & fn_SQLStr(CurrentRowItem.ExpPara("m_KMTX")) & "'"
        strSql += " Order By 1"
        CurrentRowItem.ItemConn.CommandText = strSql
        CurrentRowItem.ExpPara("iMaxCount") = FormatValue(CurrentRowItem.ItemConn.GetValue, iDataFormat.iLong, Nothing, -1)

        bResult = CurrentTransfer.TranData(MyBase.GetDefineData())
        Return bResult
    End Function


    ''' <summary>
    ''' Returns one row per period of the stored calendar. The start and end columns are built as
    ''' Year-MM-DD from four-character MMDD values, so 0301 becomes Year-03-01.
    ''' </summary>
    Protected Overrides Function TransferPeriod() As Boolean
        Dim bResult As Boolean = False
        Dim strSql As String = ""
        strSql = "SELECT LSKJQJ_QJXH" & AppendColName("IntPeriod")
        If CurrentRowItem.ItemConn.ProviderType = DataProvider.DbCate.iSQLSERVER Then
            ' SQL Server uses left/right with +, and Oracle uses substr with ||. For a
            ' four-character value both take the same two halves.
            strSql += ",'" & CurrentRowItem.Year & "' + '-' + left(LSKJQJ_QSRQ,2) + '-' + right(LSKJQJ_QSRQ,2)" & AppendColName("StartPeriod")
            strSql += ",'" & CurrentRowItem.Year & "' + '-' + left(LSKJQJ_ZZRQ,2) + '-' + right(LSKJQJ_ZZRQ,2)" & AppendColName("EndPeriod")
        ElseIf CurrentRowItem.ItemConn.ProviderType = DataProvider.DbCate.iORACLE Then
            strSql += ",'" & CurrentRowItem.Year & "' || '-' || substr(LSKJQJ_QSRQ,1,2) || '-' || substr(LSKJQJ_QSRQ,3,2)" & AppendColName("StartPeriod")
            strSql += ",'" & CurrentRowItem.Year & "' || '-' || substr(LSKJQJ_ZZRQ,1,2) || '-' || substr(LSKJQJ_ZZRQ,3,2)" & AppendColName("EndPeriod")
        End If
        strSql += " From " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "LSKJQJ", CurrentRowItem.Year, "")
        strSql += " Where LSKJQJ_RLDM='" & fn_SQLStr(CurrentRowItem.ExpPara("m_KJRL")) & "'"
        strSql += " Order by LSKJQJ_QJXH "
        bResult = CurrentTransfer.TranData(strSql)
        Return bResult
    End Function


    ''' <summary>
    ''' Unions five kinds of items, each tagged with a type code: C, D, E, P, and 'X' followed by
    ''' the category code. The codes must match those emitted by TransferProjectType and
    ''' TransferAccount. Output aliases are set only in the first SELECT, because a UNION takes its
    ''' column names from there.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim strSql As String = ""

        strSql = " SELECT 'C'" & AppendColName("ProjTypeCode")
        strSql += ",LSWLDW_WLDWBH" & AppendColName("ProjCode")
        strSql += ",LSWLDW_DWMC" & AppendColName("ProjName")
        strSql += ",''" & AppendColName("ProjParentCode")
        strSql += ",1" & AppendColName("ProjLevel")
        strSql += ",1" & AppendColName("ProjIsDetail")
        strSql += " FROM  " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "LSWLDW")
        ' Rows belong to the current unit or to no unit. GetSQLIsNull turns a null unit into a
        ' blank, and a blank unit is then compared with ' '.
        strSql += " Where (LSWLDW_DWBH='" & fn_SQLStr(CurrentRowItem.Code) & "' or " & SQLOperator.GetSQLIsNull(CurrentRowItem.ItemConn.ProviderType, "LSWLDW_DWBH", "' '") & " = ' ')"
        strSql += vbCrLf & " union all " & vbCrLf
        strSql += " SELECT 'D'"
        strSql += ",LSBMZD_BMBH"
        strSql += ",LSBMZD_BMMC"
        ' Parent codes for D items are derived from LSBMZD_BMBH using the ZW_BMSTRU option, which
        ' is read as a system option.
        strSql += "," & SQLOperator.GetParentCode(CurrentRowItem.ItemConn.ProviderType, "LSBMZD_BMBH", LC_Option("ZW_BMSTRU", True), "")
        If CurrentRowItem.ItemConn.ProviderType = DataProvider.DbCate.iORACLE Then
            ' On Oracle, JS and MX are converted with to_number so that these columns match the
            ' numeric literals 1 in the other union branches.
            strSql += ",to_number(LSBMZD_JS)"
            strSql += ",to_number(LSBMZD_MX)"
        Else
            strSql += ",LSBMZD_JS"
            strSql += ",LSBMZD_MX"
        End If

        strSql += " FROM " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "LSBMZD")
        strSql += " Where (LSBMZD_DWBH='" & fn_SQLStr(CurrentRowItem.Code) & "' or " & SQLOperator.GetSQLIsNull(CurrentRowItem.ItemConn.ProviderType, "LSBMZD_DWBH", "' '") & " = ' ')"

        strSql += vbCrLf & " union all " & vbCrLf
        strSql += " SELECT 'E'"
        strSql += ",LSZGZD_ZGBH"
        strSql += ",LSZGZD_ZGXM"
        strSql += ",''"
        strSql += ",1"
        strSql += ",1"
        strSql += " FROM " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "LSZGZD")
        strSql += " Where (LSZGZD_DWBH='" & fn_SQLStr(CurrentRowItem.Code) & "' or " & SQLOperator.GetSQLIsNull(CurrentRowItem.ItemConn.ProviderType, "LSZGZD_DWBH", "' '") & " = ' ')"

        strSql += vbCrLf & " union all " & vbCrLf
        strSql += " SELECT 'P'"
        strSql += ",LSCP_CPBH"
        strSql += ",LSCP_CPMC"
        strSql += ",''"
        strSql += ",1"
        strSql += ",1"
        ' LSCP and LSHSXM are read from year-suffixed tables, while LSWLDW, LSBMZD and LSZGZD have
        ' no year suffix.
        strSql += " FROM " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "LSCP", CurrentRowItem.Year)
        strSql += " Where (LSCP_DWBH='" & fn_SQLStr(CurrentRowItem.Code) & "' or " & SQLOperator.GetSQLIsNull(CurrentRowItem.ItemConn.ProviderType, "LSCP_DWBH", "' '") & " = ' ')"

        strSql += vbCrLf & " union all " & vbCrLf
        If CurrentRowItem.ItemConn.ProviderType = DataProvider.DbCate.iORACLE Then
            strSql += " SELECT 'X'||x.LSHSXM_LBBH"
        Else
            strSql += " SELECT 'X'+x.LSHSXM_LBBH"
        End If
        strSql += ",x.LSHSXM_XMBH"
        strSql += ",x.LSHSXM_XMMC"
        strSql += ",p.LSHSXM_XMBH"
        If CurrentRowItem.ItemConn.ProviderType = DataProvider.DbCate.iORACLE Then
            strSql += ",to_number(x.LSHSXM_JS)"
            strSql += ",to_number(x.LSHSXM_MX)"
        Else
            strSql += ",x.LSHSXM_JS"
            strSql += ",x.LSHSXM_MX"
        End If
        ' Self-join: p is the row in the same category whose XMNM equals the parent of x's XMNM
        ' under the LS_XMSTRU option. Because this is a left join, an item with no such row gets a
        ' null parent code.
        strSql += " FROM " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "LSHSXM", CurrentRowItem.Year, "x")
        strSql += " left join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "LSHSXM", CurrentRowItem.Year, "p")
        strSql += " on  p.LSHSXM_LBBH=x.LSHSXM_LBBH"
        strSql += " and p.LSHSXM_XMNM= " & SQLOperator.GetParentCode(CurrentRowItem.ItemConn.ProviderType, "x.LSHSXM_XMNM", LC_Option("LS_XMSTRU", True), "")

        strSql += " where (x.LSHSXM_DWBH='" & fn_SQLStr(CurrentRowItem.Code) & "' or " & SQLOperator.GetSQLIsNull(CurrentRowItem.ItemConn.ProviderType, "x.LSHSXM_DWBH", "' '") & " = ' ')"
        strSql += " ORDER BY 1,2"

        Return CurrentTransfer.TranData(strSql)

    End Function
    ''' <summary>
    ''' Sets iProjLen before building the query, since LC_XMBH in the balance and voucher steps
    ''' slices project codes by that length.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim strSql As String = ""
        CurrentRowItem.ExpPara("iProjLen") = LC_Option("LS_XMBHLEN", True)

        ' SELECT distinct over a constant yields one type row when the table has any rows at all,
        ' and none when it is empty. Categories then add one X row each from LSXMLB.
        strSql = "SELECT distinct 'C'" & AppendColName("ProjTypeCode")
        strSql += ",'往来单位'" & AppendColName("ProjTypeName")
        strSql += " FROM " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "LSWLDW")

        strSql += vbCrLf & " union all " & vbCrLf
        strSql += " SELECT distinct 'D'"
        strSql += ",'部门核算'"
        strSql += " FROM " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "LSBMZD")

        strSql += vbCrLf & " union all " & vbCrLf
        strSql += " SELECT distinct 'E'"
        strSql += ",'个人核算'"
        strSql += " FROM " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "LSZGZD")

        strSql += vbCrLf & " union all " & vbCrLf
        strSql += " SELECT distinct 'P'"
        strSql += ",'产品核算'"
        strSql += " FROM " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "LSCP", CurrentRowItem.Year)

        strSql += vbCrLf & " union all " & vbCrLf
        If CurrentRowItem.ItemConn.ProviderType = DataProvider.DbCate.iORACLE Then
            strSql += " SELECT 'X'||LSXMLB_LBBH"
        Else
            strSql += " SELECT 'X'+LSXMLB_LBBH"
        End If
        strSql += ",LSXMLB_LBMC"
        strSql += " FROM " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "LSXMLB", CurrentRowItem.Year)
        strSql += " Order by 1"

        Return CurrentTransfer.TranData(strSql)

    End Function

    ''' <summary>
    ''' iProjCount is 4 fixed kinds plus the number of LSXMLB categories. The loops run from 0 to
    ''' iProjCount-5, one pass per category: with three categories, iProjCount is 7 and i runs 0 to
    ''' 2.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim iFixed As Integer = 4
        Dim iProjCount As Integer = iFixed + OnGetProjectCount(CurrentRowItem.ExpPara("vProj"))

        Dim strSql As String
        strSql = ""
        strSql = "SELECT k.ZWKMZD_KMBH" & AppendColName("AcctCode")
        strSql += ",k.ZWKMZD_KMMC" & AppendColName("AcctName")
        strSql += ",k.ZWKMZD_SX" & AppendColName("AcctCate")
        ' YEFX '1' maps to 1, and any other value maps to -1.
        strSql += ",case when k.ZWKMZD_YEFX='1' then 1 else -1 end" & AppendColName("AcctDC")

        ' AcctProjCount adds 1 for each of the four fixed flags set to '1', and 1 for each
        ' category found in the comma list ZWHSGX_ZXHS.
        strSql += ",case when g.ZWHSGX_DWHS='1' then 1 else 0 end "
        strSql += "+case when g.ZWHSGX_BMHS='1' then 1 else 0 end "
        strSql += "+case when g.ZWHSGX_GRHS='1' then 1 else 0 end "
        strSql += "+case when g.ZWHSGX_CPHS='1' then 1 else 0 end "

        For i As Integer = 0 To iProjCount - 5
            strSql += vbCrLf
            ' The four tests match the category as the whole list, the first entry, the last entry
            ' or a middle entry. With ZXHS 'A,B', category B matches '%,B'.
            strSql += "+case when g.ZWHSGX_ZXHS='" & fn_SQLStr(CurrentRowItem.ExpPara("vProj")(i)) & "' "
            strSql += " or g.ZWHSGX_ZXHS like '" & fn_SQLStr(CurrentRowItem.ExpPara("vProj")(i)) & ",%'"
            strSql += " or g.ZWHSGX_ZXHS like '%," & fn_SQLStr(CurrentRowItem.ExpPara("vProj")(i)) & "'"
            strSql += " or g.ZWHSGX_ZXHS like '%," & fn_SQLStr(CurrentRowItem.ExpPara("vProj")(i)) & ",%'"
            strSql += " then 1 else 0 end "
        Next
        strSql += AppendColName("AcctProjCount")
        strSql += vbCrLf
        strSql += ",case when g.ZWHSGX_DWHS='1' then 'C' else NULL end " & AppendColName("AcctProjTypeCode1")
        strSql += ",case when g.ZWHSGX_BMHS='1' then 'D' else NULL end " & AppendColName("AcctProjTypeCode2")
        strSql += ",case when g.ZWHSGX_GRHS='1' then 'E' else NULL end " & AppendColName("AcctProjTypeCode3")
        strSql += ",case when g.ZWHSGX_CPHS='1' then 'P' else NULL end " & AppendColName("AcctProjTypeCode4")
        For i As Integer = 0 To iProjCount - 5
            strSql += vbCrLf
            strSql += ",case when g.ZWHSGX_ZXHS='" & fn_SQLStr(CurrentRowItem.ExpPara("vProj")(i)) & "' "
            strSql += " or g.ZWHSGX_ZXHS like   '" & fn_SQLStr(CurrentRowItem.ExpPara("vProj")(i)) & ",%'"
            strSql += " or g.ZWHSGX_ZXHS like '%," & fn_SQLStr(CurrentRowItem.ExpPara("vProj")(i)) & "'"
            strSql += " or g.ZWHSGX_ZXHS like '%," & fn_SQLStr(CurrentRowItem.ExpPara("vProj")(i)) & ",%'"
            strSql += " then 'X" & fn_SQLStr(CurrentRowItem.ExpPara("vProj")(i)) & "' else NULL end "
            ' Integer arguments to Replace become strings, so "5" is replaced by 5+i: i=1 gives
            ' AcctProjTypeCode6, and i=5 gives AcctProjTypeCode10.
            strSql += AppendColName("AcctProjTypeCode5".Replace(5, 5 + i))
        Next
        strSql += vbCrLf
        strSql += " FROM  " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "ZWKMZD", CurrentRowItem.Year, "k")
        strSql += " ," & fn_TBName(CurrentRowItem.ExpPara("DBname"), "ZWHSGX", CurrentRowItem.Year, "g")
        strSql += " Where (k.ZWKMZD_KMBH=g.ZWHSGX_KMBH) "
        strSql += " and (g.ZWHSGX_DWBH='" & fn_SQLStr(CurrentRowItem.Code) & "')"
        strSql += " and ((k.ZWKMZD_KMLX=2 and ( k.ZWKMZD_DWBH = '" & fn_SQLStr(CurrentRowItem.Code) & "' or k.ZWKMZD_DWBH like '%," & fn_SQLStr(CurrentRowItem.Code) & ",%')) or k.ZWKMZD_KMLX=1)"
        ' This compares with = rather than LIKE, so only rows whose ZJBH is the literal '%' take
        ' part.
        strSql += " and g.ZWHSGX_ZJBH='%'"
        strSql += " and k.ZWKMZD_TX='" & fn_SQLStr(CurrentRowItem.ExpPara("m_KMTX")) & "' "
        strSql += " Order by k.ZWKMZD_KMBH"
        Dim bResult As Boolean = CurrentTransfer.TranData(strSql)
        Return bResult
    End Function

    ''' <summary>
    ''' Fills vProject with every LSXMLB category code of the year and returns how many there are.
    ''' It returns 0 and leaves vProject untouched when the table is empty.
    ''' </summary>
    Private Function OnGetProjectCount(ByRef vProject As ArrayList) As Integer
        Dim iResult As Integer = 0
        Dim strSql As String = "Select LSXMLB_LBBH"
        strSql += " from " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "LSXMLB", CurrentRowItem.Year)
        CurrentRowItem.ItemConn.CommandText = strSql
        Dim tblData As DataTable = CurrentRowItem.ItemConn.GetDataTable()
        If CheckEmpty(tblData) Then Exit Function
        vProject = New ArrayList
        For idValue = 0 To tblData.Rows.Count - 1
            vProject.Add(tblData.Rows(idValue)(0))
        Next
        iResult = vProject.Count

        Return iResult
    End Function

    ''' <summary>
    ''' The first branch gives one row per account with blank project columns. The second gives one
    ''' row per account and project combination, with the four fixed codes followed by iMaxCount
    ''' slices of XMBH. The paixu column marks which branch each row came from, 1 or 2.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim bResult As Boolean
        Dim strSql As String = ""
        strSql = "SELECT  a.ZWKMYE_KMBH" & AppendColName("AcctCode")
        Dim iValue As Object
        ' Creates iMaxCount+4 blank columns named ProjCode1 onward, so this branch has as many
        ' columns as the second. With iMaxCount 2, that is ProjCode1 to ProjCode6.
        For iValue = 1 To CurrentRowItem.ExpPara("iMaxCount") + 4
            strSql += ",' '"
            strSql += AppendColName("ProjCode1".Replace("1", iValue))
        Next
        ' Each amount is (DQYE - JFFS + DFFS) times the direction sign. With DQYE 100, JFFS 30,
        ' DFFS 10 and YEFX '1', the result is 80. Quantities use the SL columns the same way.
        strSql += ",sum((a.ZWKMYE_DQYE - a.ZWKMYE_JFFS + a.ZWKMYE_DFFS) * (case when b.ZWKMZD_YEFX='1' then 1 else -1 end))" & AppendColName("BegBal")
        strSql += ",sum((a.ZWKMYE_SLDQYE - a.ZWKMYE_SLJFFS + a.ZWKMYE_SLDFFS) * (case when b.ZWKMZD_YEFX='1' then 1 else -1 end))" & AppendColName("BegQty")
        strSql += ",1 as paixu"
        strSql += " FROM  " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "ZWKMYE", CurrentRowItem.Year, "a")
        strSql += " , " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "ZWKMZD", CurrentRowItem.Year, "b")
        strSql += " Where ( a.ZWKMYE_KMBH=b.ZWKMZD_KMBH ) "
        strSql += " and (a.ZWKMYE_DWBH='" & fn_SQLStr(CurrentRowItem.Code) & "') "
        strSql += " and ((b.ZWKMZD_KMLX=2 and ( b.ZWKMZD_DWBH = '" & fn_SQLStr(CurrentRowItem.Code) & "' or b.ZWKMZD_DWBH like '%," & fn_SQLStr(CurrentRowItem.Code) & ",%')) or b.ZWKMZD_KMLX=1)"
        strSql += " and a.ZWKMYE_KJND='" & Format(CurrentRowItem.Year, "0000") & "'"
        strSql += " and a.ZWKMYE_KJQJ='" & Format(CurrentRowItem.BegPeriod, "00") & "'"
        strSql += " and b.ZWKMZD_TX='" & fn_SQLStr(CurrentRowItem.ExpPara("m_KMTX")) & "'"
        strSql += " Group By a.ZWKMYE_KMBH"

        strSql += vbCrLf
        strSql += " UNION ALL " & vbCrLf
        strSql += " SELECT  a.ZWFZYE_KMBH"
        strSql += ",a.ZWFZYE_WLDWBH"
        strSql += ",a.ZWFZYE_BMBH"
        strSql += ",a.ZWFZYE_ZGBH"
        strSql += ",a.ZWFZYE_CPBH"
        For iValue = 0 To CurrentRowItem.ExpPara("iMaxCount") - 1
            ' Slice n of XMBH fills the column after the four fixed codes. Slice 1 lands in
            ' ProjCode5.
            strSql += "," & LC_XMBH("a.ZWFZYE_XMBH", iValue + 1, CurrentRowItem.ExpPara("iProjLen"))
        Next
        strSql += ",sum((a.ZWFZYE_DQYE - a.ZWFZYE_JFFS + a.ZWFZYE_DFFS) * (case when b.ZWKMZD_YEFX='1' then 1 else -1 end))"
        strSql += ",sum((a.ZWFZYE_SLDQYE - a.ZWFZYE_SLJFFS + a.ZWFZYE_SLDFFS) * (case when b.ZWKMZD_YEFX='1' then 1 else -1 end))"
        strSql += ",2 as paixu"
        strSql += " FROM  " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "ZWFZYE", CurrentRowItem.Year, "a")
        strSql += ", " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "ZWKMZD", CurrentRowItem.Year, "b")
        strSql += " Where ( a.ZWFZYE_KMBH=b.ZWKMZD_KMBH ) "
        strSql += " and (a.ZWFZYE_DWBH='" & fn_SQLStr(CurrentRowItem.Code) & "')"
        strSql += " and ((b.ZWKMZD_KMLX=2 and ( b.ZWKMZD_DWBH = '" & fn_SQLStr(CurrentRowItem.Code) & "' or b.ZWKMZD_DWBH like '%," & fn_SQLStr(CurrentRowItem.Code) & ",%')) or b.ZWKMZD_KMLX=1)"
        strSql += " and a.ZWFZYE_KJND='" & Format(CurrentRowItem.Year, "0000") & "'"
        strSql += " and a.ZWFZYE_KJQJ='" & Format(CurrentRowItem.BegPeriod, "00") & "' "
        strSql += " and b.ZWKMZD_TX='" & fn_SQLStr(CurrentRowItem.ExpPara("m_KMTX")) & "'"
        strSql += " group by a.ZWFZYE_KMBH,a.ZWFZYE_WLDWBH,a.ZWFZYE_BMBH,a.ZWFZYE_ZGBH,a.ZWFZYE_CPBH,a.ZWFZYE_XMBH"
        strSql += " Order By 1"

        ' Extends "Order By 1" with one position per project column and then paixu. With iMaxCount
        ' 2, the clause becomes Order By 1,2,3,4,5,6,7,paixu.
        For iValue = 1 To CurrentRowItem.ExpPara("iMaxCount") + 4
            strSql += "," & iValue + 1
        Next
        If strSql <> "" Then strSql += ",paixu"
        bResult = CurrentTransfer.TranData(strSql)
        Return bResult
    End Function


    ''' <summary>
    ''' Unlike TransferBalance, this query has no period filter, so it returns one row per account
    ''' and period across the year. Grouping also on the movement columns puts each distinct set of
    ''' movement values on a separate row.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean


        Dim bResult As Boolean
        Dim strSql As String = ""
        strSql = "SELECT  a.ZWKMYE_KMBH" & AppendColName("Code")
        strSql += ",a.ZWKMYE_KJQJ " & AppendColName("IntPeriod")
        strSql += ",sum((a.ZWKMYE_DQYE - a.ZWKMYE_JFFS + a.ZWKMYE_DFFS) * (case when b.ZWKMZD_YEFX='1' then 1 else -1 end))" & AppendColName("BegBal")
        strSql += ",sum((a.ZWKMYE_SLDQYE - a.ZWKMYE_SLJFFS + a.ZWKMYE_SLDFFS) * (case when b.ZWKMZD_YEFX='1' then 1 else -1 end))" & AppendColName("BegQty")
        strSql += ",a.ZWKMYE_JFFS" & AppendColName("DebitBal")
        strSql += ",a.ZWKMYE_DFFS" & AppendColName("CreditBal")
        strSql += ",a.ZWKMYE_SLJFFS" & AppendColName("DebitQty")
        strSql += ",a.ZWKMYE_SLDFFS" & AppendColName("CreditQty")
        strSql += " FROM  " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "ZWKMYE", CurrentRowItem.Year, "a")
        strSql += " , " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "ZWKMZD", CurrentRowItem.Year, "b")
        strSql += " Where ( a.ZWKMYE_KMBH=b.ZWKMZD_KMBH ) "
        strSql += " and (a.ZWKMYE_DWBH='" & fn_SQLStr(CurrentRowItem.Code) & "') "
        strSql += " and ((b.ZWKMZD_KMLX=2 and ( b.ZWKMZD_DWBH = '" & fn_SQLStr(CurrentRowItem.Code) & "' or b.ZWKMZD_DWBH like '%," & fn_SQLStr(CurrentRowItem.Code) & ",%')) or b.ZWKMZD_KMLX=1)"
        strSql += " and a.ZWKMYE_KJND='" & Format(CurrentRowItem.Year, "0000") & "'"
        strSql += " and b.ZWKMZD_TX='" & fn_SQLStr(CurrentRowItem.ExpPara("m_KMTX")) & "'"
        strSql += " Group By a.ZWKMYE_KMBH,a.ZWKMYE_KJQJ,a.ZWKMYE_JFFS,a.ZWKMYE_DFFS,a.ZWKMYE_SLJFFS,a.ZWKMYE_SLDFFS"
        strSql += " order By a.ZWKMYE_KMBH,a.ZWKMYE_KJQJ"
        bResult = CurrentTransfer.TranData(strSql)
        Return bResult
    End Function


    ''' <summary>
    ''' Returns one row per voucher line and auxiliary row, for unvoided vouchers (ZFF '0') of the
    ''' unit whose periods lie between BegPeriod and EndPeriod as two-digit strings. The ORDER BY
    ''' keeps the rows of each voucher together and in line order.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim bResult As Boolean
        Dim strSql As String = ""
        strSql = "SELECT p.ZWPZK_PZNM" & AppendColName("Flag")
        strSql += "," & LC_Date("p.ZWPZK_PZRQ") & AppendColName("MakeDate")
        strSql += ",p.ZWPZK_KJQJ" & AppendColName("IntPeriod")
        strSql += ",t.ZWPZLX_LXMC" & AppendColName("VchGroup")
        strSql += ",p.ZWPZK_PZBH" & AppendColName("GroupNum")
        strSql += ",p.ZWPZK_FJZS" & AppendColName("AttachmentCount")
        strSql += ",f.ZWPZFL_KMBH" & AppendColName("AcctCode")
        strSql += ",y.ZWFZYS_WLDWBH" & AppendColName("ProjCode1")
        strSql += ",y.ZWFZYS_BMBH" & AppendColName("ProjCode2")
        strSql += ",y.ZWFZYS_ZGBH" & AppendColName("ProjCode3")
        strSql += ",y.ZWFZYS_CPBH" & AppendColName("ProjCode4")
        For iValue = 0 To CurrentRowItem.ExpPara("iMaxCount") - 1
            strSql += "," & LC_XMBH("y.ZWFZYS_XMBH", iValue + 1, CurrentRowItem.ExpPara("iProjLen"))
            strSql += AppendColName("ProjCode5".Replace(5, iValue + 5))
        Next
        ' Uses the line's ZY unless it is null or empty, and falls back to the auxiliary YT.
        strSql += ",case when f.ZWPZFL_ZY is not null then case when f.ZWPZFL_ZY='' then y.ZWFZYS_YT else f.ZWPZFL_ZY end else y.ZWFZYS_YT end  " & AppendColName("Summary")

        ' JZFX '1' puts the amount in the debit column and '2' in the credit column, with 0 in the
        ' other. A line with no auxiliary rows falls back to its own amount through GetSQLIsNull.
        strSql += ",case when f.ZWPZFL_JZFX= '1' then " & SQLOperator.GetSQLIsNull(CurrentRowItem.ItemConn.ProviderType, "y.ZWFZYS_JE", "f.ZWPZFL_JE") & " else 0 end" & AppendColName("DebitBal")
        strSql += ",case when f.ZWPZFL_JZFX= '2' then " & SQLOperator.GetSQLIsNull(CurrentRowItem.ItemConn.ProviderType, "y.ZWFZYS_JE", "f.ZWPZFL_JE") & " else 0 end" & AppendColName("CreditBal")
        strSql += ",case when f.ZWPZFL_JZFX= '1' then " & SQLOperator.GetSQLIsNull(CurrentRowItem.ItemConn.ProviderType, "y.ZWFZYS_SL", "f.ZWPZFL_SL") & " else 0 end" & AppendColName("DebitQty")
        strSql += ",case when f.ZWPZFL_JZFX= '2' then " & SQLOperator.GetSQLIsNull(CurrentRowItem.ItemConn.ProviderType, "y.ZWFZYS_SL", "f.ZWPZFL_SL") & " else 0 end" & AppendColName("CreditQty")
        strSql += ",p.ZWPZK_ZDR " & AppendColName("MakeUser")
        strSql += ",f.ZWPZFL_PZNM"
        strSql += ",f.ZWPZFL_FLNM"
        strSql += ",y.ZWFZYS_YSBH"

        strSql += " from " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "ZWPZK", CurrentRowItem.Year, "p")
        strSql += " inner join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "ZWPZLX", CurrentRowItem.Year, "t")
        strSql += " on p.ZWPZK_DWBH=t.ZWPZLX_DWBH and p.ZWPZK_LXBH=t.ZWPZLX_LXBH"
        strSql += " inner join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "ZWPZFL", CurrentRowItem.Year, "f")
        strSql += " on p.ZWPZK_DWBH=f.ZWPZFL_DWBH and p.ZWPZK_PZNM=f.ZWPZFL_PZNM"
        strSql += " left  join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "ZWFZYS", CurrentRowItem.Year, "y")
        strSql += " on f.ZWPZFL_DWBH=y.ZWFZYS_DWBH and f.ZWPZFL_PZNM=y.ZWFZYS_PZNM and f.ZWPZFL_FLNM=y.ZWFZYS_FLNM"
        strSql += " where p.ZWPZK_DWBH='" & fn_SQLStr(CurrentRowItem.Code) & "' "
        strSql += " and p.ZWPZK_KJND='" & Format(CurrentRowItem.Year, "0000") & "'"
        strSql += " and p.ZWPZK_KJQJ between '" & Format(CurrentRowItem.BegPeriod, "00") & "' and '" & Format(CurrentRowItem.EndPeriod, "00") & "' "
        strSql += " and p.ZWPZK_ZFF='0' "

        strSql += " Order by p.ZWPZK_KJND,p.ZWPZK_KJQJ,p.ZWPZK_PZBH,f.ZWPZFL_FLBH,y.ZWFZYS_YSBH"
        bResult = CurrentTransfer.TranData(strSql)
        Return bResult
    End Function


    ''' <summary>
    ''' Builds SQL that cuts segment iIndex of a hyphen-separated code whose segments are iLen long,
    ''' starting at (iLen+1)*(iIndex-1)+1. With iLen 3 and iIndex 2, the cut starts at 5, so
    ''' 'A01-B02-C03' gives 'B02'. A segment made only of zeros becomes an empty string.
    ''' </summary>
    Private Function LC_XMBH(ByVal sField As String, ByVal iIndex As Long, ByVal iLen As Long)

        Return "Replace(" & SQLOperator.GetSQLSubString(CurrentRowItem.ItemConn.ProviderType, sField, (iLen + 1) * (iIndex - 1) + 1, iLen) & ",'" & Replace(Space(iLen), " ", "0") & "','')"


    End Function


    ''' <summary>
    ''' Reformats an eight-character YYYYMMDD column as YYYY-MM-DD. Oracle joins the pieces with ||,
    ''' and every other provider with +.
    ''' </summary>
    Private Function LC_Date(ByVal sFiled As String) As String
        Select Case CurrentRowItem.ItemConn.ProviderType
            Case DataProvider.DbCate.iORACLE
                Return SQLOperator.GetSQLSubString(CurrentRowItem.ItemConn.ProviderType, sFiled, 1, 4) & "" & " || '-' || " & SQLOperator.GetSQLSubString(CurrentRowItem.ItemConn.ProviderType, sFiled, 5, 2) & " || '-' || " & SQLOperator.GetSQLSubString(CurrentRowItem.ItemConn.ProviderType, sFiled, 7, 2) & ""
            Case Else
                Return SQLOperator.GetSQLSubString(CurrentRowItem.ItemConn.ProviderType, sFiled, 1, 4) & "" & " + '-' + " & SQLOperator.GetSQLSubString(CurrentRowItem.ItemConn.ProviderType, sFiled, 5, 2) & " + '-' + " & SQLOperator.GetSQLSubString(CurrentRowItem.ItemConn.ProviderType, sFiled, 7, 2) & ""

        End Select
    End Function
    Protected Overrides Function TransferICCate() As Boolean
        Dim bResult As Boolean
        Dim strSQL As String = ""

        bResult = CurrentTransfer.TranData(strSQL)
        Return bResult
    End Function
    Protected Overrides Function TransferICType() As Boolean
        Dim bResult As Boolean = False
        Dim strSql As String = ""
        strSql += ""
        bResult = CurrentTransfer.TranData(strSql)

        Return bResult

    End Function

    Protected Overrides Function TransferICItem() As Boolean

        Dim bResult As Boolean
        Dim strSQL As String = ""

        bResult = CurrentTransfer.TranData(strSQL)
        Return bResult
    End Function
    Protected Overrides Function TransferICStock() As Boolean

        Dim bResult As Boolean
        Dim strSQL As String = ""

        bResult = CurrentTransfer.TranData(strSQL)
        Return bResult
    End Function

    Protected Overrides Function TransferICBussType() As Boolean

        Dim bResult As Boolean
        Dim strSQL As String = ""

        bResult = CurrentTransfer.TranData(strSQL)
        Return bResult
    End Function

    Protected Overrides Function TransferICBal() As Boolean

        Dim bResult As Boolean
        Dim strSQL As String = ""

        bResult = CurrentTransfer.TranData(strSQL)
        Return bResult
    End Function

    Protected Overrides Function TransferICList() As Boolean

        Dim bResult As Boolean
        Dim strSQL As String = ""

        bResult = CurrentTransfer.TranData(strSQL)
        Return bResult
    End Function

    Protected Overrides Function TransferIC_Buy() As Boolean

        Dim bResult As Boolean
        Dim strSQL As String = ""

        bResult = CurrentTransfer.TranData(strSQL)
        Return bResult
    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean

        Dim bResult As Boolean
        Dim strSQL As String = ""

        bResult = CurrentTransfer.TranData(strSQL)
        Return bResult
    End Function

    Protected Overrides Function TransferWage() As Boolean
        Dim bResult As Boolean
        Dim strSql As String = ""

        bResult = CurrentTransfer.TranData(strSql)

        Return bResult

    End Function

    Protected Overrides Function TransferFA_Cate() As Boolean

        Dim bResult As Boolean
        Dim strSQL As String = ""

        bResult = CurrentTransfer.TranData(strSQL)
        Return bResult
    End Function

    Protected Overrides Function TransferFA_Card() As Boolean

        Dim bResult As Boolean
        Dim strSQL As String = ""

        bResult = CurrentTransfer.TranData(strSQL)
        Return bResult
    End Function

    Protected Overrides Function TransferFA_Depreciation() As Boolean

        Dim bResult As Boolean
        Dim strSQL As String = ""

        bResult = CurrentTransfer.TranData(strSQL)
        Return bResult
    End Function
End Class
