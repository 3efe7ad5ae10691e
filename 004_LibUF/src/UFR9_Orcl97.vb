' Adapts the shared LibFinCollect workflow to an Oracle ledger. Initial registers table checks,
' AutoGet and InstallResults read a server name from the current user's registry, and GetAccounts
' builds one row per account set with its own database name and connection in ExpPara. Every later
' query names tables through fn_TbName, which reads mDBName from CurrentRowItem, so GetAccounts
' must fill that row first. Each Transfer method hands its SQL to CurrentTransfer.TranData and
' returns the outcome. TransferProjectType stores the category codes in use in ExpPara (vProj,
' iMaxProjectCount), and TransferAccount reads them back, so it must run first for the same row.
Imports Std
Imports Core


Public Class UFR9_Orcl97
    Inherits LibFinCollect
''' <summary>
''' Sets the database kind to Oracle, then appends Checker entries to the GL, IC, FA and wage
''' checker lists. Each entry pairs a number with a table name. Some numbers appear with several
''' tables, and others have no table name.
''' </summary>
Protected Overrides Sub Initial()
    CurrentMainConfig.DataBaseType = DataProvider.DbCate.Oracle
    CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "GL_Kmxx"))
    CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "GL_Kmxx"))
    CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "GL_Yeb"))
    CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "GL_Kmxx"))
    CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "GL_Yeb"))
    CurrentMainConfig.CheckService.GLChecker.Add(New Checker(101, ""))
    CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "PubBmxx"))
    CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "GL_Xmzl"))
    CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "PubZyxx"))
    CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "PubKszl"))
    CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "PubBmxx"))
    CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "GL_Fzxzl"))
    CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "PubBmxx"))
    CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "gl_xmzl"))
    CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "PubZYXX"))
    CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "PubKszl"))
    CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "GL_Fzxlb"))
    CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "GL_Pzml"))
    CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "GL_Pznr"))
    '==IC==
    CurrentMainConfig.CheckService.ICChecker.Add(New Checker(206, ""))
    CurrentMainConfig.CheckService.ICChecker.Add(New Checker(204, ""))
    CurrentMainConfig.CheckService.ICChecker.Add(New Checker(209, ""))
    CurrentMainConfig.CheckService.ICChecker.Add(New Checker(201, ""))
    CurrentMainConfig.CheckService.ICChecker.Add(New Checker(203, ""))
    CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, ""))
    CurrentMainConfig.CheckService.ICChecker.Add(New Checker(210, ""))
    CurrentMainConfig.CheckService.ICChecker.Add(New Checker(205, ""))
    CurrentMainConfig.CheckService.ICChecker.Add(New Checker(202, ""))
    '==FA==
    CurrentMainConfig.CheckService.FAChecker.Add(New Checker(404, "FA_kp"))
    CurrentMainConfig.CheckService.FAChecker.Add(New Checker(404, "FA_Zjff"))
    CurrentMainConfig.CheckService.FAChecker.Add(New Checker(401, "FA_Gdlb"))
    CurrentMainConfig.CheckService.FAChecker.Add(New Checker(406, "PubKjqj"))
    CurrentMainConfig.CheckService.FAChecker.Add(New Checker(406, "FA_Zjfp"))
    CurrentMainConfig.CheckService.FAChecker.Add(New Checker(406, "FA_kp"))
    '==WAGE==
    CurrentMainConfig.CheckService.WageChecker.Add(New Checker(301, ""))
End Sub
''' <summary>
''' Returns True only when CurrentSearchResult.Parameter is empty and the ServerName value under the
''' key named here is non-empty. In that case Server and User of ConnectParamter come from that
''' key's ServerName and UserName values. A non-empty Parameter returns False and leaves the
''' connection settings as they were.
''' </summary>
Protected Overrides Function AutoGet() As Boolean
Dim brt As Boolean = False
Dim sValue As String

If CurrentSearchResult.Parameter = "" Then
    sValue = RegistryHelper.GetValue(Microsoft.Win32.Registry.CurrentUser, "Anyi2000 for SQLServer", "ServerName")
    If sValue <> "" Then
        CurrentMainConfig.ConnectParamter.Server = RegistryHelper.GetValue(Microsoft.Win32.Registry.CurrentUser, "Anyi2000 for SQLServer", "ServerName")
        CurrentMainConfig.ConnectParamter.User = RegistryHelper.GetValue(Microsoft.Win32.Registry.CurrentUser, "Anyi2000 for SQLServer", "UserName")
        brt = True
    Else
        sValue = CurrentSearchResult.Parameter
    End If
End If

Return brt
End Function
''' <summary>
''' Yields at most one SearchParameter. When the registry ServerName is non-empty, it pairs a fixed
''' display label with that server name. Otherwise the returned list is empty, not Nothing.
''' </summary>
Protected Overrides Function InstallResults() As List(Of Std.SearchParameter)
Dim brtValue As List(Of Std.SearchParameter) = Nothing
Dim brtList As New List(Of Std.SearchParameter)
Dim sRoot As String
    
sRoot = RegistryHelper.GetValue(Microsoft.Win32.Registry.CurrentUser, "Anyi2000 for SQLServer", "ServerName")
If sRoot <> "" Then
    Dim sKey As String = "安易2000ERP"
    brtList.Add(New Std.SearchParameter(sKey, sRoot))
End If

brtValue = brtList

Return brtValue
End Function

''' <summary>
''' Qualifies a table name as mDBName.table, so it works only once CurrentRowItem has an mDBName
''' entry, which GetAccounts sets. Example: mDBName 'ZT01', sTable 'GL_Kmxx' and alias 'k' give
''' 'ZT01.GL_Kmxx k'. Callers also pass the alias inside the name, such as 'GL_Kmxx k', which Trim
''' leaves intact.
''' </summary>
Private Function fn_TbName(ByVal sTable As String, Optional ByVal sAliasName As String = "") As String
Dim sValue As String

sValue = CurrentRowItem.ExpPara("mDBName") & "." & Trim(sTable)
If sAliasName <> "" Then
    sValue = sValue & " " & sAliasName
End If
return sValue

End Function
''' <summary>
''' Points MainConn at the given database, then reads ZTMC from its GL_ZTCS table. An empty database
''' name returns an empty result and leaves the connection alone. Because MainConn is replaced,
''' later MainConn queries run against this database until something repoints it.
''' </summary>
Private Function xGetCompanyName(ByVal sDBName As String) As String
Dim sSQL As String
Dim sValue As String = ""

If sDBName = "" Then
    Return sValue
End If
CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.CreateCommand, FormatValue(sDBName))

sSQL = "select ZTMC from " & sDBName & ".GL_ZTCS"
sValue = GetSQLValues(sSQL)


Return sValue

End Function
''' <summary>
''' Runs sSQL on MainConn and returns the first value as formatted text. A DBNull first value and an
''' empty formatted value both give an empty result. GetValue is read twice, once for the null test
''' and once for the value.
''' </summary>
Private Function GetSQLValues(sSQL As String) As String
Dim sValue As String = ""
Dim sResult As String

CurrentMainConfig.MainConn.CommandText = sSQL
If CurrentMainConfig.MainConn.GetValue Is DBNull.Value Then 
    Return sValue
End If

sResult = FormatValue(CurrentMainConfig.MainConn.GetValue.ToString)
If sResult <> "" Then
    sValue = sResult
End If

Return sValue

End Function
''' <summary>
''' Builds one FinRowItem per account set. In FromAnyiGL mode it reads the anyisys.AnyiGL catalog
''' and, if that is empty, falls back to listing databases that contain GL_ZTCS through master. In
''' the other mode it lists those databases directly. Each row gets mDBName, CompanyName,
''' placeholder entries and an ItemConn for its database.
''' </summary>
Protected Overrides Function GetAccounts() As List(Of Std.FinRowItem)
Dim brtValue As List(Of Std.FinRowItem) = Nothing
Dim brtList As List(Of Std.FinRowItem)
Dim dt As DataTable
Dim rowItem As Std.FinRowItem
Dim sSQL As String = ""
Dim i As Int32
    
brtList = New List(Of Std.FinRowItem)

' The catalog table lives in the anyisys schema, so MainConn is pointed there before the query
' runs.
CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.CreateCommand, FormatValue("anyisys"))

If AccountLoadCate = StdEnum.LoadCate.FromAnyiGL Then
    ' The columns are read by position in the loop below: 0 is the code, 1 is 'code|name', 2 is
    ' the name and 3 is the database name. Reordering them changes which value lands where.
    sSQL = "SELECT zth"
    sSQL = sSQL & vbCrLf & ",rtrim(zth||'|'||ztmc)"
    sSQL = sSQL & vbCrLf & ",rtrim(ztmc) "
    sSQL = sSQL & vbCrLf & ",rtrim(dbname)"
    sSQL = sSQL & vbCrLf & " FROM  anyisys.AnyiGL"
    sSQL = sSQL & vbCrLf & " ORDER BY 1"

    CurrentMainConfig.MainConn.CommandText = sSQL
    dt = CurrentMainConfig.MainConn.GetDataTable
    ' An empty catalog switches MainConn to master and lists the databases holding GL_ZTCS
    ' instead.
    If CheckEmpty(dt) = True Then
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.CreateCommand, FormatValue("master"))
        dt = SQLOperator.GetDataBases(CurrentMainConfig.MainConn, "GL_ZTCS")
    end if

Else
    dt = SQLOperator.GetDataBases(CurrentMainConfig.MainConn, "GL_ZTCS")
End If


For i = 0 To dt.Rows.Count-1
    rowItem = New Std.FinRowItem
    rowItem.Code = FormatValue(dt.Rows(i).Item(0))
    rowItem.Name = FormatValue(dt.Rows(i).Item(2))
    ' The database name is column 3 for catalog rows and column 2 otherwise. It becomes mDBName,
    ' which fn_TbName prefixes to every table reference.
    If AccountLoadCate = StdEnum.LoadCate.FromAnyiGL Then
        rowItem.ExpPara.Add("mDBName", dt.Rows(i).Item(3))
        rowItem.ItemConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.CreateCommand, FormatValue(dt.Rows(i).Item(3)))
    Else
        rowItem.ExpPara.Add("mDBName", dt.Rows(i).Item(2))
        rowItem.ItemConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.CreateCommand, FormatValue(dt.Rows(i).Item(2)))
        End If
    ' CompanyName is column 1, with this set's ZTMC appended after '|' when there is one. Example:
    ' '001|Sales' plus 'Head Office' gives '001|Sales|Head Office'. Each of the two
    ' xGetCompanyName calls repoints MainConn at this set's database.
    rowItem.ExpPara.Add("CompanyName", IIf(xGetCompanyName(rowItem.ExpPara("mDBName"))<>"", dt.Rows(i).Item(1) &  "|" & xGetCompanyName(rowItem.ExpPara("mDBName")),dt.Rows(i).Item(1)))
    rowItem.ExpPara.Add("m_PK_Corp ", 0)
    rowItem.ExpPara.Add("iMaxProjectCount ", 0)
    ' vProj starts as 0 and is replaced with an ArrayList by TransferProjectType.
    rowItem.ExpPara.Add("vProj", 0)
    ' ItemConn is built again from mDBName, which replaces the connection set in the branch above
    ' with one for the same database.
    rowItem.ItemConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.CreateCommand, FormatValue(rowItem.ExpPara("mDBName")))

    brtList.Add(rowItem)
Next

brtValue = brtList

Return brtValue
End Function
''' <summary>
''' Returns the trimmed text between the first and second '|', or the whole value trimmed when there
''' is no '|'. Example: '001|Sales' gives 'Sales', and '001|Sales|Head Office' also gives 'Sales'.
''' </summary>
Protected Overrides Function GetCompanyName() As String
Dim sValue As String = ""
Dim sNameTest As String

sNameTest = CurrentRowItem.ExpPara("CompanyName")
sValue = If(InStr(sNameTest, "|", CompareMethod.Binary) <> 0, Trim(Split(sNameTest, "|", -1, CompareMethod.Binary)(1)), Trim(sNameTest))

Return sValue

End Function
''' <summary>
''' Returns every integer from the lowest to the highest kjnd in PubKjqj, inclusive, filling any
''' gaps; for example, min 7 and max 9 give 7, 8, 9. When CheckEmpty reports no rows, it returns
''' Nothing rather than an empty list.
''' </summary>
Protected Overrides Function GetYears() As List(Of Integer)
Dim brtValue As List(Of Integer) = Nothing
Dim sSQL As String
Dim vStart, vmax As Integer
Dim brtList As List(Of Integer)

sSQL = "Select distinct min(kjnd),max(kjnd) "
sSQL = sSQL & vbCrLf & " from " & fn_TbName("PubKjqj")
sSQL = sSQL & vbCrLf & " order by 1"
CurrentMainConfig.MainConn.CommandText = sSQL
Dim dt As DataTable = CurrentMainConfig.MainConn.GetDataTable

If CheckEmpty(dt) = True Then
    Return brtValue
End If

vStart = FormatValue(dt.Rows(0).Item(0), iDataFormat.Int32)
vmax = FormatValue(dt.Rows(0).Item(1), iDataFormat.Int32)

brtList = New List(Of Integer)
Dim iCount As Integer
For iCount = vStart To vmax
    brtList.Add(iCount)
Next

brtValue = brtList

Return brtValue

End Function
''' <summary>
''' Lists the kjqjxh values in PubKjqj for BegYear in ascending order, or returns Nothing when there
''' are none. Each value goes into the list by implicit conversion to Integer.
''' </summary>
Protected Overrides Function GetPeriods() As List(Of Integer)
Dim brtValue As List(Of Integer) = Nothing
Dim sSQL As String
Dim brtList As List(Of Integer)


sSQL = "select kjqjxh"
sSQL = sSQL & vbCrLf & " from " & fn_TbName("PubKjqj")
sSQL = sSQL & vbCrLf & " where kjnd=" & CurrentRowItem.BegYear
sSQL = sSQL & vbCrLf & " order by 1"
CurrentMainConfig.MainConn.CommandText = sSQL
Dim dt = CurrentMainConfig.MainConn.GetDataTable
If CheckEmpty(dt) = True Then
    Return brtValue
End If

brtList = New List(Of Integer)
Dim iCount As Integer
For iCount = 0 To dt.Rows.Count -1

    brtList.Add(dt.Rows(iCount).Item(0))
Next

brtValue = brtList

Return brtValue
End Function
Protected Overrides Function TransferDefine() As Boolean
Return CurrentTransfer.TranData(GetDefineData())

End Function
Protected Overrides Function TransferPeriod() As Boolean
Dim brt As Boolean = False

brt = CurrentTransfer.TranData(GetPeriodSQL(ePeriodType.Month,0))


Return brt

End Function
''' <summary>
''' Sends one UNION of items tagged by type: PubBmxx rows as '0', GL_Xmzl as '1', PubZyxx as '2',
''' PubKszl as '3', and GL_Fzxzl rows under their own lbdm. Only the first branch carries aliases,
''' since a UNION takes its column names from the first select. The fixed branches are flat, with no
''' parent, level 1 and detail 1. GL_Fzxzl rows get their hierarchy from subqueries on code
''' prefixes.
''' </summary>
Protected Overrides Function TransferProject() As Boolean
Dim sSQL As String = ""
sSQL = ""

sSQL = sSQL & vbCrLf & " SELECT '0'" & AppendColName("ProjTypeCode")
sSQL = sSQL & vbCrLf & ",BMDM" & AppendColName("ProjCode")
sSQL = sSQL & vbCrLf & ",BMMC" & AppendColName("ProjName")
sSQL = sSQL & vbCrLf & ",''" & AppendColName("ProjParentCode")
sSQL = sSQL & vbCrLf & ",1" & AppendColName("ProjLevel")
sSQL = sSQL & vbCrLf & ",1" & AppendColName("ProjIsDetail")
sSQL = sSQL & vbCrLf & " FROM " & fn_TbName("PubBmxx")
' A row is kept when gsdm equals Year, the m_PK_Corp entry or one of the fixed literals. Every
' branch and subquery repeats this filter. UNION, not UNION ALL, drops rows duplicated across
' branches.
sSQL = sSQL & vbCrLf & " where gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & CurrentRowItem.ExpPara("m_PK_Corp") & "' or gsdm='' or gsdm='SY1' or gsdm='_'"
sSQL = sSQL & vbCrLf & " union "
sSQL = sSQL & vbCrLf & " SELECT '1'"
sSQL = sSQL & vbCrLf & ",xmdm"
sSQL = sSQL & vbCrLf & ",xmmc"
sSQL = sSQL & vbCrLf & ",''"
sSQL = sSQL & vbCrLf & ",1"
sSQL = sSQL & vbCrLf & ",1"
sSQL = sSQL & vbCrLf & " FROM " & fn_TbName("GL_Xmzl")
sSQL = sSQL & vbCrLf & " where gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & CurrentRowItem.ExpPara("m_PK_Corp") & "' or gsdm='' or gsdm='SY1' or gsdm='_'"
sSQL = sSQL & vbCrLf & " union "
sSQL = sSQL & vbCrLf & " SELECT '2'"
sSQL = sSQL & vbCrLf & ",zydm"
sSQL = sSQL & vbCrLf & ",zyxm"
sSQL = sSQL & vbCrLf & ",''"
sSQL = sSQL & vbCrLf & ",1"
sSQL = sSQL & vbCrLf & ",1"
sSQL = sSQL & vbCrLf & " FROM " & fn_TbName("PubZyxx")
sSQL = sSQL & vbCrLf & " where gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & CurrentRowItem.ExpPara("m_PK_Corp") & "' or gsdm='' or gsdm='SY1' or gsdm='_'"
sSQL = sSQL & vbCrLf & " union "
sSQL = sSQL & vbCrLf & " SELECT '3'"
sSQL = sSQL & vbCrLf & ",dwdm"
sSQL = sSQL & vbCrLf & ",dwmc"
sSQL = sSQL & vbCrLf & ",''"
sSQL = sSQL & vbCrLf & ",1"
sSQL = sSQL & vbCrLf & ",1"
sSQL = sSQL & vbCrLf & " FROM " & fn_TbName("PubKszl")
sSQL = sSQL & vbCrLf & " where gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & CurrentRowItem.ExpPara("m_PK_Corp") & "' or gsdm='' or gsdm='SY1' or gsdm='_'"
sSQL = sSQL & vbCrLf & " union  "
sSQL = sSQL & vbCrLf & " SELECT lbdm"
sSQL = sSQL & vbCrLf & ",fzdm"
sSQL = sSQL & vbCrLf & ",fzmc"
' The parent is the largest other fzdm in the same lbdm that is a prefix of this row's code.
' Example: for '010203', with '01' and '0102' present, the parent is '0102'.
sSQL = sSQL & vbCrLf & ",(select max(fzdm) "
sSQL = sSQL & vbCrLf & " from " & fn_TbName("GL_Fzxzl")
sSQL = sSQL & vbCrLf & " where (gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & CurrentRowItem.ExpPara("m_PK_Corp") & "' or gsdm='' or gsdm='SY1' or gsdm='_')"
sSQL = sSQL & vbCrLf & " and lbdm =o.lbdm"
sSQL = sSQL & vbCrLf & " and o.fzdm like trim(fzdm) || '%'"
sSQL = sSQL & vbCrLf & " and fzdm <>o.fzdm)"
' The level counts codes in the same lbdm that are prefixes of this one, itself included. Example:
' '010203' under '01' and '0102' gets level 3.
sSQL = sSQL & vbCrLf & ",(select count(*) "
sSQL = sSQL & vbCrLf & " from " & fn_TbName("GL_Fzxzl")
sSQL = sSQL & vbCrLf & " where (gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & CurrentRowItem.ExpPara("m_PK_Corp") & "' or gsdm='' or gsdm='SY1' or gsdm='_')"
sSQL = sSQL & vbCrLf & " and lbdm =o.lbdm"
sSQL = sSQL & vbCrLf & " and o.fzdm like trim(fzdm) || '%')"
' The detail flag is 1 when no other code in the category starts with this one, and 0 otherwise.
sSQL = sSQL & vbCrLf & ",(select case when count(*) >1 then 0 else 1 end "
sSQL = sSQL & vbCrLf & " from " & fn_TbName("GL_Fzxzl")
sSQL = sSQL & vbCrLf & " where (gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & CurrentRowItem.ExpPara("m_PK_Corp") & "' or gsdm='' or gsdm='SY1' or gsdm='_')"
sSQL = sSQL & vbCrLf & " and lbdm =o.lbdm"
sSQL = sSQL & vbCrLf & " and fzdm like trim(o.fzdm) || '%')"
' Passing 'GL_Fzxzl o' yields 'db.GL_Fzxzl o', so o names the outer row inside the correlated
' subqueries.
sSQL = sSQL & vbCrLf & " FROM " & fn_TbName("GL_Fzxzl o")
sSQL = sSQL & vbCrLf & " where gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & CurrentRowItem.ExpPara("m_PK_Corp") & "' or gsdm='' or gsdm='SY1' or gsdm='_'"
' Sorting on type, then code, applies to the whole union.
sSQL = sSQL & vbCrLf & " order by 1,2"

Return CurrentTransfer.TranData(sSQL)

End Function
''' <summary>
''' Works in two steps. First, on ItemConn, it collects the category codes in use into vProj and
''' their count into iMaxProjectCount, which TransferAccount reads. The codes are '0' to '3' for
''' fixed tables with matching rows, plus the enabled GL_Fzxlb lbdm values. Second, it sends the
''' enabled GL_Fzxlb categories with code and name to the transfer.
''' </summary>
Protected Overrides Function TransferProjectType() As Boolean
Dim sSQL As String = ""
Dim dt As DataTable

Dim arrList As ArrayList = New ArrayList
Dim i As Int32

sSQL = "SELECT distinct '0'"
sSQL = sSQL & vbCrLf & " FROM " & fn_TbName("PubBmxx")
' SELECT DISTINCT of a constant returns one row when the table has any matching row and none
' otherwise. So each fixed type enters vProj only if that table is used.
sSQL = sSQL & vbCrLf & " where gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & CurrentRowItem.ExpPara("m_PK_Corp") & "' or gsdm='' or gsdm='SY1'"
sSQL = sSQL & vbCrLf & " union "
sSQL = sSQL & vbCrLf & " SELECT distinct '1'"
sSQL = sSQL & vbCrLf & " FROM " & fn_TbName("gl_xmzl")
sSQL = sSQL & vbCrLf & " where gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & CurrentRowItem.ExpPara("m_PK_Corp") & "' or gsdm='' or gsdm='SY1'"
sSQL = sSQL & vbCrLf & " union "
sSQL = sSQL & vbCrLf & " SELECT distinct '2'"
sSQL = sSQL & vbCrLf & " FROM " & fn_TbName("PubZYXX")
sSQL = sSQL & vbCrLf & " where gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & CurrentRowItem.ExpPara("m_PK_Corp") & "' or gsdm='' or gsdm='SY1'"
sSQL = sSQL & vbCrLf & " union "
sSQL = sSQL & vbCrLf & " SELECT distinct '3'"
sSQL = sSQL & vbCrLf & " FROM " & fn_TbName("PubKszl")
sSQL = sSQL & vbCrLf & " where gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & CurrentRowItem.ExpPara("m_PK_Corp") & "' or gsdm='' or gsdm='SY1'"
sSQL = sSQL & vbCrLf & " union "
sSQL = sSQL & vbCrLf & " SELECT distinct lbdm"
sSQL = sSQL & vbCrLf & " FROM " & fn_TbName("GL_Fzxlb")
sSQL = sSQL & vbCrLf & " where (gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & CurrentRowItem.ExpPara("m_PK_Corp") & "' or gsdm='' or gsdm='SY1')"
' The year filter is added only when GL_Fzxlb has a kjnd column, so sets whose table lacks one
' still load. It and the SFQY test attach to the last union branch only.
If SQLOperator.CheckTable(CurrentRowItem.ItemConn,fn_TbName("GL_Fzxlb"),"kjnd") = True Then
sSQL = sSQL & vbCrLf & " and kjnd ='" & CurrentRowItem.Year & "'"
End If

  
sSQL = sSQL & vbCrLf & " and SFQY =1"

CurrentRowItem.ItemConn.CommandText = sSQL
dt = CurrentRowItem.ItemConn.GetDataTable()
' With no rows, arrList stays the empty list made above, so vProj is empty and iMaxProjectCount is
' 0.
If CheckEmpty(dt) = False Then
arrList = New ArrayList
For i = 0 To dt.Rows.Count - 1
    arrList.Add(dt.Rows(i).Item(0))

Next

End if
CurrentRowItem.ExpPara("vProj") = arrList
' The count passes through a string back to Int32. TransferAccount loops from 0 to this value
' minus 1.
CurrentRowItem.ExpPara("iMaxProjectCount") = CType(CurrentRowItem.ExpPara("vProj").count.ToString(),Int32)

' Only GL_Fzxlb categories are sent here. The fixed types '0' to '3' reach vProj but are not sent
' as categories.
sSQL = " SELECT distinct lbdm" & AppendColName("ProjTypeCode")
sSQL = sSQL & vbCrLf & ",lbmc" & AppendColName("ProjTypeName")
sSQL = sSQL & vbCrLf & " FROM " & fn_TbName("GL_Fzxlb")
sSQL = sSQL & vbCrLf & " where (gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & CurrentRowItem.ExpPara("m_PK_Corp") & "' or gsdm='' or gsdm='SY1')"
If SQLOperator.CheckTable(CurrentRowItem.ItemConn,fn_TbName("GL_Fzxlb"),"kjnd") = True Then
sSQL = sSQL & vbCrLf & " and kjnd ='" & CurrentRowItem.Year & "'"
End If

sSQL = sSQL & vbCrLf & " and SFQY =1"
sSQL = sSQL & vbCrLf & " ORDER BY 1"

Return CurrentTransfer.TranData(sSQL)

End Function
''' <summary>
''' Sends one row per distinct GL_Kmxx account: code, name, kmxz, direction 1 when yefx is 'J' and
''' -1 otherwise, a category count, and one column per vProj code. fzhs is matched against ',code,',
''' so a code counts only when it sits between commas. Example: fzhs ',0,3,' with vProj
''' {'0','1','3'} gives AcctProjCount 2 and the columns '0', NULL, '3'.
''' </summary>
Protected Overrides Function TransferAccount() As Boolean
Dim sSQL As String = ""
Dim i,j As Object

sSQL = "SELECT distinct kmdm" & AppendColName("AcctCode")
sSQL = sSQL & vbCrLf & ",kmmc" & AppendColName("AcctName")
sSQL = sSQL & vbCrLf & ",kmxz" & AppendColName("AcctCate")
sSQL = sSQL & vbCrLf & ",case when yefx= 'J' then 1 else -1 end" & AppendColName("AcctDC")
' The count starts at 0 and adds a CASE term of 1 per category code found in fzhs. With no
' categories, the column is just 0.
sSQL = sSQL & vbCrLf & ",0"

for i = 0 to CurrentRowItem.ExpPara("iMaxProjectCount") - 1
  sSQL = sSQL + vbCrLf + " + case when fzhs like '%," + CurrentRowItem.ExpPara("vProj")(i).tostring.trim +",%' then 1 else 0 end "

Next i
sSQL = sSQL + vbCrLf + "" & AppendColName("AcctProjCount")
 
For j = 0 To CurrentRowItem.ExpPara("iMaxProjectCount") - 1
sSQL = sSQL + vbCrLf +  ",case when fzhs like '%," + CurrentRowItem.ExpPara("vProj")(j).tostring.trim + ",%' then '" + CurrentRowItem.ExpPara("vProj")(j).tostring.trim + "' else NULL end "
' Only j from 1 to 6 receive an AcctProjTypeCode alias. Column j=0 and any column past 6 keep the
' database's default name.
Select case j 
case 1
  sSQL = sSQL + vbCrLf + AppendColName("AcctProjTypeCode1")
case 2
  sSQL = sSQL + vbCrLf + AppendColName("AcctProjTypeCode2")
case 3  
  sSQL = sSQL + vbCrLf + AppendColName("AcctProjTypeCode3")
case 4
  sSQL = sSQL + vbCrLf + AppendColName("AcctProjTypeCode4")
case 5
  sSQL = sSQL + vbCrLf + AppendColName("AcctProjTypeCode5")
case 6 
  sSQL = sSQL + vbCrLf + AppendColName("AcctProjTypeCode6")
End Select
Next j
                            
sSQL = sSQL & vbCrLf & " FROM " & FN_TbName("GL_Kmxx")
' This gsdm filter is the whole WHERE clause and is not parenthesised.
sSQL = sSQL & vbCrLf & " where gsdm ='" & CurrentRowItem.Year & "' or gsdm='" & CurrentRowItem.ExpPara("m_PK_Corp") & "' or gsdm='' or gsdm='SY1' or gsdm='_'"

sSQL = sSQL & vbCrLf & " Order By 1"

Return CurrentTransfer.TranData(sSQL) 
End Function
''' <summary>
''' Computes opening balances at BegPeriod per account and per set of fzdm codes. An inner UNION ALL
''' of four selects joins GL_Kmxx to GL_Yeb by code prefix. It yields amount rows (yeblx 'B') and
''' quantity rows (yeblx 'S'), once as account totals with blank fzdm0 to fzdm10 and once per GL_Yeb
''' row that has any fzdm set. The outer query sums fAmt and fQty per kmdm and fzdm0 to fzdm10.
''' </summary>
Protected Overrides Function TransferBalance() As Boolean
Dim sSQL As String = ""

sSQL = "select kmdm" & AppendColName("AcctCode")
Dim i As int32

' The outer select lists fzdm0 to fzdm10. Only 1 to 6 are aliased ProjCode1 to ProjCode6, and the
' rest keep their own names.
for i = 0 to 10
sSQL = sSQL & vbCrLf & ",fzdm" & CStr(i)
Select Case i
	Case 1
        sSQL = sSQL & vbCrLf & AppendColName("ProjCode1")
	Case 2
        sSQL = sSQL & vbCrLf & AppendColName("ProjCode2")
	Case 3
	    sSQL = sSQL & vbCrLf & AppendColName("ProjCode3")
	Case 4
        sSQL = sSQL & vbCrLf & AppendColName("ProjCode4")
	Case 5
        sSQL = sSQL & vbCrLf & AppendColName("ProjCode5")
	Case 6
        sSQL = sSQL & vbCrLf & AppendColName("ProjCode6")
End Select
Next i

sSQL = sSQL & vbCrLf & ",sum(fAmt)" & AppendColName("BegBal")
sSQL = sSQL & vbCrLf & ",sum(fQty)" & AppendColName("BegQty")
sSQL = sSQL & vbCrLf & " from ("
sSQL = sSQL & vbCrLf & vbCrLf
sSQL = sSQL & vbCrLf & " SELECT k.kmdm"
for i = 0 To 10
sSQL = sSQL + vbCrLf + ",''  fzdm" + CType(i,string)
next
' The opening value is ncj - ncd, plus yj - yd for each month before BegPeriod, then signed by
' yefx. Example: BegPeriod 3 gives ncj - ncd + yj1 - yd1 + yj2 - yd2, while BegPeriod 1 leaves
' only ncj - ncd.
sSQL = sSQL & vbCrLf & ",sum(y.ncj - y.ncd "
for i = 1 To CurrentRowItem.BegPeriod - 1
sSQL = sSQL & vbCrLf & " + y.yj" & CStr(i) & " - y.yd" & CStr(i)
Next
sSQL = sSQL & vbCrLf & " ) * (case when k.yefx='J' then 1 else -1 end) fAmt"
sSQL = sSQL & vbCrLf & ",0 fQty"
sSQL = sSQL & vbCrLf & " from " & fn_TbName("GL_Kmxx k")
sSQL = sSQL & vbCrLf & " left join " & fn_TbName("GL_Yeb y")
' Joining on a kmdm prefix rolls each sub-account's GL_Yeb rows into every parent account, so a
' parent's total includes its children. The WHERE tests on y columns keep only matched rows, so
' this left join acts as an inner join.
sSQL = sSQL & vbCrLf & " on  y.kmdm like rtrim(k.kmdm) || '%' "
sSQL = sSQL & vbCrLf & " where "
sSQL = sSQL & vbCrLf & " y.yeblx = 'B' "
' k.kjnd is filtered only when GL_Kmxx has a kjnd column; the check runs on ItemConn. The same
' check guards every branch below.
If SQLOperator.CheckTable(CurrentRowItem.ItemConn,fn_TbName("GL_Kmxx"),"kjnd") = True Then
sSQL = sSQL & vbCrLf & " and k.kjnd = '" & CurrentRowItem.Year & "'"
End If
sSQL = sSQL & vbCrLf & " and  y.zdydm='' "
sSQL = sSQL & vbCrLf & " and y.kjnd = '" & CurrentRowItem.Year & "'"
sSQL = sSQL & vbCrLf & " and (k.gsdm = '" & CurrentRowItem.Year & "'  or k.gsdm='" & CurrentRowItem.ExpPara("m_PK_Corp") & "' or k.gsdm='' or k.gsdm='SY1' or k.gsdm='_')"
sSQL = sSQL & vbCrLf & " group by k.kmdm,k.yefx"
sSQL = sSQL & vbCrLf & vbCrLf & " Union All" & vbCrLf
sSQL = sSQL & vbCrLf & " SELECT k.kmdm"
for i = 0 to 10
sSQL = sSQL + vbCrLf + ",'' fzdm" + CType(i,string)
next
sSQL = sSQL & vbCrLf & ",0 fAmt"
sSQL = sSQL & vbCrLf & ",sum(y.ncj - y.ncd "
for i = 1 To CurrentRowItem.BegPeriod - 1
sSQL = sSQL & vbCrLf & " + y.yj" & CStr(i) & " - y.yd" & CStr(i)
Next
sSQL = sSQL & vbCrLf & " ) * (case when k.yefx='J' then 1 else -1 end) fQty"
sSQL = sSQL & vbCrLf & " from " & fn_TbName("GL_Kmxx k")
sSQL = sSQL & vbCrLf & " left join " & fn_TbName("GL_Yeb y")
sSQL = sSQL & vbCrLf & " on  y.kmdm like rtrim(k.kmdm) || '%' "
sSQL = sSQL & vbCrLf & " where "
sSQL = sSQL & vbCrLf & " y.yeblx = 'S' and y.zdydm='' "
sSQL = sSQL & vbCrLf & " and y.kjnd='" & CurrentRowItem.Year & "'"
If SQLOperator.CheckTable(CurrentRowItem.ItemConn,fn_TbName("GL_Kmxx"),"kjnd") = True Then
sSQL = sSQL & vbCrLf & " and k.kjnd = '" & CurrentRowItem.Year & "'"
End If
sSQL = sSQL & vbCrLf & " and (k.gsdm = '" & CurrentRowItem.Year & "'  or k.gsdm='" & CurrentRowItem.ExpPara("m_PK_Corp") & "' or k.gsdm='' or k.gsdm='SY1' or k.gsdm='_')"
sSQL = sSQL & vbCrLf & " group by k.kmdm,k.yefx"
sSQL = sSQL & vbCrLf & vbCrLf & " Union All" & vbCrLf
sSQL = sSQL & vbCrLf & " SELECT k.kmdm"
for i = 0 To 10
sSQL = sSQL + vbCrLf + ",fzdm" & CType(i,string)
next
sSQL = sSQL & vbCrLf & ",(y.ncj - y.ncd "
for i = 1 To CurrentRowItem.BegPeriod - 1
sSQL = sSQL & vbCrLf & " + y.yj" & CStr(i) & " - y.yd" & CStr(i)
Next
sSQL = sSQL & vbCrLf & " ) * (case when k.yefx='J' then 1 else -1 end) fAmt"
sSQL = sSQL & vbCrLf & ",0 fQty"
sSQL = sSQL & vbCrLf & " from " & fn_TbName("GL_Kmxx k")
sSQL = sSQL & vbCrLf & " left join " & fn_TbName("GL_Yeb y")
sSQL = sSQL & vbCrLf & " on  y.kmdm like rtrim(k.kmdm) || '%' "
sSQL = sSQL & vbCrLf & " where "
sSQL = sSQL & vbCrLf & " y.yeblx = 'B'"
If SQLOperator.CheckTable(CurrentRowItem.ItemConn,fn_TbName("GL_Kmxx"),"kjnd") = True Then
sSQL = sSQL & vbCrLf & " and k.kjnd = '" & CurrentRowItem.Year & "'"
End If
sSQL = sSQL & vbCrLf & " and  y.kjnd ='" & CurrentRowItem.Year & "'"
sSQL = sSQL & vbCrLf & " and  y.zdydm='' "
sSQL = sSQL & vbCrLf & " and (k.gsdm = '" & CurrentRowItem.Year & "'  or k.gsdm='" & CurrentRowItem.ExpPara("m_PK_Corp") & "' or k.gsdm='' or k.gsdm='SY1' or k.gsdm='_')"
' These two branches keep only GL_Yeb rows where any of y.fzdm0 to y.fzdm10 passes the <> '' test.
' They add per-code balances beside the account totals from the first two branches.
sSQL = sSQL & vbCrLf & " and ("
for i = 0 To 10
' iif puts ' or ' before every test except the first, building one OR chain across fzdm0 to
' fzdm10.
sSQL = sSQL & vbCrLf & iif(i=0," ", " or ")
sSQL = sSQL & vbCrLf & " y.fzdm" + CType(i,string) + " <> ''"
Next
sSQL = sSQL & vbCrLf & " )"
sSQL = sSQL & vbCrLf & vbCrLf & " Union All" & vbCrLf
sSQL = sSQL & vbCrLf & " SELECT k.kmdm"
for i = 0 To 10
sSQL = sSQL + vbCrLf + ",fzdm" & CType(i,string)
next
sSQL = sSQL & vbCrLf & ",0 fAmt"
sSQL = sSQL & vbCrLf & ",(y.ncj - y.ncd "
for i = 1 To CurrentRowItem.BegPeriod - 1
sSQL = sSQL & vbCrLf & " + y.yj" & CStr(i) & " - y.yd" & CStr(i)
Next
sSQL = sSQL & vbCrLf & " ) * (case when k.yefx='J' then 1 else -1 end) fQty"
sSQL = sSQL & vbCrLf & " from " & fn_TbName("GL_Kmxx k")
sSQL = sSQL & vbCrLf & " left join " & fn_TbName("GL_Yeb y")
sSQL = sSQL & vbCrLf & " on  y.kmdm like rtrim(k.kmdm) || '%'"
sSQL = sSQL & vbCrLf & " where "
sSQL = sSQL & vbCrLf & " y.yeblx = 'S' "
If SQLOperator.CheckTable(CurrentRowItem.ItemConn,fn_TbName("GL_Kmxx"),"kjnd") = True Then
sSQL = sSQL & vbCrLf & " and k.kjnd = '" & CurrentRowItem.Year & "'"
End If
sSQL = sSQL & vbCrLf & " and  y.kjnd = '" & CurrentRowItem.Year & "'"
sSQL = sSQL & vbCrLf & " and  y.zdydm='' "
sSQL = sSQL & vbCrLf & " and (k.gsdm = '" & CurrentRowItem.Year & "'  or k.gsdm='" & CurrentRowItem.ExpPara("m_PK_Corp") & "' or k.gsdm='' or k.gsdm='SY1' or k.gsdm='_')"
sSQL = sSQL & vbCrLf & " and ("
for i = 0 To 10
sSQL = sSQL & vbCrLf & iif(i=0," ", " or ")
sSQL = sSQL & vbCrLf & " y.fzdm" + CType(i,string) + " <> ''"
Next
sSQL = sSQL & vbCrLf & " )"
sSQL = sSQL & vbCrLf & vbCrLf & " ) a"

' Grouping on kmdm and all eleven fzdm columns merges the amount row and the quantity row of the
' same key into one row carrying both sums.
sSQL = sSQL & vbCrLf & " group by kmdm"
For i = 0 To 10
sSQL = sSQL & vbCrLf & ",fzdm" & CStr(i)
Next
sSQL = sSQL & vbCrLf & " order by kmdm"
For i = 0 To 10
sSQL = sSQL & vbCrLf & ",fzdm" & CStr(i)
Next

     
Return CurrentTransfer.TranData(sSQL)


End Function
''' <summary>
''' Sends one result per period from BegPeriod to EndPeriod. Each result holds the opening amount
''' and quantity before that period and the period's yj and yd columns as debit and credit. The
''' first call uses TranData's one-argument form, and later calls pass True. The loop returns False
''' at the first failed transfer and True after all succeed.
''' </summary>
Protected Overrides Function TransferBalanceFull() As Boolean
Dim sSQL As String = ""
Dim i As Integer
Dim i1 As Integer

For i = CurrentRowItem.BegPeriod To CurrentRowItem.EndPeriod

sSQL = "select kmdm" & AppendColName("Code")
sSQL = sSQL & vbCrLf & "," & CStr(i) & AppendColName("IntPeriod")
sSQL = sSQL & vbCrLf & ",sum(fAmt)" & AppendColName("BegBal")
sSQL = sSQL & vbCrLf & ",sum(fQty)" & AppendColName("BegQty")
sSQL = sSQL & vbCrLf & ",sum(jf)" & AppendColName("DebitBal")
sSQL = sSQL & vbCrLf & ",sum(df)" & AppendColName("CreditBal")
sSQL = sSQL & vbCrLf & ",sum(jfsl)" & AppendColName("DebitQty")
sSQL = sSQL & vbCrLf & ",sum(dfsl)" & AppendColName("CreditQty")
sSQL = sSQL & vbCrLf & " from ("
sSQL = sSQL & vbCrLf & vbCrLf
sSQL = sSQL & vbCrLf & " SELECT k.kmdm"
sSQL = sSQL & vbCrLf & ",sum(y.ncj - y.ncd "
' For period i, the opening adds months 1 to i-1. Example: i=4 adds yj1 to yj3 and subtracts yd1
' to yd3 on top of ncj - ncd.
For i1 = 1 To i - 1
sSQL = sSQL & vbCrLf & " + y.yj" & CStr(i1) & " - y.yd" & CStr(i1)
Next
sSQL = sSQL & vbCrLf & " ) * (case when k.yefx='J' then 1 else -1 end) fAmt"
sSQL = sSQL & vbCrLf & ",0 fQty"
sSQL = sSQL & vbCrLf & ",sum(y.yj" & CStr(i) & ") as jf"
sSQL = sSQL & vbCrLf & ",sum(y.yd" & CStr(i) & ") as df"
sSQL = sSQL & vbCrLf & ",0 as jfsl"
sSQL = sSQL & vbCrLf & ",0 as dfsl"
' The amount branch uses a comma join with the prefix test in WHERE, and the quantity branch uses
' a prefix left join. Both keep only GL_Yeb rows of the year.
sSQL = sSQL & vbCrLf & " from " & fn_TbName("GL_Yeb","y")
sSQL = sSQL & vbCrLf & " ," & fn_TbName("GL_Kmxx","k")
sSQL = sSQL & vbCrLf & " where y.kjnd = '" & CurrentRowItem.Year & "'"
sSQL = sSQL & vbCrLf & " and y.yeblx = 'B'"
If SQLOperator.CheckTable(CurrentRowItem.ItemConn,fn_TbName("GL_Kmxx"),"kjnd") = True Then
sSQL = sSQL & vbCrLf & " and k.kjnd = '" & CurrentRowItem.Year & "'"
End If
sSQL = sSQL & vbCrLf & " and (k.gsdm = '" & CurrentRowItem.Year & "'  or k.gsdm='" & CurrentRowItem.ExpPara("m_PK_Corp") & "' or k.gsdm='_')"
sSQL = sSQL & vbCrLf & " and y.kmdm like rtrim(k.kmdm) || '%'"
sSQL = sSQL & vbCrLf & " group by k.kmdm,k.yefx"
' The yj/yd columns of month i are summed, so the GROUP BY holds only the account and its
' direction.
sSQL = sSQL & vbCrLf & vbCrLf & " Union All" & vbCrLf
sSQL = sSQL & vbCrLf & " SELECT k.kmdm"
sSQL = sSQL & vbCrLf & ",0 fAmt"
sSQL = sSQL & vbCrLf & ",sum(y.ncj - y.ncd "
For i1 = 1 To i - 1
sSQL = sSQL & vbCrLf & " + y.yj" & CStr(i1) & " - y.yd" & CStr(i1)
Next
sSQL = sSQL & vbCrLf & " ) * (case when k.yefx='J' then 1 else -1 end) fQty"
sSQL = sSQL & vbCrLf & ",0 as jf"
sSQL = sSQL & vbCrLf & ",0 as df"
sSQL = sSQL & vbCrLf & ",sum(y.yj" & CStr(i) & ") as jfsl"
sSQL = sSQL & vbCrLf & ",sum(y.yd" & CStr(i) & ") as dfsl"

sSQL = sSQL & vbCrLf & " from " & fn_TbName("GL_Kmxx","k")
sSQL = sSQL & vbCrLf & " left join " & fn_TbName("GL_Yeb","y")
sSQL = sSQL & vbCrLf & " on  y.kmdm like rtrim(k.kmdm) || '%'"
sSQL = sSQL & vbCrLf & " where y.kjnd = '" & CurrentRowItem.Year & "'"
sSQL = sSQL & vbCrLf & " and y.yeblx = 'S'"
If SQLOperator.CheckTable(CurrentRowItem.ItemConn,fn_TbName("GL_Kmxx"),"kjnd") = True Then
sSQL = sSQL & vbCrLf & " and k.kjnd = '" & CurrentRowItem.Year & "'"
End If
sSQL = sSQL & vbCrLf & " and (k.gsdm = '" & CurrentRowItem.Year & "'  or k.gsdm='" & CurrentRowItem.ExpPara("m_PK_Corp") & "' or k.gsdm='_')"
sSQL = sSQL & vbCrLf & " group by k.kmdm,k.yefx"
sSQL = sSQL & vbCrLf & ") a"
' The outer group merges each account's amount row and quantity row. IntPeriod is the constant i
' for the whole result.
sSQL = sSQL & vbCrLf & " group by kmdm "
sSQL = sSQL & vbCrLf & " order by 1,2"

If i = CurrentRowItem.BegPeriod Then
  If Not CurrentTransfer.TranData(sSQL) Then Return False
Else
  If Not CurrentTransfer.TranData(sSQL, True) Then Return False
End If

Next

Return True

End Function
''' <summary>
''' Turns an 8-character text column into SQL that inserts dashes after characters 4 and 6. Example:
''' '12345678' becomes '1234-56-78'.
''' </summary>
Private Function fn_ToDate(ByVal sField As String) As String
Return "substr(" & sField & ",1,4) || '-' || substr(" & sField & ",5,2) || '-' || substr(" & sField & ",7,2)"
End Function
''' <summary>
''' Joins GL_Pzml headers to GL_Pznr lines on gsdm, kjqj, pzly and pzh, within the periods BegPeriod
''' to EndPeriod of Year. It drops lines whose je and sl are both 0 and headers whose zt is 0. Rows
''' are ordered by pzrq, pzh and flh.
''' </summary>
Protected Overrides Function TransferVoucher() As Boolean
Dim sSQL As String = ""

sSQL = "SELECT NULL" & AppendColName("Flag")
sSQL = sSQL & vbCrLf & "," & fn_ToDate("m.pzrq") & AppendColName("MakeDate")
' Characters 5 and 6 of kjqj give the period. pzh splits into its first four characters, the
' group, and the remainder, the number. Example: 'AB  0012' gives 'AB' and '0012'.
sSQL = sSQL & vbCrLf & ",substr(m.kjqj,5,2)" & AppendColName("IntPeriod")
sSQL = sSQL & vbCrLf & ",trim(substr(m.pzh,1,4))" & AppendColName("VchGroup")
sSQL = sSQL & vbCrLf & ",trim(substr(m.pzh,5))" & AppendColName("GroupNum")
sSQL = sSQL & vbCrLf & ",m.fjzs" & AppendColName("AttachmentCount")
sSQL = sSQL & vbCrLf & ",b.kmdm" & AppendColName("AcctCode")
' bmdm, zydm, wldm and fzdm4 to fzdm10 are sent without aliases. Only xmdm is named ProjCode1.
sSQL = sSQL & vbCrLf & ",b.bmdm"
sSQL = sSQL & vbCrLf & ",b.xmdm" & AppendColName("ProjCode1")
sSQL = sSQL & vbCrLf & ",b.zydm"
sSQL = sSQL & vbCrLf & ",b.wldm"
sSQL = sSQL & vbCrLf & ",b.fzdm4"
sSQL = sSQL & vbCrLf & ",b.fzdm5"
sSQL = sSQL & vbCrLf & ",b.fzdm6"
sSQL = sSQL & vbCrLf & ",b.fzdm7"
sSQL = sSQL & vbCrLf & ",b.fzdm8"
sSQL = sSQL & vbCrLf & ",b.fzdm9"
sSQL = sSQL & vbCrLf & ",b.fzdm10"
sSQL = sSQL & vbCrLf & ",b.zy" & AppendColName("Summary")
' jdbz picks the side. One marker routes je and sl to the debit columns and the other to the
' credit columns. Any other value gives 0 on both sides.
sSQL = sSQL & vbCrLf & ",case when b.jdbz='借' then b.je else 0 end" & AppendColName("DebitBal")
sSQL = sSQL & vbCrLf & ",case when b.jdbz='贷' then b.je else 0 end" & AppendColName("CreditBal")
sSQL = sSQL & vbCrLf & ",case when b.jdbz='借' then b.sl else 0 end" & AppendColName("DebitQty")
sSQL = sSQL & vbCrLf & ",case when b.jdbz='贷' then b.sl else 0 end" & AppendColName("CreditQty")
sSQL = sSQL & vbCrLf & ",m.sr" & AppendColName("MakeUser")
sSQL = sSQL & vbCrLf & " From " & fn_TbName("GL_Pzml m")
sSQL = sSQL & vbCrLf & "," & fn_TbName("GL_Pznr b")
sSQL = sSQL & vbCrLf & " where m.gsdm=b.gsdm and m.kjqj=b.kjqj AND m.pzly=b.pzly AND m.pzh=b.pzh "

sSQL = sSQL & vbCrLf & " and (m.gsdm='' or m.gsdm='SY1' or m.gsdm='_' or m.gsdm='" & CurrentRowItem.ExpPara("m_PK_Corp") & "')"
' Format pads the year to four digits and the period to two, so periods 1 and 12 become '01' and
' '12'. That padding makes the text BETWEEN on kjqj order them correctly.
sSQL = sSQL & vbCrLf & " and (m.kjqj between '" & Format(CurrentRowItem.Year,"0000") & Format(CurrentRowItem.BegPeriod,"00") & "' and '" & Format(CurrentRowItem.Year,"0000") & Format(CurrentRowItem.EndPeriod,"00") & "') "
sSQL = sSQL & vbCrLf & " and (b.je <> 0 or b.sl <> 0)"
sSQL = sSQL & vbCrLf & " and m.zt <> 0 "
sSQL = sSQL & vbCrLf & " order by m.pzrq,m.pzh,b.flh"

Return CurrentTransfer.TranData(sSQL)


End Function
Protected Overrides Function TransferICCate() As Boolean
Dim sSQL As String = ""

Return CurrentTransfer.TranData(sSQL)


End Function
Protected Overrides Function TransferICType() As Boolean
Dim sSQL As String = ""

sSQL = ""


Return CurrentTransfer.TranData(sSQL)


End Function
Protected Overrides Function TransferICItem() As Boolean
Dim sSQL As String = ""

Return CurrentTransfer.TranData(sSQL)


End Function
Protected Overrides Function TransferICStock() As Boolean
Dim sSQL As String = ""

Return CurrentTransfer.TranData(sSQL)


End Function
Protected Overrides Function TransferICBussType() As Boolean
Dim sSQL As String = ""

Return CurrentTransfer.TranData(sSQL)


End Function
Protected Overrides Function TransferICBal() As Boolean
Dim sSQL As String = ""

Return CurrentTransfer.TranData(sSQL)


End Function
Protected Overrides Function TransferICList() As Boolean
Dim sSQL As String = ""

Return CurrentTransfer.TranData(sSQL)


End Function
Protected Overrides Function TransferIC_Buy() As Boolean
Dim sSQL As String = ""

Return CurrentTransfer.TranData(sSQL)

End Function

Protected Overrides Function TransferIC_Sale() As Boolean
Dim sSQL As String = ""


Return CurrentTransfer.TranData(sSQL)


End Function
Protected Overrides Function TransferWage() As Boolean
Dim sSQL As String = ""

Return CurrentTransfer.TranData(sSQL)

End Function
''' <summary>
''' Sends the FA_Gdlb categories with a hierarchy derived from code prefixes, as TransferProject
''' does. The parent is the largest other lbdm that prefixes this one. The level counts prefixing
''' codes, itself included. The detail flag is 1 when no other code starts with this one. Each
''' subquery repeats the outer gsdm filter, so the hierarchy uses the same rows.
''' </summary>
Protected Overrides Function TransferFA_Cate() As Boolean
Dim sSQL As String = ""

sSQL = "select lbdm" & AppendColName("FACode")
sSQL = sSQL & vbCrLf & ",lbmc" & AppendColName("FAName")
sSQL = sSQL & vbCrLf & ",(select max(lbdm) "
sSQL = sSQL & vbCrLf & " from " & fn_TbName("FA_Gdlb")
sSQL = sSQL & vbCrLf & " where (gsdm='' or gsdm='SY1' or gsdm='_' or gsdm='" & CurrentRowItem.ExpPara("m_PK_Corp") & "')"
sSQL = sSQL & vbCrLf & " and o.lbdm like lbdm||'%'"
sSQL = sSQL & vbCrLf & " and lbdm <>o.lbdm)" & AppendColName("FAParent")
sSQL = sSQL & vbCrLf & ",(select count(*) "
sSQL = sSQL & vbCrLf & " from " & fn_TbName("FA_Gdlb")
sSQL = sSQL & vbCrLf & " where (gsdm='' or gsdm='SY1' or gsdm='_' or gsdm='" & CurrentRowItem.ExpPara("m_PK_Corp") & "')"
sSQL = sSQL & vbCrLf & " and o.lbdm like lbdm||'%')" & AppendColName("FALevel")
sSQL = sSQL & vbCrLf & ",(select case when count(*) >1 then 0 else 1 end "
sSQL = sSQL & vbCrLf & " from " & fn_TbName("FA_Gdlb")
sSQL = sSQL & vbCrLf & " where (gsdm='' or gsdm='SY1' or gsdm='_' or gsdm='" & CurrentRowItem.ExpPara("m_PK_Corp") & "')"
sSQL = sSQL & vbCrLf & " and lbdm like o.lbdm||'%')" & AppendColName("FAIsDetail")
sSQL = sSQL & vbCrLf & " from " & fn_TbName("FA_Gdlb o")
sSQL = sSQL & vbCrLf & " where (gsdm='' or gsdm='SY1' or gsdm='_' or gsdm='" & CurrentRowItem.ExpPara("m_PK_Corp") & "')"
sSQL = sSQL & vbCrLf & " order by 1"

Return CurrentTransfer.TranData(sSQL)

End Function
''' <summary>
''' Joins FA_kp cards to FA_Zjff on method code and gsdm to send the method name with each card.
''' yjnx is multiplied by 12 before it goes out as FAYear, and FAUnit is always blank.
''' </summary>
Protected Overrides Function TransferFA_Card() As Boolean
Dim sSQL As String = ""


sSQL = "select c.lbdm" & AppendColName("FACate")
sSQL = sSQL & vbCrLf & ",c.kpbh" & AppendColName("FACardNO")
sSQL = sSQL & vbCrLf & ",c.gddm" & AppendColName("FACode")
sSQL = sSQL & vbCrLf & ",c.gdmc" & AppendColName("FAName")
sSQL = sSQL & vbCrLf & ",c.gdgg" & AppendColName("FAModel")
sSQL = sSQL & vbCrLf & ",''" & AppendColName("FAUnit")
sSQL = sSQL & vbCrLf & ",c.gdsl" & AppendColName("FAQty")
sSQL = sSQL & vbCrLf & "," & fn_ToDate("c.ksrq") & AppendColName("FADate")
sSQL = sSQL & vbCrLf & ",z.zjffmc " & AppendColName("FADeprMethod")
sSQL = sSQL & vbCrLf & ",c.yjnx*12" & AppendColName("FAYear")
sSQL = sSQL & vbCrLf & ",c.yz" & AppendColName("FAOrgValue")
sSQL = sSQL & vbCrLf & ",c.ljzj" & AppendColName("FASumDepr")
sSQL = sSQL & vbCrLf & ",c.jczl" & AppendColName("FARate")
sSQL = sSQL & vbCrLf & " from " & fn_TbName("FA_kp c")
sSQL = sSQL & vbCrLf & "," & fn_TbName("FA_Zjff z")
sSQL = sSQL & vbCrLf & " where c.zjff=z.zjffdm and c.gsdm=z.gsdm"
' The join makes c.gsdm equal z.gsdm, so testing either alias selects the same rows.
sSQL = sSQL & vbCrLf & " and (c.gsdm='' or c.gsdm='SY1' or z.gsdm='_' or z.gsdm='" & CurrentRowItem.ExpPara("m_PK_Corp") & "')"
sSQL = sSQL & vbCrLf & " order by 1,2"

Return CurrentTransfer.TranData(sSQL)

End Function

''' <summary>
''' Builds one UNION ALL branch per period from BegPeriod to EndPeriod, with the end capped at 12,
''' so the ZJL and ZJ column suffixes run from 01 to at most 12. Each branch sends the period's jsrq
''' from PubKjqj, the card number, yz, and that month's rate and amount. Cards whose amount for that
''' month is 0 are skipped. Rows are ordered by period, then card number.
''' </summary>
Protected Overrides Function TransferFA_Depreciation() As Boolean
Dim strSQL As String = ""
Dim iEndPeriod As Integer
strSQL = ""

If CurrentRowItem.EndPeriod > 12 Then
    iEndPeriod = 12
Else
    iEndPeriod = CurrentRowItem.EndPeriod
End If

For j As Integer = CurrentRowItem.BegPeriod To iEndPeriod
    ' union all goes only between branches, so the first branch starts the query. Example: periods
    ' 2 to 4 give three branches joined by two union all.
    If strSQL <> "" Then
        strSQL = strSQL & vbCrLf & vbCrLf & " union all"
    End If
    strSQL = strSQL & vbCrLf & " select " & j & AppendColName("FAPeriod")
    strSQL = strSQL & vbCrLf & ",(select "
    ' This scalar subquery takes jsrq of period j in Year from PubKjqj and formats it through
    ' fn_ToDate.
    strSQL = strSQL & vbCrLf & " " & fn_ToDate("jsrq")
    strSQL = strSQL & vbCrLf & " from " & fn_TbName("PubKjqj")
    strSQL = strSQL & vbCrLf & " where kjnd ='" & CurrentRowItem.Year & "'"
    strSQL = strSQL & vbCrLf & " and kjqjxh =" & j
    strSQL = strSQL & vbCrLf & ")" & AppendColName("FADate")
    strSQL = strSQL & vbCrLf & ",k.kpbh" & AppendColName("FACardNo")
    strSQL = strSQL & vbCrLf & ",k.yz" & AppendColName("FABegOrgValue")
    ' Format(j, "00") builds the column names; j=3 gives ZJL03 and ZJ03.
    strSQL = strSQL & vbCrLf & ",z.ZJL" & Format(j, "00") & AppendColName("FACurRate")
    strSQL = strSQL & vbCrLf & ",z.ZJ" & Format(j, "00") & AppendColName("FACurDepr")
    strSQL = strSQL & vbCrLf & ",''" & AppendColName("FAGroup")
    strSQL = strSQL & vbCrLf & ",''" & AppendColName("FAGroupNum")
    strSQL = strSQL & vbCrLf & " from " & fn_TbName("FA_Zjfp z")
    strSQL = strSQL & vbCrLf & "," & fn_TbName("FA_kp k")
    strSQL = strSQL & vbCrLf & " where z.gsdm=k.gsdm and z.gddm=k.gddm"
    strSQL = strSQL & vbCrLf & " and (z.gsdm='' or z.gsdm='SY1' or z.gsdm='_' or z.gsdm='" & CurrentRowItem.ExpPara("m_PK_Corp") & "')"
    strSQL = strSQL & vbCrLf & " and z.kjnd='" & CurrentRowItem.Year & "'"
    strSQL = strSQL & vbCrLf & " and z.zj" & Format(j, "00") & " <> 0 "
Next
strSQL = strSQL & vbCrLf & vbCrLf & " order by 1,3"
 
Return CurrentTransfer.TranData(strSQL)
End Function
End Class
