' Reads a dBase ledger index and wage file names into the LibFinCollect collection flow. Initial
' sets the database type and search filters. AutoGet points the connection at the index file under
' the folder that was found. GetAccounts builds one FinRowItem per ledger and stores each ledger
' folder in ExpPara("path"). GetYears and GetPeriods then scan that folder for gz*.dbf names, so
' GetAccounts must run first. Of the transfer methods, only TransferDefine sends built data; the
' rest send an empty string, and TransferPeriod sends nothing.
Imports System.IO
Imports System.Collections.Generic
Imports Core
Imports Core.Common
Imports System.Data
Imports Core.DataProvider
Imports Extend
Imports Std
Imports Std.StdEnum


Public Class AY3xGZDBF
    Inherits LibFinCollect

    Protected Overrides Sub Initial()
        ' Marks the source as dBase files, so connections made from MainConn open .dbf tables.
        CurrentMainConfig.DataBaseType = DbCate.Dbase
        ' Filters are added in order: this one matches the index file a_dwdm.DBF, the next has an
        ' empty pattern and, by its caption, asks for the data folder.
        CurrentMainConfig.ConnectParamter.SearchFilters.Add(New SearchFilter("安易帐套文件 (a_dwdm.DBF)", "a_dwdm.DBF", False))
        CurrentMainConfig.ConnectParamter.SearchFilters.Add(New SearchFilter("请选择安易财务软件数据文件存放路径", "", True))

    End Sub

   
    Protected Overrides Function AutoGet() As Boolean

        Dim rtn As Boolean = False
        Dim sFile As String = CurrentSearchResult.Parameter
        ' For a found folder D:\Data the index is looked for at D:\Data\ZWsys\a_dwdm.dbf. DataBase
        ' is set only if that file exists, and the method returns True either way.
        If Not CheckEmpty(sFile) Then
            sFile += "\ZWsys\a_dwdm.dbf"
            If IO.File.Exists(sFile) Then CurrentMainConfig.ConnectParamter.DataBase = sFile
        End If
        rtn = True
        Return rtn
    End Function
 
 
    Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of Std.SearchParameter)

        ' Returns Nothing, so this collector offers no install-based search results.
        Return Nothing
    End Function

    Protected Overrides Function GetAccounts() As System.Collections.Generic.List(Of Std.FinRowItem)
        Dim OBJS As List(Of FinRowItem) = Nothing
        OBJS = Nothing
        Dim accs As New List(Of FinRowItem)
        Dim acc As FinRowItem
        Dim conn As DataProvider
        Dim Dt As DataTable = Nothing
        Dim i As Integer
        ' With no DataBase set, or no rows loaded below, the function exits and returns Nothing
        ' rather than an empty list.
        If CheckEmpty(CurrentMainConfig.ConnectParamter.DataBase) Then Exit Function
        ' LoadFile reads the ledger index table; any other mode treats DataBase as a single data
        ' file.
        If AccountLoadCate = StdEnum.LoadCate.LoadFile Then
            Dt = OnLoadAcctFile(CurrentMainConfig.ConnectParamter.DataBase)
        Else
            Dt = OnLoadDataFile(CurrentMainConfig.ConnectParamter.DataBase)
        End If

        If CheckEmpty(Dt) Then Exit Function
        ' Columns are read by position, so both loaders must keep the order code, name, company
        ' name, path.
        For i = 0 To Dt.Rows.Count - 1
            acc = New FinRowItem
            acc.Code = Dt.Rows(i)(0)
            acc.Name = Dt.Rows(i)(1)
            acc.CompanyName = Dt.Rows(i)(2)
            ' Each ledger gets its own provider, copied from MainConn but aimed at the directory
            ' part of its column 3 path.
            conn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.OnlyPath, Path.GetDirectoryName(Dt.Rows(i)(3).ToString.Trim))
            acc.ItemConn = conn
            ' The full trimmed path is kept so GetYears and GetPeriods can find the ledger's gz
            ' files.
            acc.ExpPara.Add("path", Dt.Rows(i)(3).ToString.Trim)
            accs.Add(acc)
        Next

        OBJS = accs
        Return OBJS
    End Function


    Public Function OnLoadAcctFile(ByVal sFile As String) As DataTable

        ' On any error the message is shown and the function returns Nothing, which GetAccounts
        ' treats as empty.
        On Error GoTo err_

        ' MainConn is repointed at the index file's folder so the query's table g_dwdm resolves
        ' there.
        CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(CurrentMainConfig.MainConn, ConnectService.UpdateCate.OnlyPath, Path.GetDirectoryName(sFile))

        Dim SqlStr As String = "SELECT DWDM"
        SqlStr += ",DWDM+'|'+DWMC"
        SqlStr += ",DWMC"
        ' Takes the folder two levels above the index file, so D:\Data\ZWsys\a_dwdm.dbf gives
        ' D:\Data\ plus DWLJ. Doubled quotes keep a path containing an apostrophe from breaking
        ' the SQL literal.
        SqlStr += ",'" & Replace(Path.GetDirectoryName(Path.GetDirectoryName(sFile)), "'", "''") & "\' + DWLJ"
        SqlStr += ",DWRQ"
        SqlStr += " FROM g_dwdm "
        ' Ledgers with an empty DWRQ are left out.
        SqlStr += " WHERE DWRQ<>''"
        SqlStr += " ORDER BY DWDM"
        CurrentMainConfig.MainConn.CommandText = SqlStr
        ' Returning here skips the err_ handler on success.
        Return CurrentMainConfig.MainConn.GetDataTable

err_:

        Common.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Function OnLoadDataFile(ByVal sFile As String) As DataTable

        Dim dwDt As DataTable = Nothing
        Dim dt As New DataTable
        dt.Columns.Add("Fcode")
        dt.Columns.Add("Fname")
        dt.Columns.Add("FDWMC")
        dt.Columns.Add("FPath")
        dt.Columns.Add("FDWRQ")
        Dim ro As DataRow
        ro = dt.NewRow
        ' The format string has no placeholder, so the code is always "000".
        ro("Fcode") = String.Format("000", 1)
        ro("Fname") = FileOperator.GetFileNameWOExt(sFile)
        ro("FDWMC") = FileOperator.GetFileNameWOExt(sFile)
        ro("FPath") = sFile
        ' GetAccounts never reads this fifth column; it only keeps the column count matching the
        ' index query.
        ro("FDWRQ") = "1900 1"
        dt.Rows.Add(ro)
        dwDt = dt
        Return dwDt

    End Function

    Protected Overrides Function GetCompanyName() As String

        ' Returns an empty string, so no company name is supplied at this level.
        Return ""
    End Function


    Protected Overrides Function GetYears() As System.Collections.Generic.List(Of Integer)
        Dim OBJS As List(Of Integer) = Nothing

        Dim IYears As New List(Of Integer)
        Dim str, SPath As String
        Dim i As Integer
        SPath = CurrentRowItem.ExpPara("path")
        ' Requires CurrentRowItem to come from GetAccounts, since ExpPara("path") is set only
        ' there.
        str = Dir(SPath & "\gz*.dbf")
        Do While str <> ""
            ' Wage files are named gz plus a four-digit year plus a period, so "gz200403.dbf"
            ' gives year 2004. Val returns 0 for non-digits, and such files are skipped. Contains
            ' keeps each year once.
            i = Val(Mid(str, 3, 4))
            If i > 0 And Not IYears.Contains(i) Then IYears.Add(i)
            str = Dir()
        Loop
        ' Returns Nothing, not an empty list, when no gz file gives a year.
        If IYears.Count > 0 Then OBJS = IYears

        Return OBJS
    End Function

    Protected Overrides Function GetPeriods() As System.Collections.Generic.List(Of Integer)


        Dim OBJS As List(Of Integer) = Nothing

        Dim IP As New List(Of Integer)
        Dim str As String
        Dim i As Integer

        ' With BegYear 2004 the pattern is gz2004*.dbf, so only that year's files are scanned.
        str = Dir(CurrentRowItem.ExpPara("path") & "\gz" & CurrentRowItem.BegYear & "*.dbf")
        Do While str <> ""
            ' Characters 7 and 8 hold the period, so gz200403.dbf gives 3 and a non-numeric period
            ' is skipped.
            i = Val(Mid(str, 7, 2))
            If i > 0 And Not IP.Contains(i) Then IP.Add(i)
            str = Dir()
        Loop
        If IP.Count > 0 Then OBJS = IP

        Return OBJS
    End Function


    Protected Overrides Function TransferDefine() As Boolean

        ' The only transfer that sends built content, taken from GetDefineData.
        Return CurrentTransfer.TranData(GetDefineData)

    End Function

    Protected Overrides Function TransferPeriod() As Boolean
 
        ' Returns False without calling TranData, unlike every other transfer here.
        Return False

    End Function

    Protected Overrides Function TransferProject() As Boolean
        ' Sends an empty string, and the result is whatever TranData returns for it; the transfers
        ' below follow the same pattern.
        Dim sData As String = ""
        Return CurrentTransfer.TranData(sData)

    End Function

    Protected Overrides Function TransferProjectType() As Boolean
        Dim sData As String = ""
        Return CurrentTransfer.TranData(sData)
    End Function

    Protected Overrides Function TransferAccount() As Boolean
        Dim sData As String = ""
        Return CurrentTransfer.TranData(sData)

    End Function

    Protected Overrides Function TransferBalance() As Boolean

        Dim sData As String = ""

        Return CurrentTransfer.TranData(sData)
    End Function

    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim sData As String = ""
        Return CurrentTransfer.TranData(sData)
    End Function

    Protected Overrides Function TransferVoucher() As Boolean
        Dim sData As String = ""

        Return CurrentTransfer.TranData(sData)

    End Function

    Protected Overrides Function TransferICCate() As Boolean
        Dim sData As String = ""

        Return CurrentTransfer.TranData(sData)
    End Function

    Protected Overrides Function TransferICType() As Boolean
        Dim sData As String = ""
        sData = ""
        Return CurrentTransfer.TranData(sData)
    End Function
    Protected Overrides Function TransferICItem() As Boolean

        Dim sData As String = ""

        Return CurrentTransfer.TranData(sData)


    End Function
    Protected Overrides Function TransferICStock() As Boolean
        Dim sData As String = ""

        Return CurrentTransfer.TranData(sData)

    End Function

    Protected Overrides Function TransferICBussType() As Boolean
        Dim sData As String = ""
        Return CurrentTransfer.TranData(sData)

    End Function

    Protected Overrides Function TransferICBal() As Boolean
        Dim sData As String = ""
        Return CurrentTransfer.TranData(sData)

    End Function

    Protected Overrides Function TransferICList() As Boolean
        Dim sData As String = ""
 

        Return CurrentTransfer.TranData(sData)

    End Function

    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim sData As String = ""

 

        Return CurrentTransfer.TranData(sData)

    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean

        Dim sData As String = ""
        
        Return CurrentTransfer.TranData(sData)

    End Function

    ''' <summary>
    ''' The gz files found by GetYears and GetPeriods are not read here; only an empty string is
    ''' sent.
    ''' </summary>
    Protected Overrides Function TransferWage() As Boolean
        Dim sData As String = ""
        Return CurrentTransfer.TranData(sData)
   
    End Function


    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim sData As String = ""

        Return CurrentTransfer.TranData(sData)

    End Function

    Protected Overrides Function TransferFA_Card() As Boolean
        Dim sData As String = ""

        Return CurrentTransfer.TranData(sData)
  
    End Function

    ''' <summary>
    ''' Like the other fixed-asset transfers, this sends an empty string.
    ''' </summary>
    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim sData As String = ""
        Return CurrentTransfer.TranData(sData)

    End Function
End Class
