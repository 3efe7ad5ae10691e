' Reads a DBF accounting data set through an Access-type provider and exports its master data,
' opening balances, per-period balances and vouchers. Initial sets the provider type and file
' filters. InstallResults and AutoGet find the install folder, point the connection at its
' a_dwdm.dbf file and register the tables the checkers look for. GetAccounts turns each listed
' unit into a row with its own connection and folder, and GetYears and GetPeriods derive the
' ranges to offer. The transfer methods build SQL over the year-suffixed tables named by fn_TbName
' and pass it to CurrentTransfer.TranData, so CurrentRowItem must already carry a unit, year and
' period range.
Imports Core
Imports Extend
Imports Std
Imports System.IO

Public Class AY3xDBF
    Inherits LibFinCollect

    Protected Overrides Sub Initial()
        ' The data files are opened through the Access provider type. The first filter matches the
        ' a_dwdm.DBF file by name. The second has an empty pattern, a prompt for the data folder
        ' and True as its third argument.
        CurrentMainConfig.DataBaseType = DataProvider.DbCate.Access
        CurrentMainConfig.ConnectParamter.SearchFilters.Add(New SearchFilter("安易帐套文件 (a_dwdm.DBF)", "a_dwdm.DBF", False))
        CurrentMainConfig.ConnectParamter.SearchFilters.Add(New SearchFilter("请选择安易财务软件数据文件存放路径", "", True))
    End Sub

    ''' <summary>
    ''' Always returns True. This holds even when the file is missing and DataBase is left
    ''' unchanged, so callers cannot use the result to tell whether a database was found.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean
        Dim bReturn As Boolean = False

        Dim sPath As String = CurrentSearchResult.Parameter

        If Not CheckEmpty(sPath) Then
            ' The search result is taken as the install folder. The database is the fixed relative
            ' file ZWsys\a_dwdm.dbf below it.
            sPath &= "\ZWsys\a_dwdm.dbf"
            If IO.File.Exists(sPath) Then
                CurrentMainConfig.ConnectParamter.DataBase = sPath
            End If
        End If


        ' Each checker pairs a scene with a base table name. The kmye and kmsl pair is registered
        ' for both the money ledger and the quantity ledger, and wldm serves both project and
        ' project-type checks.
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(Checker.Scene.General_Account, "a_km"))

        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(Checker.Scene.General_Ledger, "kmsl"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(Checker.Scene.General_Ledger, "kmye"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(Checker.Scene.General_Ledger, "wlkm"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(Checker.Scene.General_Ledger, "wlsl"))

        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(Checker.Scene.General_QtyLedger, "kmye"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(Checker.Scene.General_QtyLedger, "kmsl"))


        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(Checker.Scene.General_Period, "a_yj"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(Checker.Scene.General_Project, "wldm"))

        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(Checker.Scene.General_Project_Type, "wldm"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(Checker.Scene.General_Voucher, "a_z"))

        bReturn = True

        Return bReturn
    End Function

    ''' <summary>
    ''' Scans the machine-wide uninstall keys and stops at the first one whose first eight
    ''' characters match the product prefix. The list therefore holds at most one entry, and an
    ''' empty list means nothing matched.
    ''' </summary>
    Protected Overrides Function InstallResults() As List(Of SearchParameter)
        Dim results As List(Of SearchParameter) = Nothing
        Dim found As New List(Of SearchParameter)
        Dim sKey As String
        Dim sPath As String = ""
        Dim sParas

        Dim strings() As String = RegistryHelper.EnumKeys(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall")
        For ii As Integer = 0 To strings.Length - 1
            If Left(strings(ii), 8) = "安易账务集成系统" Then
                sKey = strings(ii)
                sPath = RegistryHelper.GetValue(Microsoft.Win32.Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & sKey, "UninstallString")
                If sKey <> "" Then
                    sParas = Split(sPath, " ")
                    sPath = Path.GetDirectoryName(sParas(0))
                    found.Add(New SearchParameter(sKey & "(Interbase)", sPath))
                    Exit For
                End If
            End If
        Next

        results = found

        Return results
    End Function

    ''' <summary>
    ''' Returns Nothing when no database is set or the loaded table is empty. The rows are read by
    ''' column position: 0 is the code, 1 is the display name, 2 is the company name and 3 is a
    ''' path. Both loaders must keep that order.
    ''' </summary>
    Protected Overrides Function GetAccounts() As List(Of FinRowItem)
        Dim bReturn As List(Of FinRowItem) = Nothing
        bReturn = Nothing
        Dim rows As New List(Of FinRowItem)
        If CheckEmpty(CurrentMainConfig.ConnectParamter.DataBase) Then Exit Function
        Dim ItemRowIndex As Integer
        Dim rowItem As FinRowItem
        Dim dtRows As DataTable = Nothing
        Dim mdb As DataProvider
        If AccountLoadCate = 0 Then
            dtRows = OnLoadAcctFile(CurrentMainConfig.ConnectParamter.DataBase)
        Else
            dtRows = OnLoadDataFile(CurrentMainConfig.ConnectParamter.DataBase)
        End If

        If CheckEmpty(dtRows) Then Exit Function

        For ItemRowIndex = 0 To dtRows.Rows.Count - 1
            rowItem = New FinRowItem
            rowItem.Code = dtRows.Rows(ItemRowIndex)(0)
            rowItem.Name = dtRows.Rows(ItemRowIndex)(1)
            rowItem.CompanyName = dtRows.Rows(ItemRowIndex)(2)
            ' Each unit gets its own provider, cloned from MainConn with its path set to the
            ' parent folder of column 3. The full column 3 path is kept under "path" for GetYears
            ' to scan.
            mdb = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.Path, Path.GetDirectoryName(dtRows.Rows(ItemRowIndex)(3).ToString.Trim))
            rowItem.ItemConn = mdb
            rowItem.ExpPara.Add("path", dtRows.Rows(ItemRowIndex)(3).ToString.Trim)
            rows.Add(rowItem)
        Next

        bReturn = rows

        Return bReturn
    End Function

    ''' <summary>
    ''' Side effect: MainConn is repointed at the folder holding the a_dwdm file, and later queries
    ''' that use MainConn, such as GetPeriods, run against it.
    ''' </summary>
    Function OnLoadAcctFile(sFile As String) As DataTable
        Dim bReturn As DataTable = Nothing
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.Path, Path.GetDirectoryName(sFile))
        Dim sText As String = "select DWDM"
        sText &= ",DWDM+'|'+DWMC"
        sText &= ",DWMC"
        ' Builds the unit folder from the grandparent of the selected file plus DWLJ. For example,
        ' D:\Data\ZWsys\a_dwdm.dbf gives "D:\Data\" + DWLJ.
        sText &= ",'" & Path.GetDirectoryName(Path.GetDirectoryName(sFile)) & "\' + DWLJ"
        sText &= " from a_dwdm "
        sText &= " where DWRQ<>''"
        sText &= " order by DWDM"
        CurrentMainConfig.MainConn.CommandText = sText
        bReturn = CurrentMainConfig.MainConn.GetDataTable
        Return bReturn
    End Function

    ''' <summary>
    ''' Used when AccountLoadCate is not zero. It wraps a single chosen file as a one-row table
    ''' whose first four columns follow the order GetAccounts reads. Both name and company are the
    ''' file name without its extension.
    ''' </summary>
    Function OnLoadDataFile(sFile As String) As DataTable
        Dim bReturn As DataTable = Nothing
        bReturn = New DataTable

        bReturn.Columns.Add("Fcode")
        bReturn.Columns.Add("Fname")
        bReturn.Columns.Add("FDWMC")
        bReturn.Columns.Add("FPath")
        bReturn.Columns.Add("FDWRQ")

        Dim Row As DataRow

        Row = bReturn.NewRow

        Row("Fcode") = String.Format("000", 1)
        Row("Fname") = GetFileNameWOExt(sFile)
        Row("FDWMC") = GetFileNameWOExt(sFile)
        Row("FPath") = sFile
        Row("FDWRQ") = ""

        bReturn.Rows.Add(Row)

        bReturn = bReturn
        Return bReturn

    End Function

    ''' <summary>
    ''' The four outputs are zeroed first, so an empty accinfo result leaves them all at 0. Start
    ''' year and period come from the year and month of startdate, and the current values come from
    ''' curryear and currmon of the first row.
    ''' </summary>
    Private Sub OnGetKingDeeOption(db As DataProvider, ByRef FStartYear As Integer, ByRef FStartPeriod As Integer, ByRef FCurrYear As Integer, ByRef FCurrPeriod As Integer)
        FStartYear = 0
        FStartPeriod = 0
        FCurrYear = 0
        FCurrPeriod = 0
        db.CommandText = "Select curryear,currmon,startdate from accinfo"
        Dim dt As DataTable = db.GetDataTable
        If CheckEmpty(dt) Then Exit Sub
        FStartYear = CInt(FormatValue(Year(dt.Rows(0)("startdate")), Enums.iDataFormat.Int, Nothing, -1))
        FStartPeriod = CInt(FormatValue(Month(dt.Rows(0)("startdate")), Enums.iDataFormat.Int, Nothing, -1))
        FCurrYear = CInt(FormatValue(dt.Rows(0)("curryear"), Enums.iDataFormat.Int, Nothing, -1))
        FCurrPeriod = CInt(FormatValue(dt.Rows(0)("currmon"), Enums.iDataFormat.Int, Nothing, -1))
    End Sub

    Protected Overrides Function GetCompanyName() As String
        Return ""
    End Function

    ''' <summary>
    ''' Finds years from file names under the unit folder. For a_km2015.dbf, Mid from position 5 for
    ''' 4 characters gives "2015", the digits that follow the four-character prefix. Names whose
    ''' digits are not numeric give 0 and are skipped. Years come in the order Dir returns them, and
    ''' Nothing is returned if none are found.
    ''' </summary>
    Protected Overrides Function GetYears() As List(Of Integer)
        Dim bReturn As List(Of Integer) = Nothing

        Dim iYear As Integer
        Dim sFile As String
        Dim sPath As String

        Dim _years As New List(Of Integer)

        sPath = CurrentRowItem.ExpPara("path")
        sFile = Dir(sPath & "\a_km*.dbf")
        Do While sFile <> ""
            iYear = Val(Mid(sFile, 5, 4))
            If iYear > 0 Then
                _years.Add(iYear)
            End If
            ' Calling Dir with no arguments continues the enumeration started by the patterned
            ' call above and returns an empty string when the matches run out.
            sFile = Dir()
        Loop

        If _years.Count <> 0 Then
            bReturn = _years
        End If
        Return bReturn

    End Function

    ''' <summary>
    ''' Takes the numeric value of the last two characters of each NY row in the year's a_yj table
    ''' as a period. NY is compared as text against BegYear. An empty result returns Nothing instead
    ''' of an empty list.
    ''' </summary>
    Protected Overrides Function GetPeriods() As List(Of Integer)
        Dim bReturn As List(Of Integer) = Nothing

        Dim _periods As New List(Of Integer)

        Dim sText As String
        sText = "Select val(right(NY,2))"
        sText &= " from " & fn_TbName("a_yj")
        sText &= " where NY >= '" & CurrentRowItem.BegYear & "'"
        sText &= " order by 1"

        CurrentMainConfig.MainConn.CommandText = sText
        Dim dt As DataTable = CurrentMainConfig.MainConn.GetDataTable
        If CheckEmpty(dt) Then Exit Function
        For ii As Integer = 0 To dt.Rows.Count - 1
            _periods.Add(dt.Rows(ii)(0))
        Next
        bReturn = _periods
        Return bReturn
    End Function

    Protected Overrides Function TransferDefine() As Boolean
        Return CurrentTransfer.TranData(GetDefineData)
    End Function

    ''' <summary>
    ''' Builds one row per period of the chosen year. Each period ends the day before the next
    ''' period's KJBEGIN; the self-join matches period n to period n+1 by numeric value.
    ''' </summary>
    Protected Overrides Function TransferPeriod() As Boolean
        Dim bReturn As Boolean = False
        Dim sText As String

        sText = "select right(b.NY,2)" & AppendColName("IntPeriod")
        sText &= vbCrLf & ",b.KJBEGIN" & AppendColName("StartPeriod")
        ' The last period has no next row, so its end falls back to January 1 of the following
        ' year minus one day. For Year 2020, that is CDate('2021-01-01') - 1 = 2020-12-31.
        sText &= vbCrLf & ",iif(IsNull(e.KJBEGIN),CDate('" & CurrentRowItem.Year + 1 & "-01-01'), e.KJBEGIN)-1" & AppendColName("EndPeriod")
        sText &= vbCrLf & " from  a_yj" & CurrentRowItem.Year & " as b "
        sText &= vbCrLf & " Left Join a_yj" & CurrentRowItem.Year & " as e "
        sText &= vbCrLf & " On val(right(b.NY,2)) + 1 = val(right(e.NY,2)) "
        sText &= vbCrLf & " order by b.NY"

        bReturn = CurrentTransfer.TranData(sText)

        Return bReturn
    End Function

    ''' <summary>
    ''' Exports rows from the year's wldm table where WLMX is '1' as flat, single-level detail
    ''' projects under type 'C'. This matches the single type that TransferProjectType emits and the
    ''' 'C' that TransferAccount assigns.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim sText As String = ""
        sText = "SELECT 'C'" & AppendColName("ProjTypeCode")
        sText &= vbCrLf & ",DWBH" & AppendColName("ProjCode")
        sText &= vbCrLf & ",DWMC" & AppendColName("ProjName")
        sText &= vbCrLf & ",''" & AppendColName("ProjParentCode")
        sText &= vbCrLf & ",1" & AppendColName("ProjLevel")
        sText &= vbCrLf & ",1" & AppendColName("ProjIsDetail")
        sText &= vbCrLf & " FROM " & fn_TbName("wldm")
        sText &= vbCrLf & " where WLMX='1'"
        sText &= vbCrLf & " order by 1,2"

        Return CurrentTransfer.TranData(sText)

    End Function

    ''' <summary>
    ''' Appends the four-digit year and an optional alias. For example, year 2020 with alias "k"
    ''' turns "a_km" into "a_km2020 k", and with no alias "wldm" becomes "wldm2020".
    ''' </summary>
    Private Function fn_TbName(sTbName As String, Optional sAlias As String = "") As String
        Return sTbName & Format(CurrentRowItem.Year, "0000") & IIf(sAlias <> "", " " + sAlias, "")
    End Function

    Protected Overrides Function TransferProjectType() As Boolean
        Dim sText As String = ""
        sText = "SELECT distinct 'C'" & AppendColName("ProjTypeCode")
        sText &= vbCrLf & ",'往来单位'" & AppendColName("ProjTypeName")
        sText &= vbCrLf & " FROM " & fn_TbName("wldm")
        sText &= vbCrLf & " ORDER BY 1"

        Return CurrentTransfer.TranData(sText)

    End Function

    Protected Overrides Function TransferAccount() As Boolean
        Dim sText As String = ""

        sText = "SELECT k.KMDM" & AppendColName("AcctCode")
        sText &= vbCrLf & ",k.KMMC" & AppendColName("AcctName")
        sText &= vbCrLf & ",k.KMXZ" & AppendColName("AcctCate")
        ' The balance direction comes from the kmye row with an empty or null WBDM: '借' gives 1
        ' and anything else gives -1. An account with exactly one KMLB='1' flag gets one project
        ' dimension of type 'C'.
        sText &= vbCrLf & ",(select iif(KMYEFX='借', 1,-1) from " & fn_TbName("kmye") & " where KMDM like k.KMDM and (WBDM like '' or WBDM is null))" & AppendColName("AcctDC")
        sText &= vbCrLf & ",iif(k.KMLB='1',1,0)" & AppendColName("AcctProjCount")
        sText &= vbCrLf & ",iif(k.KMLB='1','C','')" & AppendColName("AcctProjTypeCode1")
        sText &= vbCrLf & " FROM " & fn_TbName("a_km", "k")
        sText &= vbCrLf & " Order By 1 "

        Return CurrentTransfer.TranData(sText)
    End Function

    ''' <summary>
    ''' The opening balance for BegPeriod is the year-opening amount plus the debit-minus-credit of
    ''' every earlier period. With BegPeriod = 3, the loop appends + y.KMJF1 - y.KMDF1 + y.KMJF2 -
    ''' y.KMDF2. With BegPeriod = 1, only the opening amount inside (0) is left.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean

        Dim sText As String = ""

        '科目余额表
        sText = "SELECT  y.KMDM " & AppendColName("AcctCode")
        sText &= vbCrLf & ",'' " & AppendColName("ProjCode1")
        sText &= vbCrLf & ",sum((y.KMNCYE + (0"
        For ii = 1 To CurrentRowItem.BegPeriod - 1
            sText &= vbCrLf & " + y.KMJF" & ii & " - y.KMDF" & ii
        Next
        ' Each y row is first signed by its own KMYEFX, then flipped when it differs from the
        ' direction row d, which is the one with an empty or null WBDM. This lets rows summed
        ' under one KMDM share the account's direction.
        sText &= vbCrLf & ") * iif(y.KMYEFX='借', 1,-1)) * iif(d.KMYEFX=y.KMYEFX, 1,-1))" & AppendColName("BegBal")
        sText &= vbCrLf & ",sum((s.KMSLYE + (0"
        For ii = 1 To CurrentRowItem.BegPeriod - 1
            sText &= vbCrLf & " + s.KMJFSL" & ii & " - s.KMDFSL" & ii
        Next
        sText &= vbCrLf & ") * iif(y.KMYEFX='借', 1,-1)) * iif(d.KMYEFX=y.KMYEFX, 1,-1))" & AppendColName("BegQty")
        sText &= vbCrLf & " FROM (" & fn_TbName("kmye", "y")
        sText &= vbCrLf & "  left join " & fn_TbName("kmsl", "s") & " on y.KMDM like s.KMDM"
        sText &= vbCrLf & ") inner join " & fn_TbName("kmye", "d") & " on y.KMDM like d.KMDM"
        sText &= vbCrLf & " where d.WBDM like '' or d.WBDM is null"
        sText &= vbCrLf & " group by y.KMDM"


        '往来科目余额表
        sText &= vbCrLf & vbCrLf & " union all " & vbCrLf
        sText &= vbCrLf & " SELECT w.KMDM"
        sText &= vbCrLf & ",w.DWBH"
        sText &= vbCrLf & ",sum((w.NCJFYE-w.NCDFYE"
        For ii = 1 To CurrentRowItem.BegPeriod - 1
            sText &= vbCrLf & " + w.WLJF" & ii & " - w.WLDF" & ii
        Next
        sText &= vbCrLf & ") * iif(y.KMYEFX='借',1,-1))"
        sText &= vbCrLf & ",sum((s.NCJFSL-s.NCDFSL"
        For ii = 1 To CurrentRowItem.BegPeriod - 1
            sText &= vbCrLf & " + s.WLJFSL" & ii & " - s.WLDFSL" & ii
        Next
        sText &= vbCrLf & ") * iif(y.KMYEFX='借',1,-1))"
        sText &= vbCrLf & " from (" & fn_TbName("kmye", "y")
        sText &= vbCrLf & " Inner Join " & fn_TbName("wlkm", "w") & " on w.KMDM like y.KMDM"
        sText &= vbCrLf & ")left join " & fn_TbName("wlsl") & " s on w.KMDM like s.KMDM and w.DWBH like s.DWBH"
        sText &= vbCrLf & " where y.WBDM like '' or y.WBDM is null"
        sText &= vbCrLf & " group by w.KMDM,w.DWBH"

        ' Results are sorted by account code and then project code across both branches of the
        ' union.
        sText &= vbCrLf & " Order by 1"
        sText &= vbCrLf & "," & 2

        Return CurrentTransfer.TranData(sText)
    End Function

    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim bReturn As Boolean = False
        Dim sText As String = ""
        ' One query is sent per period. Only the first period's call omits the True argument to
        ' TranData, and the function returns False if any of those calls fails.
        Dim bFailed As Boolean = False
        ' Period p's opening balance is rebuilt from scratch in each pass, adding periods 1 to
        ' p-1, and p's own debit and credit are selected next to it. For p = 1, only the opening
        ' amount is used.
        For iPeriod As Integer = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod

            '科目余额表
            sText = "SELECT  y.KMDM " & AppendColName("Code")
            sText &= vbCrLf & "," & iPeriod
            sText &= vbCrLf & ",sum((y.KMNCYE + (0"
            For ii = 1 To iPeriod - 1
                sText &= vbCrLf & " + y.KMJF" & ii & " - y.KMDF" & ii
            Next

            sText &= vbCrLf & ") * iif(y.KMYEFX='借', 1,-1)) * iif(d.KMYEFX=y.KMYEFX, 1,-1))" & AppendColName("BegBal")
            sText &= vbCrLf & ",sum((s.KMSLYE + (0"
            For ii = 1 To iPeriod - 1
                sText &= vbCrLf & " + s.KMJFSL" & ii & " - s.KMDFSL" & ii
            Next

            sText &= vbCrLf & ") * iif(y.KMYEFX='借', 1,-1)) * iif(d.KMYEFX=y.KMYEFX, 1,-1))" & AppendColName("BegQty")
            sText &= vbCrLf & ",y.KMJF" & iPeriod & AppendColName("DebitBal")
            sText &= vbCrLf & ",y.KMDF" & iPeriod & AppendColName("CreditBal")
            sText &= vbCrLf & ",s.KMJFSL" & iPeriod & AppendColName("DebitQty")
            sText &= vbCrLf & ",s.KMDFSL" & iPeriod & AppendColName("CreditQty")
            sText &= vbCrLf & " FROM (" & fn_TbName("kmye", "y")
            sText &= vbCrLf & "  left join " & fn_TbName("kmsl", "s") & " on y.KMDM like s.KMDM"
            sText &= vbCrLf & ") inner join " & fn_TbName("kmye", "d") & " on y.KMDM like d.KMDM"
            sText &= vbCrLf & " where d.WBDM like '' or d.WBDM is null"
            ' The per-period debit and credit columns are selected without aggregation, so they
            ' must appear in GROUP BY next to KMDM.
            sText &= vbCrLf & " group by y.KMDM,y.KMJF" & iPeriod & ",y.KMDF" & iPeriod & ",s.KMJFSL" & iPeriod & ",s.KMDFSL" & iPeriod
            sText &= vbCrLf & " ORDER BY 1,2"

            If iPeriod = CurrentRowItem.BegPeriod Then
                If Not CurrentTransfer.TranData(sText) Then bFailed = True
            Else
                If Not CurrentTransfer.TranData(sText, True) Then bFailed = True
            End If

        Next

        bReturn = Not bFailed

        Return bReturn
    End Function


    ''' <summary>
    ''' PZRQ is sliced by position: the first two characters are the period, characters 3 and 4 are
    ''' the month and the last two are the day. For example, "031215" in year 2020 gives period "03"
    ''' and date 2020-12-15. PZH is split after its fourth character into group and number, so
    ''' "ABCD0012" gives "ABCD" and "0012".
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim sText As String = ""

        sText = "SELECT NULL" & AppendColName("Flag")
        sText &= vbCrLf & ",'" & CurrentRowItem.Year & "-' + mid(PZRQ,3,2) + '-' + right(PZRQ,2)" & AppendColName("MakeDate")
        sText &= vbCrLf & ",left(PZRQ,2)" & AppendColName("IntPeriod")
        sText &= vbCrLf & ",left(PZH,4)" & AppendColName("VchGroup")
        sText &= vbCrLf & ",right(PZH,Len(PZH)-4)" & AppendColName("GroupNum")
        sText &= vbCrLf & ",FJZS" & AppendColName("AttachmentCount")
        sText &= vbCrLf & ",KMDM" & AppendColName("AcctCode")
        sText &= vbCrLf & ",WLDM" & AppendColName("ProjCode1")
        sText &= vbCrLf & ",ZY" & AppendColName("Summary")
        ' Each line carries its amount and quantity on only one side: JD '借' fills the debit
        ' columns and '贷' fills the credit columns, with 0 on the other side.
        sText &= vbCrLf & ",iif(JD='借',RMB,0)" & AppendColName("DebitBal")
        sText &= vbCrLf & ",iif(JD='贷',RMB,0)" & AppendColName("CreditBal")
        sText &= vbCrLf & ",iif(JD='借',SL,0)" & AppendColName("DebitQty")
        sText &= vbCrLf & ",iif(JD='贷',SL,0)" & AppendColName("CreditQty")
        sText &= vbCrLf & ",SR" & AppendColName("MakeUser")
        sText &= vbCrLf & " FROM " & fn_TbName("a_z")
        ' The period filter uses the numeric value of the first two PZRQ characters, so "03" falls
        ' inside a range of 1 to 3.
        sText &= vbCrLf & " WHERE val(Left(PZRQ,2)) between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod
        sText &= vbCrLf & " order by PZRQ,PZH"

        Return CurrentTransfer.TranData(sText)

    End Function

    Protected Overrides Function TransferICCate() As Boolean
        Dim sText As String = ""



        Return CurrentTransfer.TranData(sText)
    End Function

    Protected Overrides Function TransferICType() As Boolean
        Dim sText As String = ""
        sText = ""

        Return CurrentTransfer.TranData(sText)
    End Function

    Protected Overrides Function TransferICItem() As Boolean
        Dim sText As String = ""


        Return CurrentTransfer.TranData(sText)
    End Function

    Protected Overrides Function TransferICStock() As Boolean
        Dim sText As String = ""

        Return CurrentTransfer.TranData(sText)

    End Function

    Protected Overrides Function TransferICBussType() As Boolean
        Dim sText As String = ""

        Return CurrentTransfer.TranData(sText)
    End Function

    Protected Overrides Function TransferICBal() As Boolean
        Dim sText As String = ""


        Return CurrentTransfer.TranData(sText)
    End Function

    Protected Overrides Function TransferICList() As Boolean
        Dim sText As String = ""

        Return CurrentTransfer.TranData(sText)
    End Function

    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim sText As String = ""

        Return CurrentTransfer.TranData(sText)
    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim sText As String = ""

        Return CurrentTransfer.TranData(sText)
    End Function

    Protected Overrides Function TransferWage() As Boolean
        Dim sText As String = ""

        Return CurrentTransfer.TranData(sText)
    End Function

    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim sText As String = ""


        Return CurrentTransfer.TranData(sText)
    End Function

    Protected Overrides Function TransferFA_Card() As Boolean
        Dim sText As String = ""

        Return CurrentTransfer.TranData(sText)
    End Function

    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim sText As String = ""

        Return CurrentTransfer.TranData(sText)
    End Function
End Class
