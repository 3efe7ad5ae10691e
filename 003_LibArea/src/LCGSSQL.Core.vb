' Connects a finance-collection job to SQL Server databases that hold an LSDWCN table. Each unit
' in a database's LSBZDW table becomes an account item. The code then answers year, period and
' option lookups for the item being collected. Initial fixes the provider type and registers table
' checks. GetAccounts walks each database from OnLoadDB, calls OnLoadAcct for it, and copies the
' owner that call leaves in mOwner into the item's ExpPara, so the two calls must stay paired. The
' later lookups run on CurrentRowItem.ItemConn and name their tables through fn_TBName from
' ExpPara("DBname"); GetPeriods also stores m_KJRL and m_KMTX, which the transfer queries filter
' on.
Imports Core
Imports Core.Enums
Imports Std
Partial Public Class LCGSSQL
    Inherits LibFinCollect
    ''' <summary>The owner of the tables in the database OnLoadAcct last read.</summary>
    Private mOwner As String
    ''' <summary>
    ''' Fixes the provider as SQL Server before any connection exists, since OnLoadDB, OnLoadAcct
    ''' and GetAccounts pass DataBaseType to CreateProvider. Each Checker pairs a numeric code with
    ''' a table name, and one table can appear under several codes, as ZWKMZD does under 104, 105
    ''' and 110.
    ''' </summary>
    Protected Overrides Sub Initial()
        CurrentMainConfig.DataBaseType = DataProvider.DbCate.MSSQL
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "ZWKMZD"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "ZWHSGX"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "ZWFZYE"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "ZWKMZD"))

        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "ZWKMYE"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "ZWKMZD"))

        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(101, "LSKJQJ"))

        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "LSWLDW"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "LSBMZD"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "LSZGZD"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "LSCP"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "LSHSXM"))

        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "LSWLDW"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "LSBMZD"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "LSZGZD"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "LSCP"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "LSXMLB"))

        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "ZWPZK"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "ZWPZLX"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "ZWPZFL"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "ZWFZYS"))
    End Sub
    Protected Overrides Function AutoGet() As Boolean
        Return (False)
    End Function
    Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of SearchParameter)
        Return (Nothing)
    End Function
    ''' <summary>
    ''' Builds one FinRowItem per LSBZDW row in every listed database, taking Code, Name and
    ''' CompanyName from OnLoadAcct's three columns. A row with code 01 and name N gives the item
    ''' 01, 01|N and N. Returns Nothing when CheckEmpty finds OnLoadDB's table empty.
    ''' </summary>
    Protected Overrides Function GetAccounts() As List(Of FinRowItem)
        Dim rsTmp As New DataTable
        Dim vRet As New List(Of FinRowItem)
        Dim m_New As FinRowItem
        rsTmp = OnLoadDB()
        If Common.CheckEmpty(rsTmp) Then
            GetAccounts = Nothing
            Exit Function
        End If
        For n As Integer = 0 To rsTmp.Rows.Count - 1
            ' A blank database name is skipped before any connection to it is tried.
            If rsTmp.Rows(n)(0) = "" Then
                Continue For
            End If
            Dim rsSqlTmp As New DataTable
            ' Besides returning the units, this call sets mOwner for this database, so the inner
            ' loop must read mOwner before the outer loop moves to the next database.
            rsSqlTmp = OnLoadAcct(rsTmp.Rows(n)(0))
            If Common.CheckEmpty(rsSqlTmp) Then
                Continue For
            End If
            For m As Integer = 0 To rsSqlTmp.Rows.Count - 1
                m_New = New FinRowItem
                m_New.Code = Common.FormatValue(rsSqlTmp.Rows(m)(0), iDataFormat.Str, Nothing, -1)
                m_New.Name = Common.FormatValue(rsSqlTmp.Rows(m)(1), iDataFormat.Str, Nothing, -1)
                m_New.CompanyName = Common.FormatValue(rsSqlTmp.Rows(m)(2), iDataFormat.Str, Nothing, -1)
                ' DBname holds the owner that qualifies every table name, as OnLoadAcct found it.
                ' The other keys are placeholders. GetPeriods fills m_KJRL and m_KMTX,
                ' TransferProjectType fills iProjLen, TransferAccount fills vProj, and
                ' TransferDefine fills iMaxCount.
                m_New.ExpPara.Add("DBname", mOwner)
                m_New.ExpPara.Add("m_KJRL", "")
                m_New.ExpPara.Add("m_KMTX", "")
                m_New.ExpPara.Add("iProjLen", 0)
                m_New.ExpPara.Add("vProj", Nothing)
                m_New.ExpPara.Add("iMaxCount", 0)
                ' Each item gets its own provider bound to its database, using the server and
                ' credentials from the shared config. The year, period and transfer queries run on
                ' this connection, not on MainConn.
                m_New.ItemConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, rsTmp.Rows(n)(0), CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
                vRet.Add(m_New)
            Next
        Next
        GetAccounts = vRet

    End Function

    ''' <summary>
    ''' Returns a fresh empty table without connecting when no server is set. Otherwise it points
    ''' MainConn at master and asks SQLOperator.GetDataBases for databases related to LSDWCN;
    ''' GetAccounts reads each row's first column as a database name.
    ''' </summary>
    Private Function OnLoadDB() As DataTable
        Dim rsTmp As New DataTable
        OnLoadDB = rsTmp
        If CurrentMainConfig.ConnectParamter.Server = "" Then
            Exit Function
        End If
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, "master", CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
        rsTmp = SQLOperator.GetDataBases(CurrentMainConfig.MainConn, "LSDWCN")
        OnLoadDB = rsTmp
    End Function
    ''' <summary>
    ''' Repoints MainConn at mDBName and finds the owner of that database's LSDWCN user table
    ''' through sysusers and sysobjects on SQL Server, or uses the database name itself on other
    ''' providers. It keeps that owner in mOwner and returns the owner's LSBZDW rows ordered by
    ''' code.
    ''' </summary>
    Function OnLoadAcct(ByVal mDBName As String) As DataTable
        Dim sSql As String
        Dim rsTmp As DataTable = Nothing
        OnLoadAcct = rsTmp
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(CurrentMainConfig.DataBaseType, mDBName, CurrentMainConfig.ConnectParamter.Server, CurrentMainConfig.ConnectParamter.User, CurrentMainConfig.ConnectParamter.Password)
        If CurrentMainConfig.MainConn.ProviderType = DataProvider.DbCate.MSSQL Then
            sSql = "select u.name "
            sSql = sSql & " from sysusers u "
            sSql = sSql & " inner join sysobjects o on u.uid=o.uid"
            sSql = sSql & " where upper(o.name) = 'LSDWCN' "
            sSql = sSql & " and o.type ='U'"
            CurrentMainConfig.MainConn.CommandText = sSql
            mOwner = CurrentMainConfig.MainConn.GetValue
        Else
            mOwner = mDBName
        End If

        sSql = "Select LSBZDW_DWBH"
        ' The middle column joins code and name with a pipe; SQL Server concatenates with + and
        ' Oracle with ||, so the operator follows the provider.
        If CurrentMainConfig.MainConn.ProviderType = DataProvider.DbCate.MSSQL Then
            sSql = sSql & " ,LSBZDW_DWBH + '|' + LSBZDW_DWMC"
        ElseIf CurrentMainConfig.MainConn.ProviderType = DataProvider.DbCate.Oracle Then
            sSql = sSql & " ,LSBZDW_DWBH || '|' ||  LSBZDW_DWMC"
        End If

        sSql = sSql & " ,LSBZDW_DWMC "
        sSql = sSql & " from " & fn_TBName(mOwner, "LSBZDW", 0)
        sSql = sSql & " order by 1"
        CurrentMainConfig.MainConn.CommandText = sSql
        rsTmp = CurrentMainConfig.MainConn.GetDataTable()
        OnLoadAcct = rsTmp
    End Function
    ''' <summary>
    ''' Joins owner and table with a dot, appends a nonzero year padded to four digits, then adds an
    ''' optional alias after a space: owner dbo, LSKJQJ, year 5 and alias a give "dbo.LSKJQJ0005 a".
    ''' A year of 0 leaves the bare name, which is how the tables without a year suffix are
    ''' addressed.
    ''' </summary>
    Private Function fn_TBName(ByVal m_sOwner As String, ByVal sTableName As String, Optional ByVal iYear As Long = 0, Optional ByVal sAliasName As String = "") As String
        '得到表名
        '参数1： 当前Owner
        '参数2： 表名(不含年度)
        '参数3： 年度
        '参数4： 别名
        Dim sRet As String
        sTableName = Trim(sTableName)
        sRet = m_sOwner & "." & sTableName
        If iYear <> 0 Then
            sRet = sRet & Format(iYear, "0000")
        End If
        If sAliasName <> "" Then
            sRet = sRet & " " & sAliasName
        End If
        Return (sRet)
    End Function
    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal, turning a'b into
    ''' a''b. Convert.ToString turns Nothing into an empty string.
    ''' </summary>
    Private Function SqlText(ByVal vValue As Object) As String
        Return (Replace(Convert.ToString(vValue), "'", "''"))
    End Function

    Protected Overrides Function GetCompanyName() As String
        Return ("")
    End Function
    ''' <summary>
    ''' Reads the earliest and latest LSDWCN_YEAR for the current unit and returns every year
    ''' between them inclusive, so a minimum of 3 and a maximum of 5 give 3, 4, 5. It returns
    ''' Nothing when the result is empty, when either bound is null or when the minimum exceeds the
    ''' maximum.
    ''' </summary>
    Protected Overrides Function GetYears() As System.Collections.Generic.List(Of Integer)
        Dim rsTmp As DataTable
        Dim sSql As String
        Dim iBegYear, iEndYear As Integer
        Dim m_Ret As New List(Of Integer)
        sSql = "Select min(LSDWCN_YEAR) "
        sSql = sSql & ",max(LSDWCN_YEAR)"
        sSql = sSql & " From " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "LSDWCN", 0)
        sSql = sSql & " Where LSDWCN_DWBH='" & SqlText(CurrentRowItem.Code) & "'"
        CurrentRowItem.ItemConn.CommandText = sSql
        rsTmp = CurrentRowItem.ItemConn.GetDataTable
        If Common.CheckEmpty(rsTmp) Then
            Exit Function
        End If
        If IsDBNull(rsTmp.Rows(0)(0)) OrElse IsDBNull(rsTmp.Rows(0)(1)) Then
            Exit Function
        End If
        iBegYear = rsTmp.Rows(0)(0)
        iEndYear = rsTmp.Rows(0)(1)
        If iBegYear > iEndYear Then
            Exit Function
        End If
        For n As Integer = iBegYear To iEndYear
            m_Ret.Add(n)
        Next
        Return (m_Ret)
    End Function
    ''' <summary>
    ''' Looks up the unit's LSDWCN_KJRL and LSDWCN_KMTX for BegYear and saves them to ExpPara for
    ''' the transfer queries. It then returns that year's LSKJQJ_QJXH values for the calendar from
    ''' the start period on, or Nothing if either query comes back empty.
    ''' </summary>
    Protected Overrides Function GetPeriods() As List(Of Integer)
        Dim rsTmp As DataTable = Nothing
        Dim sKmrl As String
        Dim sKmtx As String
        Dim vQJ As New ArrayList
        Dim sSql As String
        Dim m_Ret As List(Of Integer) = Nothing
        Dim mBegQJ As Integer
        Dim mBegYear As Integer
        mBegYear = CurrentRowItem.BegYear

        sSql = "Select  "
        sSql = sSql & " LSDWCN_KJRL"
        sSql = sSql & ",LSDWCN_KMTX"
        sSql = sSql & " From " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "LSDWCN", 0)
        sSql = sSql & " Where LSDWCN_DWBH='" & SqlText(CurrentRowItem.Code) & "' and LSDWCN_YEAR = " & mBegYear
        CurrentRowItem.ItemConn.CommandText = sSql
        rsTmp = CurrentRowItem.ItemConn.GetDataTable
        If Common.CheckEmpty(rsTmp) Then
            Exit Function
        End If
        sKmrl = rsTmp.Rows(0)(0)
        sKmtx = rsTmp.Rows(0)(1)

        CurrentRowItem.ExpPara("m_KJRL") = sKmrl
        CurrentRowItem.ExpPara("m_KMTX") = sKmtx
        ' In the year that equals option LS_DWQYND, periods start at option LS_DWQYQJ, with zero
        ' or a negative value raised to 1; any other year starts at period 1. LC_Option reads
        ' ExpPara("DBname") and BegYear, both available by this point.
        If mBegYear = Common.FormatValue(LC_Option("LS_DWQYND"), iDataFormat.Int, Nothing, -1) Then
            mBegQJ = Common.FormatValue(LC_Option("LS_DWQYQJ"), iDataFormat.Int, Nothing, -1)
            If mBegQJ <= 0 Then
                mBegQJ = 1
            End If
        Else
            mBegQJ = 1
        End If
        sSql = "Select LSKJQJ_QJXH"
        sSql = sSql & " From " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "LSKJQJ", mBegYear)
        sSql = sSql & " Where LSKJQJ_RLDM='" & SqlText(sKmrl) & "'"
        ' QJXH is compared as text, so the start is padded to two digits: period 3 becomes '03',
        ' and '10' >= '03' holds where '10' >= '3' would not.
        sSql = sSql & " and LSKJQJ_QJXH >='" & Format(mBegQJ, "00") & "'"
        CurrentRowItem.ItemConn.CommandText = sSql
        rsTmp = CurrentRowItem.ItemConn.GetDataTable
        If Common.CheckEmpty(rsTmp) Then
            Exit Function
        End If
        m_Ret = New List(Of Integer)
        For n As Integer = 0 To rsTmp.Rows.Count - 1
            vQJ.Add(rsTmp.Rows(n)(0))
            m_Ret.Add(CInt(rsTmp.Rows(n)(0)))
        Next
        Return m_Ret
    End Function
    ''' <summary>
    ''' Reads one LSGSCS_VALUE by key from the BegYear table. With bSystem the module is LS and the
    ''' unit is ignored; otherwise the module is ZW and the row must belong to the current unit. The
    ''' value is returned as text through ToString.
    ''' </summary>
    Private Function LC_Option(ByVal sKey As String, Optional ByVal bSystem As Boolean = False) As String
        Dim m_Ret As String = ""
        Dim sModu As String
        sModu = IIf(bSystem, "LS", "ZW")

        Dim sSql As String
        sSql = "Select LSGSCS_VALUE "
        sSql = sSql & " From " & fn_TBName(CurrentRowItem.ExpPara("DBname"), "LSGSCS", CurrentRowItem.BegYear)
        sSql = sSql & " where LSGSCS_KEY='" & sKey & "'"
        sSql = sSql & " and LSGSCS_MKID='" & sModu & "' "
        If Not bSystem Then
            sSql = sSql & " and LSGSCS_HSDW='" & SqlText(CurrentRowItem.Code) & "'"
        End If
        CurrentRowItem.ItemConn.CommandText = sSql
        m_Ret = CurrentRowItem.ItemConn.GetValue.ToString
        LC_Option = m_Ret
    End Function

End Class
