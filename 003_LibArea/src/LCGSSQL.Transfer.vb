' Builds the SQL that moves one unit's ledger data into the collector, with one Transfer override
' per kind of data, most of them handing a built query to CurrentTransfer.TranData. Most queries
' read year-suffixed tables for CurrentRowItem.Year, named through fn_TBName from
' ExpPara("DBname"), and filter on CurrentRowItem.Code. The overrides share state through ExpPara:
' m_KJRL and m_KMTX from GetPeriods, iProjLen from TransferProjectType, vProj from TransferAccount
' and iMaxCount from TransferDefine. Each producer must run before the queries that read its
' value. Switches on ItemConn.ProviderType pick the concatenation operator, the length function
' and number conversion.
Imports Core
Imports Core.Enums
Imports Std
Partial Public Class LCGSSQL
    Inherits LibFinCollect
    ''' <summary>
    ''' Stores in iMaxCount the largest number of hyphen-separated segments in this unit's
    ''' ZWFZYE_XMBH for Year and BegPeriod. The hyphens are counted as the length lost by removing
    ''' them, plus one, so 001-002-003 gives 11 - 9 + 1 = 3. The define data itself comes from the
    ''' base class's GetDefineData.
    ''' </summary>
    Protected Overrides Function TransferDefine() As Boolean
        Dim m_Sql As String = ""
        If CurrentRowItem.ItemConn.ProviderType = DataProvider.DbCate.MSSQL Then
            ' SQL Server names the length function len and Oracle names it length; the rest of the
            ' expression is the same.
            m_Sql = "select max(len(a.ZWFZYE_XMBH)-len(REPLACE(a.ZWFZYE_XMBH,'-','')))+1"
        Else
            m_Sql = "select max(length(a.ZWFZYE_XMBH)-length(REPLACE(a.ZWFZYE_XMBH,'-','')))+1"
        End If
        m_Sql = m_Sql & " FROM  " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "ZWFZYE", CurrentRowItem.Year, "a")
        m_Sql = m_Sql & ", " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "ZWKMZD", CurrentRowItem.Year, "b")
        m_Sql = m_Sql & " Where ( a.ZWFZYE_KMBH=b.ZWKMZD_KMBH ) "
        m_Sql = m_Sql & " and (a.ZWFZYE_DWBH='" & SqlText(CurrentRowItem.Code) & "')"
        ' An account with KMLX 1 passes this test; a KMLX 2 account passes only when ZWKMZD_DWBH
        ' equals the unit code or holds it between commas, as in ',code,'. The same account filter
        ' recurs in the balance queries.
        m_Sql = m_Sql & " and ((b.ZWKMZD_KMLX=2 and ( b.ZWKMZD_DWBH = '" & SqlText(CurrentRowItem.Code) & "' or b.ZWKMZD_DWBH like '%," & SqlText(CurrentRowItem.Code) & ",%')) or b.ZWKMZD_KMLX=1)"
        m_Sql = m_Sql & " and a.ZWFZYE_KJND='" & Format(CurrentRowItem.Year, "0000") & "'"
        m_Sql = m_Sql & " and a.ZWFZYE_KJQJ='" & Format(CurrentRowItem.BegPeriod, "00") & "' "
        m_Sql = m_Sql & " and b.ZWKMZD_TX='" & SqlText(CurrentRowItem.ExpPara("m_KMTX")) & "'"
        m_Sql = m_Sql & " Order By 1"
        CurrentRowItem.ItemConn.CommandText = m_Sql
        ' FormatValue turns the single aggregate into an integer, and TransferBalance and
        ' TransferVoucher use it to size their project columns.
        CurrentRowItem.ExpPara("iMaxCount") = Common.FormatValue(CurrentRowItem.ItemConn.GetValue, iDataFormat.Int, Nothing, -1)
        Return (Me.CurrentTransfer.TranData(MyBase.GetDefineData()))
    End Function
    ''' <summary>
    ''' Lists each period of the m_KJRL calendar for Year and turns its start and end into
    ''' year-prefixed, hyphen-joined text. On SQL Server the text comes from the first two and last
    ''' two characters of LSKJQJ_QSRQ and LSKJQJ_ZZRQ, and on Oracle from characters 1-2 and 3-4.
    ''' For any other provider only the period number is selected.
    ''' </summary>
    Protected Overrides Function TransferPeriod() As Boolean
        Dim bRet As Boolean = False
        Dim sSql As String = ""
        sSql = "SELECT LSKJQJ_QJXH" & AppendColName("IntPeriod")
        If CurrentRowItem.ItemConn.ProviderType = DataProvider.DbCate.MSSQL Then
            sSql = sSql & ",'" & CurrentRowItem.Year & "' + '-' + left(LSKJQJ_QSRQ,2) + '-' + right(LSKJQJ_QSRQ,2)" & AppendColName("StartPeriod")
            sSql = sSql & ",'" & CurrentRowItem.Year & "' + '-' + left(LSKJQJ_ZZRQ,2) + '-' + right(LSKJQJ_ZZRQ,2)" & AppendColName("EndPeriod")
        Else
            If CurrentRowItem.ItemConn.ProviderType = DataProvider.DbCate.Oracle Then
                sSql = sSql & ",'" & CurrentRowItem.Year & "' || '-' || substr(LSKJQJ_QSRQ,1,2) || '-' || substr(LSKJQJ_QSRQ,3,2)" & AppendColName("StartPeriod")
                sSql = sSql & ",'" & CurrentRowItem.Year & "' || '-' || substr(LSKJQJ_ZZRQ,1,2) || '-' || substr(LSKJQJ_ZZRQ,3,2)" & AppendColName("EndPeriod")
            End If
        End If
        sSql = sSql & " From " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "LSKJQJ", CurrentRowItem.Year)
        ' m_KJRL must already be set by GetPeriods; otherwise it still holds the empty placeholder
        ' from GetAccounts.
        sSql = sSql & " Where LSKJQJ_RLDM='" & SqlText(CurrentRowItem.ExpPara("m_KJRL")) & "'"
        sSql = sSql & " Order by LSKJQJ_QJXH "
        bRet = Me.CurrentTransfer.TranData(sSql)
        Return (bRet)
    End Function
    ''' <summary>
    ''' Unions every project item under one set of columns: type C from LSWLDW, D from LSBMZD, E
    ''' from LSZGZD, P from the Year's LSCP, and X plus the category code from LSHSXM. Column names
    ''' are given only in the first branch because a union takes its names from there. C, E and P
    ''' rows are flat, with no parent, level 1 and detail 1.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim sSql As String = ""
        sSql = " SELECT 'C'" & AppendColName("ProjTypeCode")
        sSql = sSql & ",LSWLDW_WLDWBH" & AppendColName("ProjCode")
        sSql = sSql & ",LSWLDW_DWMC" & AppendColName("ProjName")
        sSql = sSql & ",''" & AppendColName("ProjParentCode") '当前单位机构设置已删除
        sSql = sSql & ",1" & AppendColName("ProjLevel") '当前单位机构设置已删除
        sSql = sSql & ",1" & AppendColName("ProjIsDetail")
        sSql = sSql & " FROM  " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "LSWLDW", 0)
        ' Each branch keeps the current unit's rows and rows whose unit column, passed through
        ' GetSQLIsNull with ' ', equals a single space.
        sSql = sSql & " Where (LSWLDW_DWBH='" & SqlText(CurrentRowItem.Code) & "' or " & SQLOperator.GetSQLIsNull(CurrentRowItem.ItemConn.ProviderType, "LSWLDW_DWBH", "' '") & " = ' ')"
        sSql = sSql & vbCrLf & " union all " & vbCrLf
        sSql = sSql & " SELECT 'D'"
        sSql = sSql & ",LSBMZD_BMBH"
        sSql = sSql & ",LSBMZD_BMMC"
        ' Department parents are derived by GetParentCode from the department code and the system
        ' option ZW_BMSTRU.
        sSql = sSql & "," & SQLOperator.GetParentCode(CurrentRowItem.ItemConn.ProviderType, "LSBMZD_BMBH", LC_Option("ZW_BMSTRU", True), "")
        ' Oracle's UNION ALL needs matching types and the earlier branches supply the numeric
        ' literal 1, so the stored level and detail values are converted to numbers here.
        If CurrentRowItem.ItemConn.ProviderType = DataProvider.DbCate.Oracle Then
            sSql = sSql & ",to_number(LSBMZD_JS)"
            sSql = sSql & ",to_number(LSBMZD_MX)"
        Else
            sSql = sSql & ",LSBMZD_JS"
            sSql = sSql & ",LSBMZD_MX"
        End If
        sSql = sSql & " FROM " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "LSBMZD", 0)
        sSql = sSql & " Where (LSBMZD_DWBH='" & SqlText(CurrentRowItem.Code) & "' or " & SQLOperator.GetSQLIsNull(CurrentRowItem.ItemConn.ProviderType, "LSBMZD_DWBH", "' '") & " = ' ')"
        sSql = sSql & vbCrLf & " union all " & vbCrLf
        sSql = sSql & " SELECT 'E'"
        sSql = sSql & ",LSZGZD_ZGBH"
        sSql = sSql & ",LSZGZD_ZGXM"
        sSql = sSql & ",''"
        sSql = sSql & ",1"
        sSql = sSql & ",1"
        sSql = sSql & " FROM " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "LSZGZD", 0)
        sSql = sSql & " Where (LSZGZD_DWBH='" & SqlText(CurrentRowItem.Code) & "' or " & SQLOperator.GetSQLIsNull(CurrentRowItem.ItemConn.ProviderType, "LSZGZD_DWBH", "' '") & " = ' ')"
        sSql = sSql & vbCrLf & " union all " & vbCrLf
        sSql = sSql & " SELECT 'P'"
        sSql = sSql & ",LSCP_CPBH"
        sSql = sSql & ",LSCP_CPMC"
        sSql = sSql & ",''"
        sSql = sSql & ",1"
        sSql = sSql & ",1"
        sSql = sSql & " FROM " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "LSCP", CurrentRowItem.Year)
        sSql = sSql & " Where (LSCP_DWBH='" & SqlText(CurrentRowItem.Code) & "' or " & SQLOperator.GetSQLIsNull(CurrentRowItem.ItemConn.ProviderType, "LSCP_DWBH", "' '") & " = ' ')"
        sSql = sSql & vbCrLf & " union all " & vbCrLf
        If CurrentRowItem.ItemConn.ProviderType = DataProvider.DbCate.Oracle Then
            sSql = sSql & " SELECT 'X'||x.LSHSXM_LBBH"
        Else
            sSql = sSql & " SELECT 'X'+x.LSHSXM_LBBH"
        End If
        sSql = sSql & ",x.LSHSXM_XMBH"
        sSql = sSql & ",x.LSHSXM_XMMC"
        sSql = sSql & ",p.LSHSXM_XMBH"
        If CurrentRowItem.ItemConn.ProviderType = DataProvider.DbCate.Oracle Then
            sSql = sSql & ",to_number(x.LSHSXM_JS)"
            sSql = sSql & ",to_number(x.LSHSXM_MX)"
        Else
            sSql = sSql & ",x.LSHSXM_JS"
            sSql = sSql & ",x.LSHSXM_MX"
        End If
        ' LSHSXM is joined to itself: p is the row in the same category whose XMNM equals the
        ' parent GetParentCode derives from x's XMNM under option LS_XMSTRU. The left join keeps
        ' items that have no such row, with a null parent.
        sSql = sSql & " FROM " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "LSHSXM", CurrentRowItem.Year, "x")
        sSql = sSql & " left join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "LSHSXM", CurrentRowItem.Year, "p")
        sSql = sSql & " on  p.LSHSXM_LBBH=x.LSHSXM_LBBH"
        sSql = sSql & " and p.LSHSXM_XMNM= " & SQLOperator.GetParentCode(CurrentRowItem.ItemConn.ProviderType, "x.LSHSXM_XMNM", LC_Option("LS_XMSTRU", True), "")
        sSql = sSql & " where (x.LSHSXM_DWBH='" & SqlText(CurrentRowItem.Code) & "' or " & SQLOperator.GetSQLIsNull(CurrentRowItem.ItemConn.ProviderType, "x.LSHSXM_DWBH", "' '") & " = ' ')"
        sSql = sSql & " ORDER BY 1,2"
        Return (Me.CurrentTransfer.TranData(sSql))
    End Function
    ''' <summary>
    ''' Saves option LS_XMBHLEN as iProjLen for LC_XMBH, then lists the project types. C, D, E and P
    ''' each get one row with a fixed label, but only when their table has a row, since SELECT
    ''' DISTINCT of a constant over an empty table returns nothing. X types come one per LSXMLB row
    ''' of the Year, as 'X' plus the category code, with its name.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim sSql As String = ""
        CurrentRowItem.ExpPara("iProjLen") = LC_Option("LS_XMBHLEN", True)

        sSql = "SELECT distinct 'C'" & AppendColName("ProjTypeCode")
        sSql = sSql & ",'往来单位'" & AppendColName("ProjTypeName")
        sSql = sSql & " FROM " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "LSWLDW", 0)
        sSql = sSql & vbCrLf & " union all " & vbCrLf
        sSql = sSql & " SELECT distinct 'D'"
        sSql = sSql & ",'部门核算'"
        sSql = sSql & " FROM " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "LSBMZD", 0)
        sSql = sSql & vbCrLf & " union all " & vbCrLf
        sSql = sSql & " SELECT distinct 'E'"
        sSql = sSql & ",'个人核算'"
        sSql = sSql & " FROM " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "LSZGZD", 0)
        sSql = sSql & vbCrLf & " union all " & vbCrLf
        sSql = sSql & " SELECT distinct 'P'"
        sSql = sSql & ",'产品核算'"
        sSql = sSql & " FROM " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "LSCP", CurrentRowItem.Year)
        sSql = sSql & vbCrLf & " union all " & vbCrLf
        If CurrentRowItem.ItemConn.ProviderType = DataProvider.DbCate.Oracle Then
            sSql = sSql & " SELECT 'X'||LSXMLB_LBBH"
        Else
            sSql = sSql & " SELECT 'X'+LSXMLB_LBBH"
        End If
        sSql = sSql & ",LSXMLB_LBMC"
        sSql = sSql & " FROM " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "LSXMLB", CurrentRowItem.Year)
        sSql = sSql & " Order by 1"
        Return (Me.CurrentTransfer.TranData(sSql))
    End Function
    ''' <summary>
    ''' Lists the unit's accounts for Year and chart m_KMTX with their project setup from ZWHSGX.
    ''' Both loops run once per LSXMLB category, from 0 to iMaxProcCount - 5, which is the count
    ''' minus one. With no categories vProj keeps its earlier value and the loops add nothing.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        '科目ID,科目编码,科目名称,科目类型,余额方向,往来单位
        '部门,个人,产品,最后一个项目
        '核算类型,余额方向,科目类型,是否末级
        '+1+1表示科目编码,科目名称
        Dim vProj As ArrayList = CurrentRowItem.ExpPara("vProj")
        ' The 4 stands for the fixed C, D, E and P flags, and the categories follow them.
        Dim iMaxProcCount As Integer = 4 + Me.OnGetProjectCount(vProj)
        ' The loops read vProj back through ExpPara, so the list filled by OnGetProjectCount has
        ' to be written there first.
        CurrentRowItem.ExpPara("vProj") = vProj
        Dim sSql As String = ""
        sSql = "SELECT k.ZWKMZD_KMBH" & AppendColName("AcctCode")
        sSql = sSql & ",k.ZWKMZD_KMMC" & AppendColName("AcctName")
        sSql = sSql & ",k.ZWKMZD_SX" & AppendColName("AcctCate")
        sSql = sSql & ",case when k.ZWKMZD_YEFX='1' then 1 else -1 end" & AppendColName("AcctDC")
        ' AcctProjCount adds 1 for each of the four flags set to '1' and 1 for each category found
        ' in the comma-separated ZWHSGX_ZXHS. The four patterns match the code alone, first, last
        ' or in the middle: for ZXHS 01,03 category 01 matches as prefix, 03 as suffix and 02 not
        ' at all, adding 2.
        sSql = sSql & ",case when g.ZWHSGX_DWHS='1' then 1 else 0 end "
        sSql = sSql & "+case when g.ZWHSGX_BMHS='1' then 1 else 0 end "
        sSql = sSql & "+case when g.ZWHSGX_GRHS='1' then 1 else 0 end "
        sSql = sSql & "+case when g.ZWHSGX_CPHS='1' then 1 else 0 end "
        For n As Integer = 0 To iMaxProcCount - 5
            sSql = sSql & vbCrLf
            sSql = sSql & "+case when g.ZWHSGX_ZXHS='" & SqlText(CurrentRowItem.ExpPara("vProj")(n)) & "' "
            sSql = sSql & " or g.ZWHSGX_ZXHS like '" & SqlText(CurrentRowItem.ExpPara("vProj")(n)) & ",%'"
            sSql = sSql & " or g.ZWHSGX_ZXHS like '%," & SqlText(CurrentRowItem.ExpPara("vProj")(n)) & "'"
            sSql = sSql & " or g.ZWHSGX_ZXHS like '%," & SqlText(CurrentRowItem.ExpPara("vProj")(n)) & ",%'"
            sSql = sSql & " then 1 else 0 end "
        Next
        sSql = sSql & AppendColName("AcctProjCount")
        sSql = sSql & vbCrLf
        ' Type columns 1 to 4 hold C, D, E or P when the matching flag is '1' and NULL otherwise.
        sSql = sSql & ",case when g.ZWHSGX_DWHS='1' then 'C' else NULL end " & AppendColName("AcctProjTypeCode1")
        sSql = sSql & ",case when g.ZWHSGX_BMHS='1' then 'D' else NULL end " & AppendColName("AcctProjTypeCode2")
        sSql = sSql & ",case when g.ZWHSGX_GRHS='1' then 'E' else NULL end " & AppendColName("AcctProjTypeCode3")
        sSql = sSql & ",case when g.ZWHSGX_CPHS='1' then 'P' else NULL end " & AppendColName("AcctProjTypeCode4")
        For n As Integer = 0 To iMaxProcCount - 5
            sSql = sSql & vbCrLf
            sSql = sSql & ",case when g.ZWHSGX_ZXHS='" & SqlText(CurrentRowItem.ExpPara("vProj")(n)) & "' "
            sSql = sSql & " or g.ZWHSGX_ZXHS like   '" & SqlText(CurrentRowItem.ExpPara("vProj")(n)) & ",%'"
            sSql = sSql & " or g.ZWHSGX_ZXHS like '%," & SqlText(CurrentRowItem.ExpPara("vProj")(n)) & "'"
            sSql = sSql & " or g.ZWHSGX_ZXHS like '%," & SqlText(CurrentRowItem.ExpPara("vProj")(n)) & ",%'"
            sSql = sSql & " then 'X" & SqlText(CurrentRowItem.ExpPara("vProj")(n)) & "' else NULL end "
            ' The column name swaps the 5 in AcctProjTypeCode5 for 5 + n, so the first category
            ' goes to column 5, the second to 6, and so on. A matched category yields 'X' plus its
            ' code, the same code TransferProjectType gives that type.
            sSql = sSql & AppendColName("AcctProjTypeCode5".Replace(CStr(5), CStr(5 + n)))
        Next
        sSql = sSql & vbCrLf
        sSql = sSql & " FROM  " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "ZWKMZD", CurrentRowItem.Year, "k")
        sSql = sSql & " ," & fn_TBName(CurrentRowItem.ExpPara("DBname"), "ZWHSGX", CurrentRowItem.Year, "g")
        sSql = sSql & " Where (k.ZWKMZD_KMBH=g.ZWHSGX_KMBH) "
        sSql = sSql & " and (g.ZWHSGX_DWBH='" & SqlText(CurrentRowItem.Code) & "')"
        sSql = sSql & " and ((k.ZWKMZD_KMLX=2 and ( k.ZWKMZD_DWBH = '" & SqlText(CurrentRowItem.Code) & "' or k.ZWKMZD_DWBH like '%," & SqlText(CurrentRowItem.Code) & ",%')) or k.ZWKMZD_KMLX=1)"
        ' ZJBH is compared with =, so only rows whose value is a literal percent sign are taken.
        sSql = sSql & " and g.ZWHSGX_ZJBH='%'"
        sSql = sSql & " and k.ZWKMZD_TX='" & SqlText(CurrentRowItem.ExpPara("m_KMTX")) & "' "
        sSql = sSql & " Order by k.ZWKMZD_KMBH"

        Return (Me.CurrentTransfer.TranData(sSql))
    End Function
    ''' <summary>
    ''' Replaces vProject through ByRef with a new list of every LSXMLB_LBBH for the Year and
    ''' returns its size. On an empty result it returns 0 and leaves vProject untouched.
    ''' </summary>
    Private Function OnGetProjectCount(ByRef vProject As ArrayList) As Integer
        Dim iRet As Integer = 0
        Dim rsTmp As DataTable
        Dim sSql As String
        sSql = "Select LSXMLB_LBBH"
        sSql = sSql & " from " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "LSXMLB", CurrentRowItem.Year)
        CurrentRowItem.ItemConn.CommandText = sSql
        rsTmp = CurrentRowItem.ItemConn.GetDataTable
        If Common.CheckEmpty(rsTmp) Then
            Exit Function
        End If
        vProject = New ArrayList
        For n As Integer = 0 To rsTmp.Rows.Count - 1
            vProject.Add(rsTmp.Rows(n)(0))
        Next
        iRet = vProject.Count
        OnGetProjectCount = iRet
    End Function
    ''' <summary>
    ''' Returns opening balances for Year and BegPeriod in two branches. Account totals come from
    ''' ZWKMYE with paixu 1, and detail from ZWFZYE by WLDWBH, BMBH, ZGBH, CPBH and iMaxCount
    ''' segments of XMBH comes with paixu 2. Both branches give 1 + (iMaxCount + 4) + 3 columns, so
    ''' the union lines up.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        '科目编码,个人,部门,供应商,产品,项目1,项目2,项目3,项目4,
        '项目5,...,期初余额,余额方向,科目类型,期初数量,年,月,排序
        Dim sSql As String = ""
        sSql = "SELECT  a.ZWKMYE_KMBH" & AppendColName("AcctCode")
        ' Placeholder columns ProjCode1 to ProjCode(iMaxCount + 4) are filled with ' ' to match
        ' the detail branch's project columns.
        For n As Object = 1 To CurrentRowItem.ExpPara("iMaxCount") + 4
            sSql = sSql & ",' '"
            sSql = sSql & AppendColName("ProjCode1".Replace("1", CStr(n)))
        Next
        ' The opening balance is DQYE - JFFS + DFFS signed by direction: DQYE 100, JFFS 30 and
        ' DFFS 10 give 80, kept when ZWKMZD_YEFX is '1' and turned to -80 otherwise. Quantities
        ' follow the same rule.
        sSql = sSql & ",sum((a.ZWKMYE_DQYE - a.ZWKMYE_JFFS + a.ZWKMYE_DFFS) * (case when b.ZWKMZD_YEFX='1' then 1 else -1 end))" & AppendColName("BegBal")
        sSql = sSql & ",sum((a.ZWKMYE_SLDQYE - a.ZWKMYE_SLJFFS + a.ZWKMYE_SLDFFS) * (case when b.ZWKMZD_YEFX='1' then 1 else -1 end))" & AppendColName("BegQty")
        sSql = sSql & ",1 as paixu"
        sSql = sSql & " FROM  " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "ZWKMYE", CurrentRowItem.Year, "a")
        sSql = sSql & " , " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "ZWKMZD", CurrentRowItem.Year, "b")
        sSql = sSql & " Where ( a.ZWKMYE_KMBH=b.ZWKMZD_KMBH ) "
        sSql = sSql & " and (a.ZWKMYE_DWBH='" & SqlText(CurrentRowItem.Code) & "') "
        sSql = sSql & " and ((b.ZWKMZD_KMLX=2 and ( b.ZWKMZD_DWBH = '" & SqlText(CurrentRowItem.Code) & "' or b.ZWKMZD_DWBH like '%," & SqlText(CurrentRowItem.Code) & ",%')) or b.ZWKMZD_KMLX=1)"
        sSql = sSql & " and a.ZWKMYE_KJND='" & Format(CurrentRowItem.Year, "0000") & "'"
        sSql = sSql & " and a.ZWKMYE_KJQJ='" & Format(CurrentRowItem.BegPeriod, "00") & "'"
        sSql = sSql & " and b.ZWKMZD_TX='" & SqlText(CurrentRowItem.ExpPara("m_KMTX")) & "'"
        sSql = sSql & " Group By a.ZWKMYE_KMBH"
        sSql = sSql & vbCrLf & " UNION ALL " & vbCrLf
        sSql = sSql & " SELECT  a.ZWFZYE_KMBH"
        sSql = sSql & ",a.ZWFZYE_WLDWBH"
        sSql = sSql & ",a.ZWFZYE_BMBH"
        sSql = sSql & ",a.ZWFZYE_ZGBH"
        sSql = sSql & ",a.ZWFZYE_CPBH"
        For n As Object = 0 To CurrentRowItem.ExpPara("iMaxCount") - 1
            ' Segment n + 1 of XMBH becomes project column 5 + n, and LC_XMBH empties segments
            ' made only of zeros.
            sSql = sSql & "," & LC_XMBH("a.ZWFZYE_XMBH", n + 1, CInt(CurrentRowItem.ExpPara("iProjLen")))
        Next
        sSql = sSql & ",sum((a.ZWFZYE_DQYE - a.ZWFZYE_JFFS + a.ZWFZYE_DFFS) * (case when b.ZWKMZD_YEFX='1' then 1 else -1 end))"
        sSql = sSql & ",sum((a.ZWFZYE_SLDQYE - a.ZWFZYE_SLJFFS + a.ZWFZYE_SLDFFS) * (case when b.ZWKMZD_YEFX='1' then 1 else -1 end))"
        sSql = sSql & ",2 as paixu"
        sSql = sSql & " FROM  " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "ZWFZYE", CurrentRowItem.Year, "a")
        sSql = sSql & ", " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "ZWKMZD", CurrentRowItem.Year, "b")
        sSql = sSql & " Where ( a.ZWFZYE_KMBH=b.ZWKMZD_KMBH ) "
        sSql = sSql & " and (a.ZWFZYE_DWBH='" & SqlText(CurrentRowItem.Code) & "')"
        sSql = sSql & " and ((b.ZWKMZD_KMLX=2 and ( b.ZWKMZD_DWBH = '" & SqlText(CurrentRowItem.Code) & "' or b.ZWKMZD_DWBH like '%," & SqlText(CurrentRowItem.Code) & ",%')) or b.ZWKMZD_KMLX=1)"
        sSql = sSql & " and a.ZWFZYE_KJND='" & Format(CurrentRowItem.Year, "0000") & "'"
        sSql = sSql & " and a.ZWFZYE_KJQJ='" & Format(CurrentRowItem.BegPeriod, "00") & "' "
        sSql = sSql & " and b.ZWKMZD_TX='" & SqlText(CurrentRowItem.ExpPara("m_KMTX")) & "'"
        sSql = sSql & " group by a.ZWFZYE_KMBH,a.ZWFZYE_WLDWBH,a.ZWFZYE_BMBH,a.ZWFZYE_ZGBH,a.ZWFZYE_CPBH,a.ZWFZYE_XMBH"
        ' The sort lists each column from 1 to iMaxCount + 5, then paixu. Because & binds looser
        ' than +, each step appends n + 1, so iMaxCount 2 gives Order By 1,2,3,4,5,6,7,paixu.
        sSql = sSql & " Order By 1"
        For n As Object = 1 To CurrentRowItem.ExpPara("iMaxCount") + 4
            sSql = sSql & "," & n + 1
        Next
        If sSql <> "" Then
            sSql = sSql & ",paixu"
        End If
        Return (Me.CurrentTransfer.TranData(sSql))
    End Function
    ''' <summary>
    ''' For each account and each period of the whole Year, with no period filter, returns the
    ''' opening balance and quantity by the same signed formula as TransferBalance. The period's
    ''' stored debit and credit amounts and quantities come with them.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        '科目编码,期间,期初余额,余额方向,期初数量,期初数量
        '借方余额,贷方余额,借方数量,贷方数量
        Dim sSql As String = ""
        sSql = "SELECT  a.ZWKMYE_KMBH" & AppendColName("Code")
        sSql = sSql & ",a.ZWKMYE_KJQJ " & AppendColName("IntPeriod")
        sSql = sSql & ",sum((a.ZWKMYE_DQYE - a.ZWKMYE_JFFS + a.ZWKMYE_DFFS) * (case when b.ZWKMZD_YEFX='1' then 1 else -1 end))" & AppendColName("BegBal")
        sSql = sSql & ",sum((a.ZWKMYE_SLDQYE - a.ZWKMYE_SLJFFS + a.ZWKMYE_SLDFFS) * (case when b.ZWKMZD_YEFX='1' then 1 else -1 end))" & AppendColName("BegQty")
        sSql = sSql & ",a.ZWKMYE_JFFS" & AppendColName("DebitBal")
        sSql = sSql & ",a.ZWKMYE_DFFS" & AppendColName("CreditBal")
        sSql = sSql & ",a.ZWKMYE_SLJFFS" & AppendColName("DebitQty")
        sSql = sSql & ",a.ZWKMYE_SLDFFS" & AppendColName("CreditQty")
        sSql = sSql & " FROM  " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "ZWKMYE", CurrentRowItem.Year, "a")
        sSql = sSql & " , " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "ZWKMZD", CurrentRowItem.Year, "b")
        sSql = sSql & " Where ( a.ZWKMYE_KMBH=b.ZWKMZD_KMBH ) "
        sSql = sSql & " and (a.ZWKMYE_DWBH='" & SqlText(CurrentRowItem.Code) & "') "
        sSql = sSql & " and ((b.ZWKMZD_KMLX=2 and ( b.ZWKMZD_DWBH = '" & SqlText(CurrentRowItem.Code) & "' or b.ZWKMZD_DWBH like '%," & SqlText(CurrentRowItem.Code) & ",%')) or b.ZWKMZD_KMLX=1)"
        sSql = sSql & " and a.ZWKMYE_KJND='" & Format(CurrentRowItem.Year, "0000") & "'"
        sSql = sSql & " and b.ZWKMZD_TX='" & SqlText(CurrentRowItem.ExpPara("m_KMTX")) & "'"
        sSql = sSql & " Group By a.ZWKMYE_KMBH,a.ZWKMYE_KJQJ,a.ZWKMYE_JFFS,a.ZWKMYE_DFFS,a.ZWKMYE_SLJFFS,a.ZWKMYE_SLDFFS"
        sSql = sSql & " order By a.ZWKMYE_KMBH,a.ZWKMYE_KJQJ"
        Return (Me.CurrentTransfer.TranData(sSql))

    End Function
    ''' <summary>
    ''' Returns one row per ZWFZYS row, or per ZWPZFL row that has none, for the unit's vouchers in
    ''' Year between BegPeriod and EndPeriod with ZWPZK_ZFF '0'. ZWPZLX and ZWPZFL are inner joins,
    ''' so a voucher without a matching type or entries is dropped. ZWFZYS is a left join, so its
    ''' columns are null where it has no row.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim sSql As String = ""
        sSql = "SELECT p.ZWPZK_PZNM" & AppendColName("Flag")
        sSql = sSql & "," & LC_Date("p.ZWPZK_PZRQ") & AppendColName("MakeDate")
        sSql = sSql & ",p.ZWPZK_KJQJ" & AppendColName("IntPeriod")
        sSql = sSql & ",t.ZWPZLX_LXMC" & AppendColName("VchGroup")
        sSql = sSql & ",p.ZWPZK_PZBH" & AppendColName("GroupNum")
        sSql = sSql & ",p.ZWPZK_FJZS" & AppendColName("AttachmentCount")
        sSql = sSql & ",f.ZWPZFL_KMBH" & AppendColName("AcctCode")
        sSql = sSql & ",y.ZWFZYS_WLDWBH" & AppendColName("ProjCode1")
        sSql = sSql & ",y.ZWFZYS_BMBH" & AppendColName("ProjCode2")
        sSql = sSql & ",y.ZWFZYS_ZGBH" & AppendColName("ProjCode3")
        sSql = sSql & ",y.ZWFZYS_CPBH" & AppendColName("ProjCode4")
        For n As Object = 0 To CurrentRowItem.ExpPara("iMaxCount") - 1
            sSql = sSql & "," & LC_XMBH("y.ZWFZYS_XMBH", n + 1, CInt(CurrentRowItem.ExpPara("iProjLen")))
            sSql = sSql & AppendColName("ProjCode5".Replace("5", CStr(5 + n)))
        Next
        ' Summary takes ZWPZFL_ZY unless it is null or empty, and falls back to ZWFZYS_YT
        ' otherwise.
        sSql = sSql & ",case when f.ZWPZFL_ZY is not null then case when f.ZWPZFL_ZY='' then y.ZWFZYS_YT else f.ZWPZFL_ZY end else y.ZWFZYS_YT end  " & AppendColName("Summary")
        ' JZFX '1' puts the amount in DebitBal and '2' puts it in CreditBal, with 0 on the other
        ' side. The amount is ZWFZYS_JE passed through GetSQLIsNull with ZWPZFL_JE as the
        ' replacement, and quantities follow the same pattern.
        sSql = sSql & ",case when f.ZWPZFL_JZFX= '1' then " & SQLOperator.GetSQLIsNull(CurrentRowItem.ItemConn.ProviderType, "y.ZWFZYS_JE", "f.ZWPZFL_JE") & " else 0 end" & AppendColName("DebitBal")
        sSql = sSql & ",case when f.ZWPZFL_JZFX= '2' then " & SQLOperator.GetSQLIsNull(CurrentRowItem.ItemConn.ProviderType, "y.ZWFZYS_JE", "f.ZWPZFL_JE") & " else 0 end" & AppendColName("CreditBal")
        sSql = sSql & ",case when f.ZWPZFL_JZFX= '1' then " & SQLOperator.GetSQLIsNull(CurrentRowItem.ItemConn.ProviderType, "y.ZWFZYS_SL", "f.ZWPZFL_SL") & " else 0 end" & AppendColName("DebitQty")
        sSql = sSql & ",case when f.ZWPZFL_JZFX= '2' then " & SQLOperator.GetSQLIsNull(CurrentRowItem.ItemConn.ProviderType, "y.ZWFZYS_SL", "f.ZWPZFL_SL") & " else 0 end" & AppendColName("CreditQty")
        sSql = sSql & ",p.ZWPZK_ZDR " & AppendColName("MakeUser")
        ' The last three columns get no collector name; they repeat the keys used in the joins and
        ' the sort.
        sSql = sSql & ",f.ZWPZFL_PZNM"
        sSql = sSql & ",f.ZWPZFL_FLNM"
        sSql = sSql & ",y.ZWFZYS_YSBH"
        sSql = sSql & " from " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "ZWPZK", CurrentRowItem.Year, "p")
        sSql = sSql & " inner join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "ZWPZLX", CurrentRowItem.Year, "t")
        sSql = sSql & " on p.ZWPZK_DWBH=t.ZWPZLX_DWBH and p.ZWPZK_LXBH=t.ZWPZLX_LXBH"
        sSql = sSql & " inner join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "ZWPZFL", CurrentRowItem.Year, "f")
        sSql = sSql & " on p.ZWPZK_DWBH=f.ZWPZFL_DWBH and p.ZWPZK_PZNM=f.ZWPZFL_PZNM"
        sSql = sSql & " left  join " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "ZWFZYS", CurrentRowItem.Year, "y")
        sSql = sSql & " on f.ZWPZFL_DWBH=y.ZWFZYS_DWBH and f.ZWPZFL_PZNM=y.ZWFZYS_PZNM and f.ZWPZFL_FLNM=y.ZWFZYS_FLNM"

        sSql = sSql & " where p.ZWPZK_DWBH='" & SqlText(CurrentRowItem.Code) & "' "
        sSql = sSql & " and p.ZWPZK_KJND='" & Format(CurrentRowItem.Year, "0000") & "'"
        ' Periods are compared as two-digit text, so BegPeriod 1 and EndPeriod 12 give between
        ' '01' and '12'.
        sSql = sSql & " and p.ZWPZK_KJQJ between '" & Format(CurrentRowItem.BegPeriod, "00") & "' and '" & Format(CurrentRowItem.EndPeriod, "00") & "' "
        sSql = sSql & " and p.ZWPZK_ZFF='0' "

        sSql = sSql & " Order by p.ZWPZK_KJND,p.ZWPZK_KJQJ,p.ZWPZK_PZBH,f.ZWPZFL_FLBH,y.ZWFZYS_YSBH"
        Return (Me.CurrentTransfer.TranData(sSql))
    End Function

    ''' <summary>
    ''' Returns SQL that cuts segment iIndex out of a field of iLen-wide parts with one separator
    ''' character between them, starting at (iLen + 1) * (iIndex - 1) + 1. With iLen 3, segment 2 of
    ''' 001-002-003 starts at 5 and gives 002. The outer Replace removes a run of iLen zeros, so a
    ''' segment of 000 becomes empty.
    ''' </summary>
    Private Function LC_XMBH(ByVal sField As String, ByVal iIndex As Long, ByVal iLen As Long)
        Return ("Replace(" & SQLOperator.GetSQLSubString(CurrentRowItem.ItemConn.ProviderType, sField, (iLen + 1) * (iIndex - 1) + 1, CStr(iLen)) & ",'" & Replace(Space(CInt(iLen)), " ", "0") & "','')")
    End Function
    ''' <summary>
    ''' Rebuilds an eight-character date value as characters 1-4, 5-6 and 7-8 joined by hyphens,
    ''' using || for Oracle and + for any other provider.
    ''' </summary>
    Private Function LC_Date(ByVal sFiled As String) As String
        Select Case CurrentRowItem.ItemConn.ProviderType
            Case DataProvider.DbCate.Oracle
                Return (SQLOperator.GetSQLSubString(CurrentRowItem.ItemConn.ProviderType, sFiled, 1, CStr(4)) & " || '-' || " & SQLOperator.GetSQLSubString(CurrentRowItem.ItemConn.ProviderType, sFiled, 5, CStr(2)) & " || '-' || " & SQLOperator.GetSQLSubString(CurrentRowItem.ItemConn.ProviderType, sFiled, 7, CStr(2)))
            Case Else
                Return (SQLOperator.GetSQLSubString(CurrentRowItem.ItemConn.ProviderType, sFiled, 1, CStr(4)) & " + '-' + " & SQLOperator.GetSQLSubString(CurrentRowItem.ItemConn.ProviderType, sFiled, 5, CStr(2)) & " + '-' + " & SQLOperator.GetSQLSubString(CurrentRowItem.ItemConn.ProviderType, sFiled, 7, CStr(2)))
        End Select
    End Function
    Protected Overrides Function TransferICCate() As Boolean
        Dim sSql As String = ""
        Return (Me.CurrentTransfer.TranData(sSql))
    End Function
    Protected Overrides Function TransferICType() As Boolean
        Dim sSql As String = ""
        sSql = ""
        Return (Me.CurrentTransfer.TranData(sSql))
    End Function
    Protected Overrides Function TransferICItem() As Boolean
        Dim sSql As String = ""
        Return (Me.CurrentTransfer.TranData(sSql))
    End Function
    Protected Overrides Function TransferICStock() As Boolean
        Dim sSql As String = ""
        Return (Me.CurrentTransfer.TranData(sSql))
    End Function
    Protected Overrides Function TransferICBussType() As Boolean
        Dim sSql As String = ""
        Return (Me.CurrentTransfer.TranData(sSql))
    End Function
    Protected Overrides Function TransferICBal() As Boolean
        Dim sSql As String = ""

        Return (Me.CurrentTransfer.TranData(sSql))
    End Function
    Protected Overrides Function TransferICList() As Boolean
        Dim sSql As String = ""
        Return (Me.CurrentTransfer.TranData(sSql))
    End Function
    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim sSql As String = ""
        Return (Me.CurrentTransfer.TranData(sSql))
    End Function
    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim sSql As String = ""
        Return (Me.CurrentTransfer.TranData(sSql))
    End Function
    Protected Overrides Function TransferWage() As Boolean
        Dim sSql As String = ""
        Return (Me.CurrentTransfer.TranData(sSql))
    End Function
    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim sSql As String = ""

        Return (Me.CurrentTransfer.TranData(sSql))
    End Function
    Protected Overrides Function TransferFA_Card() As Boolean
        Dim sSql As String = ""

        Return (Me.CurrentTransfer.TranData(sSql))
    End Function
    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim sSql As String = ""

        Return (Me.CurrentTransfer.TranData(sSql))
    End Function
End Class
