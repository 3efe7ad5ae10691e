' Adapts an accounting system stored in SQL Server to the collection framework inherited from
' Std.LibFinCollect by overriding its hooks. InstallResults finds the install folder through a
' Start-menu shortcut. GetAccounts lists the account sets, and each one carries its own connection
' in ItemConn. GetYears and GetPeriods read the fiscal calendar through that connection. Each
' ledger Transfer method builds one SQL statement limited to CurrentRowItem's Year and period
' range, names the target columns with AppendColName, and passes it to CurrentTransfer.TranData,
' so CurrentRowItem must already be chosen and filled before those methods run.
Imports System.Data.SqlClient

Imports System.IO

Public Class AY8xSQL
    Inherits Std.LibFinCollect
    Protected Overrides Sub Initial()
        ' Sets SQL Server as the database type, then registers checkers that each pair a data
        ' category with a table name. The SK_TYPE_GLBAL entries name exactly the tables that
        ' TransferBalance joins, except a_wbye.
        Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.SQLSRV

        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.AssistCate.SK_TYPE_GLACCT, "a_km"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.AssistCate.SK_TYPE_GLBAL, "a_kmye"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.AssistCate.SK_TYPE_GLBAL, "a_km"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.AssistCate.SK_TYPE_GLBAL, "a_wlye"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.AssistCate.SK_TYPE_GLBAL, "a_wl"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.AssistCate.SK_TYPE_GLBAL, "a_bmye"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.AssistCate.SK_TYPE_GLBAL, "a_bm"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.AssistCate.SK_TYPE_GLBAL, "a_xmye"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.AssistCate.SK_TYPE_GLBAL, "a_xm"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.AssistCate.SK_TYPE_GLBAL, "a_bmwl"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.AssistCate.SK_TYPE_GLBAL, "a_bmxm"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.AssistCate.SK_TYPE_GLBAL, "a_xmwl"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.AssistCate.SK_TYPE_GLBALDETAIL, "a_kmye"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.AssistCate.SK_TYPE_GLBALDETAIL, "a_km"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.AssistCate.SK_TYPE_VCH, "a_qj"))

        ' The voucher-detail and assistant categories both point at a_bm, a_wl and a_xm. These are
        ' the three tables TransferProject merges into one list tagged D, C and P.
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.AssistCate.SK_TYPE_VCHDETAIL, "a_bm"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.AssistCate.SK_TYPE_VCHDETAIL, "a_wl"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.AssistCate.SK_TYPE_VCHDETAIL, "a_xm"))

        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.AssistCate.SK_TYPE_PROJ, "a_bm"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.AssistCate.SK_TYPE_PROJ, "a_wl"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.AssistCate.SK_TYPE_PROJ, "a_xm"))

        ' The voucher-header category lists both a_pzHead and a_pzBody, the pair that
        ' TransferVoucher joins on pzh, yr and mon.
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.AssistCate.SK_TYPE_VCHHEAD, "a_pzHead"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(Std.StdEnum.AssistCate.SK_TYPE_VCHHEAD, "a_pzBody"))

    End Sub
    ''' <summary>
    ''' Always returns False, because no path in this override sets the flag to True.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean
        Dim bll_rev As Boolean = False
        bll_rev = False
        Return bll_rev
    End Function
    ''' <summary>
    ''' Returns a one-element list that pairs a display label with the install folder. It returns
    ''' Nothing when neither shortcut exists, because the early Exit Function leaves the return
    ''' value unassigned.
    ''' </summary>
    Protected Overrides Function InstallResults() As List(Of Std.SearchParameter)
        Dim lis_rev As List(Of Std.SearchParameter) = Nothing
        Dim lis As New List(Of Std.SearchParameter)
        Dim hsh_infor As New Hashtable

        Dim arr_File As New ArrayList '存放文件夹

        Dim str_Path As String = ""
        Dim str_data As String = ""

        ' The shortcut is first looked for under the current user's Programs folder.
        str_Path = Environment.GetFolderPath(Environment.SpecialFolder.Programs)
        ' GetFolderPath can return an empty string. The path then stays empty, File.Exists fails,
        ' and the search moves on to the all-users folder.
        If str_Path <> "" Then
            str_Path = str_Path & "\安易WEB版ERP系统V8\安易V8控制台.lnk"
        End If
        If System.IO.File.Exists(str_Path) = True Then
            ' Resolves the shortcut to its target executable, then cuts that path down to the
            ' folder containing it. That folder is the value placed in the result.
            str_Path = Lnkrder(str_Path)
            str_Path = xGetPath(str_Path)
        Else
            ' Second try: the same shortcut under the all-users Programs folder. If that shortcut
            ' is missing too, the function returns Nothing.
            str_Path = Environment.GetFolderPath(Environment.SpecialFolder.CommonPrograms) & "\安易WEB版ERP系统V8\安易V8控制台.lnk"
            If System.IO.File.Exists(str_Path) = True Then
                str_Path = Lnkrder(str_Path)
                str_Path = xGetPath(str_Path)
            Else
                Exit Function
            End If
        End If

        ' This is the fixed label shown for the single result. It is stored with the resolved
        ' folder in one SearchParameter.
        str_data = "安易ERP-V8(For SQL)@(SQL Server)"

        lis.Add(New Std.SearchParameter(str_data, str_Path))
        lis_rev = lis
        Return lis_rev
    End Function
    Private Function xGetPath(ByVal sPath As String) As String
        ' Any runtime error is ignored, so the function then returns whatever was last assigned,
        ' which starts as "".
        On Error Resume Next
        xGetPath = ""

        ' A trailing backslash is dropped first, so a path like "C:\A\B\" is treated as "C:\A\B"
        ' and gives "C:\A" instead of itself.
        If Right(sPath, 1) = "\" Then
            sPath = Left(sPath, Len(sPath) - 1)
        End If


        If InStr(1, sPath, "\") = 0 Then
            xGetPath = ""
        Else
            ' Finds the last backslash by searching the reversed string. For "C:\A\B\app.exe" (14
            ' characters), the reversed text has its first backslash at position 8, and Left(14 -
            ' 8 = 6) gives "C:\A\B".
            xGetPath = Left(sPath, Len(sPath) - InStr(1, StrReverse(sPath), "\"))
        End If

    End Function
    ''' <summary>
    ''' Returns a shortcut's target path through the late-bound WScript.Shell COM object. It returns
    ''' "" when the file is missing or its name does not end in ".lnk".
    ''' </summary>
    Public Shared Function Lnkrder(ByVal LnkPath As String) As String
        Lnkrder = ""
        If System.IO.File.Exists(LnkPath) = False Or Right(LnkPath, 4) <> ".lnk" Then
            Exit Function
        End If
        Dim obj
        Dim Shortcut
        Try
            Shortcut = CreateObject("wscript.shell")
            obj = Shortcut.CreateShortcut(LnkPath)
            Lnkrder = obj.targetpath
        Catch ex As Exception
            ' A COM failure is reported in a message box instead of being thrown, and the result
            ' stays "".
            Call Core.Common.MsgBox(Err.Description, MsgBoxStyle.Information, "")
        End Try
    End Function
    ''' <summary>
    ''' Builds one FinRowItem per account set, in one of two ways chosen by AccountLoadCate. Both
    ''' ways return Nothing instead of an empty list when nothing is found.
    ''' </summary>
    Protected Overrides Function GetAccounts() As List(Of Std.FinRowItem)
        Dim lis_rev As List(Of Std.FinRowItem) = Nothing
        Dim lis As New List(Of Std.FinRowItem)
        Dim lis_table As New List(Of Std.FinRowItem)
        Dim str_SQL As String = ""
        Dim dtb_AccountSetList As Object

        Dim dtb_Promary As Object
        Dim provider As Core.DataProvider
        Dim itm As Std.FinRowItem = Nothing


        If AccountLoadCate = Std.StdEnum.LoadCate.SQLSERVER Then
            Dim itm_cnof As Std.FinRowItem '单位信息

            ' The shared MainConn is replaced by a COPY provider aimed at the anyisysdb database.
            ' Any later use of MainConn therefore talks to that database.
            Me.CurrentMainConfig.MainConn = Core.ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.COPY, "anyisysdb")

            str_SQL = "select distinct dwdm,"
            str_SQL &= vbCrLf & "dwdm + ' | ' + dwmc ,"
            str_SQL &= vbCrLf & "dwmc,"
            str_SQL &= vbCrLf & "regno"
            str_SQL &= vbCrLf & " from a_dwdm"
            str_SQL &= vbCrLf & " order by 1"

            Me.CurrentMainConfig.MainConn.CommandText = str_SQL
            dtb_Promary = Me.CurrentMainConfig.MainConn.GetDataTable

            '如果不为空
            If Core.Common.CheckEmpty(dtb_Promary) = True Then
                Exit Function
            Else
                Dim inti_rowDom As Int32 = 0
                For inti_rowDom = 0 To dtb_Promary.Rows.Count - 1

                    ' Column 3 of the a_dwdm row (regno) is passed to CreateProviderFrom, so each
                    ' listed unit gets its own provider. That provider becomes ItemConn, the
                    ' connection GetYears and GetPeriods later query.
                    provider = Core.ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.COPY, dtb_Promary.Rows(inti_rowDom).Item(3))

                    itm_cnof = New Std.FinRowItem

                    ' The four AcctInfo values are passed ByRef, so the start and current year and
                    ' month read from this unit's database are written back into the new item.
                    Me.OnGetKingDeeOption( _
                       dtb_Promary.Rows(inti_rowDom).Item(3), _
                       provider, _
                       itm_cnof.AcctInfo_UseYear, _
                       itm_cnof.AcctInfo_UseMonth, _
                       itm_cnof.AcctInfo_CurrentYear, _
                       itm_cnof.AcctInfo_CurrentMonth)


                    itm_cnof.Code = dtb_Promary.Rows(inti_rowDom).Item(0)
                    itm_cnof.Name = dtb_Promary.Rows(inti_rowDom).Item(1)
                    itm_cnof.CompanyName = dtb_Promary.Rows(inti_rowDom).Item(2)
                    itm_cnof.ItemConn = provider
                    ' DBName in ExpPara holds the same regno value that chose the provider.
                    itm_cnof.ExpPara.Add("DBName", dtb_Promary.Rows(inti_rowDom).Item(3))
                    lis_table.Add(itm_cnof)

                Next

            End If

        Else

            ' In this mode MainConn is redirected to master, and the list of candidate databases
            ' is read from there.
            Me.CurrentMainConfig.MainConn = Core.ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.COPY, "master")

            '获取erp数据库列表
            dtb_AccountSetList = Core.SQLOperator.GetDataBases(Me.CurrentMainConfig.MainConn, "A_QJ")
            '如果不为空
            If Core.Common.CheckEmpty(dtb_AccountSetList) = True Then
                Exit Function
            Else
                Dim inti_row As Int32 = 0
                For inti_row = 0 To dtb_AccountSetList.Rows.Count - 1
                    ' Column 3 of the database list is passed to CreateProviderFrom. Column 0 is
                    ' used below as the database name in the a_dw query and as the regno value.
                    provider = Core.ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, Core.ConnectService.UpdateCate.COPY, dtb_AccountSetList.Rows(inti_row).item(3))

                    str_SQL = "select  dwdm,"
                    str_SQL &= vbCrLf & "dwdm + ' | ' + dwmc ,"
                    str_SQL &= vbCrLf & "dwmc,"
                    ' The database name becomes a string literal, with single quotes doubled. For
                    ' example, O'X becomes 'O''X'.
                    str_SQL &= vbCrLf & "'" + Convert.ToString(dtb_AccountSetList.Rows(inti_row).Item(0)).Replace("'", "''") + "'" + " as regno"
                    ' The same name becomes a bracketed identifier, with closing brackets doubled.
                    ' For example, a]b becomes [a]]b].
                    str_SQL &= vbCrLf & " from [" + Convert.ToString(dtb_AccountSetList.Rows(inti_row).Item(0)).Replace("]", "]]") + "].dbo.a_dw"

                    str_SQL &= vbCrLf & " order by 1"

                    provider.CommandText = str_SQL
                    dtb_Promary = provider.GetDataTable

                    '如果不为空
                    If Core.Common.CheckEmpty(dtb_Promary) = True Then
                        ' A database with an empty a_dw is skipped, and the scan goes on.
                        Continue For
                    End If
                    itm = New Std.FinRowItem
                    Me.OnGetKingDeeOption( _
                     dtb_AccountSetList.Rows(inti_row).item(3), _
                     provider, _
                       itm.AcctInfo_UseYear, _
                       itm.AcctInfo_UseMonth, _
                       itm.AcctInfo_CurrentYear, _
                       itm.AcctInfo_CurrentMonth)


                    ' Only the first a_dw row of each database is used, so each database adds at
                    ' most one item.
                    itm.Code = dtb_Promary.Rows(0).Item(0)
                    itm.Name = dtb_Promary.Rows(0).Item(1)
                    itm.CompanyName = dtb_Promary.Rows(0).Item(2)
                    itm.ItemConn = provider
                    itm.ExpPara.Add("DBName", dtb_Promary.Rows(0).Item(3))
                    lis_table.Add(itm)
                Next
            End If


        End If

        ' An empty list is turned into Nothing, which matches the early exits above.
        If lis_table.Count > 0 Then
            lis_rev = lis_table
        End If


        GetAccounts = lis_rev

    End Function
    ''' <summary>
    ''' Fills the start and current year and month for one account set through the given provider.
    ''' The str argument does not take part in either query.
    ''' </summary>
    Private Sub OnGetKingDeeOption(ByVal str As String, ByVal db As Core.DataProvider, ByRef FStartYear As Int32, ByRef FStartPeriod As Int32, ByRef FCurrYear As Int32, ByRef FCurrPeriod As Int32)
        ' The outputs are zeroed first, so an empty result from either query leaves 0 in the
        ' caller's fields.
        FStartYear = 0
        FStartPeriod = 0
        FCurrYear = 0
        FCurrPeriod = 0

        ' Takes the earliest n_qj period with yjbz='0' and splits ny into its first four and last
        ' two characters. For example, '202003' gives 2020 and 3 after FormatValue's integer
        ' conversion.
        db.CommandText = "select   top 1 LEFT(ny,4) as 启用期,RIGHT(ny,2) as 启用月 from n_qj  where yjbz='0' order by ny "

        Dim dtb_GetKingDeeOption As System.Data.DataTable = db.GetDataTable
        If Core.Common.CheckEmpty(dtb_GetKingDeeOption) = False Then

            FStartYear = Core.Common.FormatValue(dtb_GetKingDeeOption.Rows(0).Item("启用期"), Core.Enums.iDataFormat.IsInt, Nothing, -1)
            FStartPeriod = Core.Common.FormatValue(dtb_GetKingDeeOption.Rows(0).Item("启用月"), Core.Enums.iDataFormat.IsInt, Nothing, -1)

        End If


        ' Runs the same earliest-period query against a_qj instead of n_qj to fill the current
        ' year and month.
        db.CommandText = "select top 1  LEFT(ny,4) as 当前期,RIGHT(ny,2) as 当前月 from a_qj  where yjbz='0'  order by  ny"
        Dim pdtb_OptionInfo As System.Data.DataTable = db.GetDataTable

        If Core.Common.CheckEmpty(pdtb_OptionInfo) = True Then
        Else
            FCurrYear = Core.Common.FormatValue(pdtb_OptionInfo.Rows(0).Item("当前期"), Core.Enums.iDataFormat.IsInt, Nothing, -1)
            FCurrPeriod = Core.Common.FormatValue(pdtb_OptionInfo.Rows(0).Item("当前月"), Core.Enums.iDataFormat.IsInt, Nothing, -1)
        End If

    End Sub

    ''' <summary>
    ''' Always returns an empty string.
    ''' </summary>
    Protected Overrides Function GetCompanyName() As String
        Dim str_rev As String = ""
        Return str_rev
    End Function

    ''' <summary>
    ''' Reads the lowest and highest year among n_qj rows with yjbz='0', then expands them into a
    ''' list of consecutive years.
    ''' </summary>
    Protected Overrides Function GetYears() As List(Of Integer)
        Dim lis_rev As List(Of Integer) = Nothing
        Dim str_SQL As String
        Dim lis_Year As New List(Of Integer)
        Dim intMaxYr As Int32
        Dim intMinYr As Int32

        str_SQL = "select distinct min(left(ny,4))"
        str_SQL &= " ,max(left(ny,4)) "
        str_SQL &= " from n_qj "
        str_SQL &= " where yjbz='0'"
        str_SQL &= " Order by 1"

        Me.CurrentRowItem.ItemConn.CommandText = str_SQL
        Dim dtb_Year As System.Data.DataTable = Me.CurrentRowItem.ItemConn.GetDataTable

        If Core.Common.CheckEmpty(dtb_Year) = True Then
            Exit Function
        Else
            intMinYr = Core.Common.FormatValue(dtb_Year.Rows(0).Item(0), Core.Enums.iDataFormat.IsInt, Nothing, -1)
            intMaxYr = Core.Common.FormatValue(dtb_Year.Rows(0).Item(1), Core.Enums.iDataFormat.IsInt, Nothing, -1)
            ' Min 2018 and max 2020 give 2018, 2019 and 2020. A minimum of 0 or less, including
            ' the -1 fallback passed to FormatValue, or a maximum below the minimum returns
            ' Nothing.
            If intMinYr <= 0 Or intMaxYr < intMinYr Then
                Exit Function
            Else
                Dim inti_Year As Int32
                For inti_Year = intMinYr To intMaxYr
                    lis_Year.Add(inti_Year)
                Next
                If lis_Year.Count > 0 Then
                    lis_rev = lis_Year
                End If
            End If
        End If

        Return lis_rev
    End Function

    ''' <summary>
    ''' Lists the month numbers of CurrentRowItem.Year from n_qj rows with yjbz='0', in ascending
    ''' order.
    ''' </summary>
    Protected Overrides Function GetPeriods() As List(Of Integer)
        Dim lis_rev As List(Of Integer) = Nothing
        Dim str_SQL As String = ""
        Dim lis_periods As New List(Of Integer)

        str_SQL = "select right(ny,2)"
        str_SQL &= " from " & "n_qj"
        ' Year is concatenated as a quoted literal, so it is compared as text with the first four
        ' characters of ny.
        str_SQL &= " where left(ny,4)='" & Me.CurrentRowItem.Year & "'"
        str_SQL &= " and yjbz='0' "
        str_SQL &= " order by 1"

        Me.CurrentRowItem.ItemConn.CommandText = str_SQL
        Dim dtblMonth As Object = Me.CurrentRowItem.ItemConn.GetDataTable

        '如果不为空
        If Core.Common.CheckEmpty(dtblMonth) = True Then
            Exit Function
        Else
            Dim intiRow As Int32
            For intiRow = 0 To dtblMonth.Rows.Count - 1
                ' right(ny,2) returns text such as '03', which is converted to an Integer on Add,
                ' so the list holds month numbers like 3.
                lis_periods.Add(dtblMonth.Rows(intiRow).Item(0))
            Next
            If lis_periods.Count > 0 Then
                lis_rev = lis_periods
            End If
        End If
        Return lis_rev
    End Function

    ''' <summary>
    ''' Hands the rows produced by GetDefineData straight to TranData.
    ''' </summary>
    Protected Overrides Function TransferDefine() As Boolean
        Return Me.CurrentTransfer.TranData(Me.GetDefineData)
    End Function

    ''' <summary>
    ''' Emits one row per a_qj period of the year, giving its month, start date, end date and status
    ''' flag.
    ''' </summary>
    Protected Overrides Function TransferPeriod() As Boolean
        Dim bll_rev As Boolean = False
        Dim str_SQL As String
        str_SQL = ""
        str_SQL = "select right(b.ny,2)" & Me.AppendColName("IntPeriod")
        str_SQL &= vbCrLf & ",b.ksrq" & Me.AppendColName("StartPeriod")
        ' A period's end is the next period's start minus one day. The last month has no next row
        ' inside the year, so it falls back to 1 January of Year+1 minus one day. For Year 2020
        ' that is 2020-12-31.
        str_SQL &= vbCrLf & ",IsNull(e.ksrq,convert(datetime, '" & Me.CurrentRowItem.Year + 1 & "-01-01'))-1" & Me.AppendColName("EndPeriod")
        str_SQL &= vbCrLf & ",b.yjbz" & Me.AppendColName("FX_perdStatus")
        str_SQL &= vbCrLf & " from a_qj as b "
        ' ny is treated as a YYYYMM number, so 202003 joins to 202004. 202012 looks for 202013,
        ' finds nothing, and takes the fallback above.
        str_SQL &= vbCrLf & " Left Join a_qj as e On convert(int,b.ny) + 1 = convert(int,e.ny) "
        str_SQL &= vbCrLf & " where b.ny like '" & Me.CurrentRowItem.Year & "%'"
        str_SQL &= vbCrLf & " order by b.ny"


        bll_rev = Me.CurrentTransfer.TranData(str_SQL)


        Return bll_rev
    End Function


    ''' <summary>
    ''' Merges the detail rows (mx flag '1') of a_wl, a_bm and a_xm for the year into one list,
    ''' tagged C, D and P. These are the same codes TransferAccount derives from a_km's wl, bm and
    ''' xm flags.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim str_sql As String = ""
        str_sql = ""
        ' Only this first SELECT carries AppendColName aliases. SQL Server takes UNION column
        ' names from the first branch, so the later branches must keep the same column order.
        str_sql = "SELECT 'C'" & Me.AppendColName("ProjTypeCode")
        str_sql &= vbCrLf & ",wldm" & Me.AppendColName("ProjCode")
        str_sql &= vbCrLf & ",wlmc" & Me.AppendColName("ProjName")
        str_sql &= vbCrLf & ",''" & Me.AppendColName("ProjParentCode")
        ' Every item is sent as level 1 and as a detail node with an empty parent code, so no
        ' hierarchy is built.
        str_sql &= vbCrLf & ",1" & Me.AppendColName("ProjLevel")
        str_sql &= vbCrLf & ",1" & Me.AppendColName("ProjIsDetail")

        str_sql &= vbCrLf & " FROM a_wl"
        str_sql &= vbCrLf & " where yr = " & Me.CurrentRowItem.Year
        str_sql &= vbCrLf & " and WLMX='1'"

        str_sql &= vbCrLf & " union all"
        str_sql &= vbCrLf & " SELECT 'D'"
        str_sql &= vbCrLf & ",BMDM"
        str_sql &= vbCrLf & ",BMMC"
        str_sql &= vbCrLf & ",''"
        str_sql &= vbCrLf & ",1"
        str_sql &= vbCrLf & ",1"

        str_sql &= vbCrLf & " FROM a_bm"
        str_sql &= vbCrLf & " where yr = " & Me.CurrentRowItem.Year
        str_sql &= vbCrLf & " and BMMX='1'"

        str_sql &= vbCrLf & " union all"
        str_sql &= vbCrLf & " SELECT 'P'"
        str_sql &= vbCrLf & ",XMDM"
        str_sql &= vbCrLf & ",XMMC"
        str_sql &= vbCrLf & ",''"
        str_sql &= vbCrLf & ",1"
        str_sql &= vbCrLf & ",1"

        str_sql &= vbCrLf & " FROM a_xm"
        str_sql &= vbCrLf & " where yr = " & Me.CurrentRowItem.Year
        str_sql &= vbCrLf & " and XMMX='1'"
        str_sql &= vbCrLf & " order by 1,2"

        Return Me.CurrentTransfer.TranData(str_sql)

    End Function

    ''' <summary>
    ''' Emits one type row per table that has rows for the year. DISTINCT over constants collapses
    ''' each table to a single row. For example, if a_xm is empty for the year, no P row appears.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim str_sql As String = ""
        str_sql = "SELECT distinct 'C'" & Me.AppendColName("ProjTypeCode")
        str_sql &= vbCrLf & ",'往来单位'" & Me.AppendColName("ProjTypeName")

        str_sql &= vbCrLf & " FROM a_wl"
        str_sql &= vbCrLf & " where yr = " & Me.CurrentRowItem.Year

        str_sql &= vbCrLf & " union all"
        str_sql &= vbCrLf & " SELECT distinct 'D'"
        str_sql &= vbCrLf & ",'部门核算'"

        str_sql &= vbCrLf & " FROM a_bm"
        str_sql &= vbCrLf & " where yr = " & Me.CurrentRowItem.Year

        str_sql &= vbCrLf & " union all"
        str_sql &= vbCrLf & " SELECT distinct 'P'"
        str_sql &= vbCrLf & ",'项目核算'"

        str_sql &= vbCrLf & " FROM a_xm"
        str_sql &= vbCrLf & " where yr = " & Me.CurrentRowItem.Year
        str_sql &= vbCrLf & " ORDER BY 1"

        Return Me.CurrentTransfer.TranData(str_sql)
    End Function

    ''' <summary>
    ''' Maps each a_km account of the year onto the target account columns, including currency,
    ''' quantity and assistant-type settings.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim str_sql As String = ""
        str_sql = "SELECT kmdm" & Me.AppendColName("AcctCode")
        str_sql &= vbCrLf & ",kmmc" & Me.AppendColName("AcctName")
        str_sql &= vbCrLf & ",KMXZ" & Me.AppendColName("AcctCate")
        ' FX_SFQMTH is 1 when wbdm is a non-empty code. A NULL wbdm makes the comparison unknown,
        ' which also gives 0.
        str_sql &= vbCrLf & ",case  when k.wbdm <> ''   then 1 else 0 end " & Me.AppendColName("FX_SFQMTH")
        str_sql &= vbCrLf & ",k.wbdm" & Me.AppendColName("FX_WBBZ")
        ' FX_SFSLHS is 1 only for zhgs='3', and jldw is passed alongside it as FX_SLHSUnit.
        str_sql &= vbCrLf & ",case when k.zhgs='3' then 1 else  0 end  " & Me.AppendColName("FX_SFSLHS")
        str_sql &= vbCrLf & ",k.jldw" & Me.AppendColName("FX_SLHSUnit")


        ' Direction is +1 for kmxz '1' or '4' and -1 for every other value. The same sign is used
        ' to orient balances in TransferBalance and TransferBalanceFull.
        str_sql &= vbCrLf & ",case when kmxz= '1' or kmxz='4' then 1 else -1 end" & Me.AppendColName("AcctDC")
        ' Sums the three assistant flags. For example, wl='1', bm='1' and xm='0' give a count of
        ' 2, with type codes C, D and NULL.
        str_sql &= vbCrLf & ",convert(int,wl)+convert(int,bm)+convert(int,xm) " & Me.AppendColName("AcctProjCount")
        str_sql &= vbCrLf & ",case when wl='1' then 'C' else NULL end " & Me.AppendColName("AcctProjTypeCode1")
        str_sql &= vbCrLf & ",case when bm='1' then 'D' else NULL end " & Me.AppendColName("AcctProjTypeCode2")
        str_sql &= vbCrLf & ",case when xm='1' then 'P' else NULL end " & Me.AppendColName("AcctProjTypeCode3")

        str_sql &= vbCrLf & " FROM a_km k "
        str_sql &= vbCrLf & " where yr=" & Me.CurrentRowItem.Year
        str_sql &= vbCrLf & " Order By kmdm"

        Return Me.CurrentTransfer.TranData(str_sql)
    End Function

    ''' <summary>
    ''' Builds opening balances as of BegPeriod: one account-level branch from a_kmye, plus one
    ''' branch for each single or paired assistant combination.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim str_Sql As String = ""
        Dim ItemDF As String = "0 "
        Dim itemsFDF As String = "0 "
        Dim ItemDFWB As String = "0 "
        Dim ItemJF As String = "0 "
        Dim itemsFJF As String = "0 "
        Dim ItemJFWB As String = "0 "

        ' The opening amount starts from the year-opening debit minus credit. The loop below adds
        ' the movement of each month before BegPeriod.
        Dim item As String = "(y.ncjfye - y.ncdfye"
        Dim items As String = "(y.ncjfsl - y.ncdfsl"

        Dim i As Integer
        ' With BegPeriod = 3 the loop runs for months 1 and 2. With BegPeriod = 1 it never runs,
        ' so only the year-opening values are used and the cumulative columns stay "0 ".
        For i = 1 To Me.CurrentRowItem.BegPeriod - 1

            item &= " + y.jfje" & i & " - y.dfje" & i
            items &= " + y.jfsl" & i & " - y.dfsl" & i

            ItemDF += "+ y.dfje" & i
            itemsFDF += "+ y.dfsl" & i
            ItemJF += "+ y.jfje" & i
            itemsFJF += "+ y.jfsl" & i
            ItemDFWB += "+ w.dfwb" & i
            ItemJFWB += "+ w.jfwb" & i
        Next

        ' Multiplies by the account direction. With opening debit 500, credit 200, month-1 debit
        ' 100, credit 50 and BegPeriod 2, kmxz '1' gives 350 and kmxz '2' gives -350.
        item &= " ) * (case when kmxz= '1' or kmxz='4' then 1 else -1 end)"
        items &= " ) * (case when kmxz= '1' or kmxz='4' then 1 else -1 end)"

        str_Sql = "SELECT y.kmdm " & Me.AppendColName("AcctCode")

        Dim j As Integer
        ' Adds three empty-string columns named AcctProjTypeCode1 to AcctProjTypeCode3. The union
        ' branches below put the wl, bm and xm codes in those same positions.
        For j = 1 To 3
            str_Sql &= vbCrLf & ",'' "
            Select Case j
                Case 1
                    str_Sql &= vbCrLf & Me.AppendColName("AcctProjTypeCode1")
                Case 2
                    str_Sql &= vbCrLf & Me.AppendColName("AcctProjTypeCode2")
                Case 3
                    str_Sql &= vbCrLf & Me.AppendColName("AcctProjTypeCode3")
            End Select
        Next

        str_Sql &= vbCrLf & ",k.wbdm" & Me.AppendColName("FX_CurName")
        str_Sql &= vbCrLf & ",w.ncjfwb" & Me.AppendColName("FX_BAmount_s")
        ' The six cumulative columns sum debit and credit amounts, quantities and foreign-currency
        ' amounts for months 1 to BegPeriod-1. Only the account-level branch fills them, and the
        ' assistant branches send 0.
        str_Sql &= vbCrLf & "," & ItemDF & Me.AppendColName("FX_LJ_DF")
        str_Sql &= vbCrLf & "," & itemsFDF & Me.AppendColName("FX_LJ_DF_SL")
        str_Sql &= vbCrLf & "," & ItemDFWB & Me.AppendColName("FX_LJ_DF_WB")
        str_Sql &= vbCrLf & "," & ItemJF & Me.AppendColName("FX_LJ_JF")
        str_Sql &= vbCrLf & "," & itemsFJF & Me.AppendColName("FX_LJ_JF_SL")
        str_Sql &= vbCrLf & "," & ItemJFWB & Me.AppendColName("FX_LJ_JF_WB")


        str_Sql &= vbCrLf & "," & item & Me.AppendColName("BegBal")
        str_Sql &= vbCrLf & "," & items & Me.AppendColName("BegQty")

        str_Sql &= vbCrLf & " FROM a_kmye y"
        str_Sql &= vbCrLf & " inner Join a_km k on y.kmdm=k.kmdm and y.yr=k.yr"
        ' This is a left join, so an account with no a_wbye row still appears, with NULL
        ' foreign-currency values.
        str_Sql &= vbCrLf & " left join a_wbye w on w.kmdm=y.kmdm and w.yr=y.yr  "

        str_Sql &= vbCrLf & " WHERE y.yr=" & Me.CurrentRowItem.Year
        ' Each following branch has to return the same 14 columns in order: account, three
        ' assistant codes, currency, seven zeros, and the two expressions item and items.
        str_Sql &= vbCrLf & vbCrLf & " Union All" & vbCrLf
        str_Sql &= vbCrLf & " SELECT y.kmdm "
        str_Sql &= vbCrLf & ",y.wldm "
        str_Sql &= vbCrLf & ",'' "
        str_Sql &= vbCrLf & ",'' "
        str_Sql &= vbCrLf & ",k.wbdm"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & "," & item
        str_Sql &= vbCrLf & "," & items
        str_Sql &= vbCrLf & " FROM (a_km k"
        str_Sql &= vbCrLf & "   inner Join a_wlye y on k.kmdm=y.kmdm and k.yr=y.yr"
        str_Sql &= vbCrLf & " ) inner Join a_wl w on k.yr=w.yr and y.wldm=w.wldm"
        str_Sql &= vbCrLf & " WHERE k.yr=" & Me.CurrentRowItem.Year
        ' The flag test picks accounts whose only assistant is wl, and w.wlmx='1' keeps detail wl
        ' codes only. The later branches apply the same pattern to each other flag combination.
        str_Sql &= vbCrLf & " and k.wl='1' and k.bm='0' and k.xm='0'"
        str_Sql &= vbCrLf & " and w.wlmx='1'"


        str_Sql &= vbCrLf & vbCrLf & " Union All" & vbCrLf
        str_Sql &= vbCrLf & " SELECT y.kmdm "
        str_Sql &= vbCrLf & ",'' "
        str_Sql &= vbCrLf & ",y.bmdm "
        str_Sql &= vbCrLf & ",'' "
        str_Sql &= vbCrLf & ",k.wbdm"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & "," & item
        str_Sql &= vbCrLf & "," & items
        str_Sql &= vbCrLf & " FROM (a_km k"
        str_Sql &= vbCrLf & "   inner Join a_bmye y on k.kmdm=y.kmdm and k.yr=y.yr"
        str_Sql &= vbCrLf & " ) inner Join a_bm b on k.yr=b.yr and y.bmdm=b.bmdm"
        str_Sql &= vbCrLf & " WHERE k.yr=" & Me.CurrentRowItem.Year
        str_Sql &= vbCrLf & " and k.wl='0' and k.bm='1' and k.xm='0'"
        str_Sql &= vbCrLf & " and b.bmmx='1'"

        str_Sql &= vbCrLf & vbCrLf & " Union All" & vbCrLf
        str_Sql &= vbCrLf & " SELECT y.kmdm "
        str_Sql &= vbCrLf & ",'' "
        str_Sql &= vbCrLf & ",'' "
        str_Sql &= vbCrLf & ",y.xmdm "
        str_Sql &= vbCrLf & ",k.wbdm"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & "," & item
        str_Sql &= vbCrLf & "," & items
        str_Sql &= vbCrLf & " FROM (a_km k"
        str_Sql &= vbCrLf & "   inner Join a_xmye y on k.kmdm=y.kmdm and k.yr=y.yr"
        str_Sql &= vbCrLf & " ) inner Join a_xm x on k.yr=x.yr and y.xmdm=x.xmdm"
        str_Sql &= vbCrLf & " WHERE k.yr=" & Me.CurrentRowItem.Year
        str_Sql &= vbCrLf & " and k.wl='0' and k.bm='0' and k.xm='1'"
        str_Sql &= vbCrLf & " and x.xmmx='1'"

        str_Sql &= vbCrLf & vbCrLf & " Union All" & vbCrLf
        str_Sql &= vbCrLf & " SELECT y.kmdm "
        str_Sql &= vbCrLf & ",y.wldm "
        str_Sql &= vbCrLf & ",y.bmdm "
        str_Sql &= vbCrLf & ",'' "
        str_Sql &= vbCrLf & ",k.wbdm"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & "," & item
        str_Sql &= vbCrLf & "," & items
        str_Sql &= vbCrLf & " FROM ((a_km k"
        str_Sql &= vbCrLf & "  inner Join a_bmwl y on k.kmdm=y.kmdm and k.yr=y.yr"
        str_Sql &= vbCrLf & ") inner Join a_bm b on k.yr=b.yr and y.bmdm=b.bmdm"
        str_Sql &= vbCrLf & ") inner Join a_wl w on k.yr=w.yr and y.wldm=w.wldm"
        str_Sql &= vbCrLf & " WHERE k.yr=" & Me.CurrentRowItem.Year
        str_Sql &= vbCrLf & " and k.wl='1' and k.bm='1' and k.xm='0'"
        str_Sql &= vbCrLf & " and b.bmmx='1'"
        str_Sql &= vbCrLf & " and w.wlmx='1'"

        str_Sql &= vbCrLf & vbCrLf & " Union All" & vbCrLf
        str_Sql &= vbCrLf & " SELECT y.kmdm "
        str_Sql &= vbCrLf & ",'' "
        str_Sql &= vbCrLf & ",y.bmdm "
        str_Sql &= vbCrLf & ",y.xmdm "
        str_Sql &= vbCrLf & ",k.wbdm"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & "," & item
        str_Sql &= vbCrLf & "," & items
        str_Sql &= vbCrLf & " FROM ((a_km k"
        str_Sql &= vbCrLf & "  inner Join a_bmxm y on k.kmdm=y.kmdm and k.yr=y.yr"
        str_Sql &= vbCrLf & ") inner Join a_bm b on k.yr=b.yr and y.bmdm=b.bmdm"
        str_Sql &= vbCrLf & ") inner Join a_xm x on k.yr=x.yr and y.xmdm=x.xmdm"
        str_Sql &= vbCrLf & " WHERE k.yr=" & Me.CurrentRowItem.Year
        str_Sql &= vbCrLf & " and k.wl='0' and k.bm='1' and k.xm='1'"
        str_Sql &= vbCrLf & " and b.bmmx='1'"
        str_Sql &= vbCrLf & " and x.xmmx='1'"
        str_Sql &= vbCrLf & vbCrLf & " Union All" & vbCrLf
        str_Sql &= vbCrLf & " SELECT y.kmdm "
        str_Sql &= vbCrLf & ",y.wldm "
        str_Sql &= vbCrLf & ",'' "
        str_Sql &= vbCrLf & ",y.xmdm "
        str_Sql &= vbCrLf & ",k.wbdm"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & ",0"
        str_Sql &= vbCrLf & "," & item
        str_Sql &= vbCrLf & "," & items
        str_Sql &= vbCrLf & " FROM ((a_km k"
        str_Sql &= vbCrLf & "  inner Join a_xmwl y on k.kmdm=y.kmdm and k.yr=y.yr"
        str_Sql &= vbCrLf & ") inner Join a_xm x on k.yr=x.yr and y.xmdm=x.xmdm"
        str_Sql &= vbCrLf & ") inner Join a_wl w on k.yr=w.yr and y.wldm=w.wldm"
        str_Sql &= vbCrLf & " WHERE k.yr=" & Me.CurrentRowItem.Year
        str_Sql &= vbCrLf & " and k.wl='1' and k.bm='0' and k.xm='1'"
        str_Sql &= vbCrLf & " and x.xmmx='1'"
        str_Sql &= vbCrLf & " and w.wlmx='1'"
        ' The loop below appends ",2,3,4", so the final sort is by account and then by the three
        ' assistant-code columns.
        str_Sql &= vbCrLf & " order by 1"

        Dim inti_Period As Integer
        For inti_Period = 1 To 3
            str_Sql &= vbCrLf & "," & (inti_Period + 1)
        Next
        Return Me.CurrentTransfer.TranData(str_Sql)
    End Function

    ''' <summary>
    ''' Emits one result set per period from BegPeriod to EndPeriod, each holding the opening
    ''' balance and that period's debit and credit movement per account.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim bll_rev As Boolean = False
        Dim str_SQL As String


        Dim str_Begin As String
        Dim str_Qty As String

        str_SQL = ""
        ' If BegPeriod is greater than EndPeriod the loop body never runs, and the method returns
        ' True.
        For u As Integer = Me.CurrentRowItem.BegPeriod To Me.CurrentRowItem.EndPeriod
            str_Begin = "(y.ncjfye - y.ncdfye"
            str_Qty = "(y.ncjfsl - y.ncdfsl"
            ' For period u, the opening balance adds the movement of months 1 to u-1. For u = 3
            ' that is months 1 and 2, and the movement columns read jfje3, dfje3, jfsl3 and dfsl3.
            For i_I As Integer = 1 To u - 1
                str_Begin &= " + y.jfje" & i_I & " - y.dfje" & i_I
                str_Qty &= " + y.jfsl" & i_I & " - y.dfsl" & i_I
            Next
            str_Begin &= " ) * (case when kmxz= '1' or kmxz='4' then 1 else -1 end)"
            str_Qty &= " ) * (case when kmxz= '1' or kmxz='4' then 1 else -1 end)"
            ' str_SQL is reassigned here rather than appended to, so each period's statement is
            ' built fresh.
            str_SQL = "SELECT y.kmdm " & Me.AppendColName("Code")
            str_SQL &= vbCrLf & "," & u & Me.AppendColName("IntPeriod")
            str_SQL &= vbCrLf & "," & str_Begin & Me.AppendColName("BegBal")
            str_SQL &= vbCrLf & "," & str_Qty & Me.AppendColName("BegQty")
            str_SQL &= vbCrLf & ",jfje" & u & Me.AppendColName("DebitBal")
            str_SQL &= vbCrLf & ",dfje" & u & Me.AppendColName("CreditBal")
            str_SQL &= vbCrLf & ",jfsl" & u & Me.AppendColName("DebitQty")
            str_SQL &= vbCrLf & ",dfsl" & u & Me.AppendColName("CreditQty")
            str_SQL &= vbCrLf & " FROM a_kmye y"
            str_SQL &= vbCrLf & " inner Join a_km k on y.kmdm=k.kmdm and y.yr=k.yr"
            str_SQL &= vbCrLf & " WHERE y.yr=" & Me.CurrentRowItem.Year
            ' The first period calls TranData with the query alone, and every later period passes
            ' True as a second argument. The first batch is therefore handled differently from
            ' those that follow.
            If u = Me.CurrentRowItem.BegPeriod Then
                bll_rev = Me.CurrentTransfer.TranData(str_SQL)
            Else
                bll_rev = Me.CurrentTransfer.TranData(str_SQL, True)
            End If
            If Not bll_rev Then
                Return False
            End If
        Next
        ' Returns False as soon as a TranData call fails, otherwise True.
        bll_rev = True
        Return bll_rev
    End Function

    ''' <summary>
    ''' Joins voucher headers to their lines for the year and the months BegPeriod to EndPeriod,
    ''' adding account unit and currency data through left joins.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim str_SQL As String = ""
        str_SQL = "SELECT NULL" & Me.AppendColName("Flag")
        str_SQL &= vbCrLf & ",m.pzrq" & Me.AppendColName("MakeDate")
        str_SQL &= vbCrLf & ",m.mon" & Me.AppendColName("IntPeriod")
        str_SQL &= vbCrLf & ",aw.wbdm" & Me.AppendColName("FX_CurNO")
        str_SQL &= vbCrLf & ",aw.wbmc" & Me.AppendColName("FX_CurName")
        ' A line carries one foreign amount: jfwb when it is positive, otherwise dfwb.
        str_SQL &= vbCrLf & ",case when b.jfwb>0 then b.jfwb  else b.dfwb end " & Me.AppendColName("FX_Amount_s")
        str_SQL &= vbCrLf & ",aw.wbfl" & Me.AppendColName("FX_Rate")
        str_SQL &= vbCrLf & ",k.jldw" & Me.AppendColName("FX_UnitID")

        ' pzh is split at its eighth character. The first eight characters, with trailing spaces
        ' trimmed, form the group, and the rest is the number within that group.
        str_SQL &= vbCrLf & ",rtrim(left(m.pzh,8))" & Me.AppendColName("VchGroup")
        str_SQL &= vbCrLf & ",right(m.pzh,Len(m.pzh)-8)" & Me.AppendColName("GroupNum")

        str_SQL &= vbCrLf & ",m.fj" & Me.AppendColName("AttachmentCount")
        str_SQL &= vbCrLf & ",b.kmdm" & Me.AppendColName("AcctCode")
        str_SQL &= vbCrLf & ",b.wl" & Me.AppendColName("ProjCode1")
        str_SQL &= vbCrLf & ",b.bm" & Me.AppendColName("ProjCode2")
        str_SQL &= vbCrLf & ",b.xm" & Me.AppendColName("ProjCode3")
        str_SQL &= vbCrLf & ",b.zy" & Me.AppendColName("Summary")
        str_SQL &= vbCrLf & ",b.j_je" & Me.AppendColName("DebitBal")
        str_SQL &= vbCrLf & ",b.d_je" & Me.AppendColName("CreditBal")
        str_SQL &= vbCrLf & ",b.jfsl" & Me.AppendColName("DebitQty")
        str_SQL &= vbCrLf & ",b.dfsl" & Me.AppendColName("CreditQty")


        str_SQL &= vbCrLf & ",m.lr" & Me.AppendColName("MakeUser")
        str_SQL &= vbCrLf & " FROM a_pzHead m "
        str_SQL &= vbCrLf & " Inner Join a_pzBody b on m.pzh=b.pzh and m.yr=b.yr and m.mon = b.mon "
        str_SQL &= vbCrLf & " left join a_km k on   b.kmdm=k.kmdm  and   m.yr=k.yr "
        ' a_wb is matched by its wbmc column against the account's wbdm.
        str_SQL &= vbCrLf & " left join a_wb aw on aw.wbmc=k.wbdm and k.yr=aw.yr "

        str_SQL &= vbCrLf & " WHERE m.yr=" & Me.CurrentRowItem.Year
        ' Both period bounds are inclusive, and the rows are sorted by date, voucher number and
        ' line seq so that each voucher's lines stay together.
        str_SQL &= vbCrLf & " and m.mon between " & Me.CurrentRowItem.BegPeriod & " and " & Me.CurrentRowItem.EndPeriod

        str_SQL &= vbCrLf & " order by m.pzrq,m.pzh,b.seq"
        Return Me.CurrentTransfer.TranData(str_SQL)
    End Function

    ''' <summary>
    ''' This and the following inventory methods each pass an empty query string to TranData.
    ''' </summary>
    Protected Overrides Function TransferICCate() As Boolean
        Dim str_sql As String = ""
        Return Me.CurrentTransfer.TranData(str_sql)
    End Function

    Protected Overrides Function TransferICType() As Boolean
        Dim str_sql As String = ""
        str_sql = ""

        Return Me.CurrentTransfer.TranData(str_sql)
    End Function

    Protected Overrides Function TransferICItem() As Boolean
        Dim str_sql As String = ""
        Return Me.CurrentTransfer.TranData(str_sql)
    End Function

    Protected Overrides Function TransferICStock() As Boolean
        Dim str_sql As String = ""

        Return Me.CurrentTransfer.TranData(str_sql)
    End Function

    Protected Overrides Function TransferICBussType() As Boolean
        Dim str_sql As String = ""

        Return Me.CurrentTransfer.TranData(str_sql)


    End Function

    Protected Overrides Function TransferICBal() As Boolean
        Dim str_sql As String = ""

        Return Me.CurrentTransfer.TranData(str_sql)
    End Function

    Protected Overrides Function TransferICList() As Boolean
        Dim str_sql As String = ""
        Return Me.CurrentTransfer.TranData(str_sql)
    End Function

    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim str_sql As String = ""
        Return Me.CurrentTransfer.TranData(str_sql)
    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim str_sql As String = ""
        Return Me.CurrentTransfer.TranData(str_sql)
    End Function

    ''' <summary>
    ''' Passes an empty query string to TranData, as the inventory methods do.
    ''' </summary>
    Protected Overrides Function TransferWage() As Boolean
        Dim str_sql As String = ""
        Return Me.CurrentTransfer.TranData(str_sql)
    End Function

    ''' <summary>
    ''' The fixed-asset methods pass an empty query string to TranData in the same way.
    ''' </summary>
    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim str_sql As String = ""

        Return Me.CurrentTransfer.TranData(str_sql)
    End Function

    Protected Overrides Function TransferFA_Card() As Boolean
        Dim str_sql As String = ""

        Return Me.CurrentTransfer.TranData(str_sql)
    End Function

    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim str_sql As String = ""
        Return Me.CurrentTransfer.TranData(str_sql)
    End Function

End Class
