' Exposes an accounting data export service and the XML shapes it returns: a chart of accounts
' (account, accountrow, FZHS, baseinforow) and account balances (balance, balancerow). Each public
' service call takes an XML parameter string, and CheckParameter stores it in mParameter.
' getRowItemList then loads the account-set list into mRowItemList through DataResolve, and a set
' is chosen from it. InvokeData registers which tables to transfer on the shared TransferObjects
' list and runs DataResolve.TranData; GetData then reads the result through DataRead and
' serializes it. The shared fields must be filled in that order, because the later steps read
' mParameter and mRowItemList without reloading them. Failures are returned as result XML carrying
' a message rather than thrown to the caller.
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Linq
Imports System.Runtime.InteropServices
Imports Core
Imports Core.Enums
Imports Std

Imports System.Security.Cryptography
Imports System.Collections.Generic

''' <summary>
''' One account in the chart of accounts, serialized as a Row element inside the account list; its
''' flag and unit fields are kept as strings exactly as read.
''' </summary>
Public Class accountrow
    Private mFAcctID As String
    Private mFAcctName As String
    Private mFAcctLevel As Integer
    Private mFAcctType As String
    Private mFBalDC As String
    Private mFIsQtyCal As String
    Private mFQtyCalUnit As String
    Private mFIsAdjustRate As String
    Private mFCurUnit As String
    ''' <summary>
    ''' Sub-items of the account; null unless a reader assigns a list.
    ''' </summary>
    Private mFZHS As List(Of FZHS)

    Public Property FAcctID() As String
        Get
            Return mFAcctID
        End Get
        Set(ByVal value As String)
            mFAcctID = value
        End Set
    End Property

    Public Property FAcctName() As String
        Get
            Return mFAcctName
        End Get
        Set(ByVal value As String)
            mFAcctName = value
        End Set
    End Property

    Public Property FAcctLevel() As Integer
        Get
            Return mFAcctLevel
        End Get
        Set(ByVal value As Integer)
            mFAcctLevel = value
        End Set
    End Property

    Public Property FAcctType() As String
        Get
            Return mFAcctType
        End Get
        Set(ByVal value As String)
            mFAcctType = value
        End Set
    End Property

    Public Property FBalDC() As String
        Get
            Return mFBalDC
        End Get
        Set(ByVal value As String)
            mFBalDC = value
        End Set
    End Property

    Public Property FIsQtyCal() As String
        Get
            Return mFIsQtyCal
        End Get
        Set(ByVal value As String)
            mFIsQtyCal = value
        End Set
    End Property

    Public Property FQtyCalUnit() As String
        Get
            Return mFQtyCalUnit
        End Get
        Set(ByVal value As String)
            mFQtyCalUnit = value
        End Set
    End Property

    Public Property FIsAdjustRate() As String
        Get
            Return mFIsAdjustRate
        End Get
        Set(ByVal value As String)
            mFIsAdjustRate = value
        End Set
    End Property

    Public Property FCurUnit() As String
        Get
            Return mFCurUnit
        End Get
        Set(ByVal value As String)
            mFCurUnit = value
        End Set
    End Property

    ''' <summary>
    ''' Maps the list to an FZHS element holding one Row element per entry, rather than repeating
    ''' FZHS elements directly.
    ''' </summary>
    <XmlArray("FZHS"), XmlArrayItem("Row")>
    Public Property FZHS() As List(Of FZHS)
        Get
            Return mFZHS
        End Get
        Set(ByVal value As List(Of FZHS))
            mFZHS = value
        End Set
    End Property
End Class
''' <summary>
''' Id/name pair emitted as a Row under an account's FZHS element.
''' </summary>
Public Class FZHS
    Private mFZHSID As String
    Private mFZHSName As String
    Public Property FZHSID() As String
        Get
            Return mFZHSID
        End Get
        Set(ByVal value As String)
            mFZHSID = value
        End Set
    End Property

    Public Property FZHSName() As String
        Get
            Return mFZHSName
        End Get
        Set(ByVal value As String)
            mFZHSName = value
        End Set
    End Property
End Class

''' <summary>
''' Carries the account ID rule string, emitted once as the baseinfo element of the
''' chart-of-accounts result.
''' </summary>
Public Class baseinforow
    Private mFAcctIDRule As String

    Public Property FAcctIDRule() As String
        Get
            Return mFAcctIDRule
        End Get
        Set(ByVal value As String)
            mFAcctIDRule = value
        End Set
    End Property
End Class

''' <summary>
''' Root of the getAcct payload:
''' &lt;item&gt;&lt;baseinfo/&gt;&lt;account&gt;&lt;Row/&gt;...&lt;/account&gt;&lt;/item&gt;.
''' </summary>
<Global.System.Xml.Serialization.XmlRootAttribute("item")>
Public Class account
    <XmlElement("baseinfo")>
    Public baseinfo As baseinforow

    <XmlArray("account"), XmlArrayItem("Row")> _
    Public Row As List(Of accountrow)
End Class

''' <summary>
''' One balance line keyed by year, period and account code; the amounts are Doubles, so they
''' default to 0 when a reader leaves them unset.
''' </summary>
Public Class balancerow
    Private mFYear As Integer
    Private mFPeriod As String
    Private mFAcctCode As String
    Private mFAcctName As String
    Private mFQCYE As Double
    Private mFNCYE As Double
    Private mFBQJF As Double
    Private mFBQDF As Double
    Private mFBNJF As Double
    Private mFBNDF As Double
    Private mFBNSJFS As Double
    Private mFBQSJFS As Double
    Private mFQMYE As Double
    Private mFNCJF As Double
    Private mFNCDF As Double
    Private mFQMJF As Double
    Private mFQMDF As Double

    Public Property FYear() As Integer
        Get
            Return mFYear
        End Get
        Set(ByVal value As Integer)
            mFYear = value
        End Set
    End Property

    Public Property FPeriod() As String
        Get
            Return mFPeriod
        End Get
        Set(ByVal value As String)
            mFPeriod = value
        End Set
    End Property

    Public Property FAcctCode() As String
        Get
            Return mFAcctCode
        End Get
        Set(ByVal value As String)
            mFAcctCode = value
        End Set
    End Property

    Public Property FAcctName() As String
        Get
            Return mFAcctName
        End Get
        Set(ByVal value As String)
            mFAcctName = value
        End Set
    End Property

    Public Property FQCYE() As Double
        Get
            Return mFQCYE
        End Get
        Set(ByVal value As Double)
            mFQCYE = value
        End Set
    End Property

    Public Property FNCYE() As Double
        Get
            Return mFNCYE
        End Get
        Set(ByVal value As Double)
            mFNCYE = value
        End Set
    End Property

    Public Property FBQJF() As Double
        Get
            Return mFBQJF
        End Get
        Set(ByVal value As Double)
            mFBQJF = value
        End Set
    End Property

    Public Property FBQDF() As Double
        Get
            Return mFBQDF
        End Get
        Set(ByVal value As Double)
            mFBQDF = value
        End Set
    End Property

    Public Property FBNJF() As Double
        Get
            Return mFBNJF
        End Get
        Set(ByVal value As Double)
            mFBNJF = value
        End Set
    End Property

    Public Property FBNDF() As Double
        Get
            Return mFBNDF
        End Get
        Set(ByVal value As Double)
            mFBNDF = value
        End Set
    End Property

    Public Property FBNSJFS() As Double
        Get
            Return mFBNSJFS
        End Get
        Set(ByVal value As Double)
            mFBNSJFS = value
        End Set
    End Property

    Public Property FBQSJFS() As Double
        Get
            Return mFBQSJFS
        End Get
        Set(ByVal value As Double)
            mFBQSJFS = value
        End Set
    End Property

    Public Property FQMYE() As Double
        Get
            Return mFQMYE
        End Get
        Set(ByVal value As Double)
            mFQMYE = value
        End Set
    End Property

    Public Property FNCJF() As Double
        Get
            Return mFNCJF
        End Get
        Set(ByVal value As Double)
            mFNCJF = value
        End Set
    End Property

    Public Property FNCDF() As Double
        Get
            Return mFNCDF
        End Get
        Set(ByVal value As Double)
            mFNCDF = value
        End Set
    End Property

    Public Property FQMJF() As Double
        Get
            Return mFQMJF
        End Get
        Set(ByVal value As Double)
            mFQMJF = value
        End Set
    End Property

    Public Property FQMDF() As Double
        Get
            Return mFQMDF
        End Get
        Set(ByVal value As Double)
            mFQMDF = value
        End Set
    End Property
End Class

''' <summary>
''' Root of the getBalance payload, also named item; the qyinfo field is written as the qyid
''' element.
''' </summary>
<Global.System.Xml.Serialization.XmlRootAttribute("item")>
Public Class balance
    <XmlElement("qyid")>
    Public qyinfo As String

    <XmlArray("balance"), XmlArrayItem("Row")> _
    Public Row As List(Of balancerow)
End Class
''' <summary>
''' ClassInterfaceType.None means no class interface is generated, so COM clients reach these
''' methods only through IBalanceService under the fixed GUID.
''' </summary>
<ClassInterface(ClassInterfaceType.None)>
<Guid("CCD86F6A-C156-4227-A502-99FB02D965E9")>
Public Class BalanceService
    Implements IBalanceService

    ''' <summary>
    ''' Chooses both the tables registered in InvokeData and the reader called in GetData.
    ''' </summary>
    Friend Enum DataCate
        iAcct
        iBal
        iVch
    End Enum

#Region " Variables "

    ''' <summary>
    ''' Set by CheckParameter and read by every later step; it keeps the last parsed request between
    ''' calls on the same instance.
    ''' </summary>
    Private mParameter As ParameterInput
    ''' <summary>
    ''' Replaced on each getRowItemList call, so it only reflects the most recent account-set load.
    ''' </summary>
    Private mRowItemList As New List(Of RowItem)
#End Region


#Region " Methods "

    ''' <summary>
    ''' Returns "" when the input is usable, otherwise a ready-made error result XML. For example,
    ''' softcode "" fails, and dbfile and dbserver both empty fails, while either one alone passes.
    ''' mParameter is overwritten before validation, so it holds the new input even when an error is
    ''' returned; a null or empty string leaves the previous mParameter untouched.
    ''' </summary>
    Private Function CheckParameter(ByVal xml As String) As String
        Dim value As String = ""

        If xml Is Nothing OrElse xml = "" Then
            value = XmlCommand.GetResultXml("传入参数不能为空！", "")
            Return value
        End If

        '1、还原入参
        mParameter = XmlCommand.ReadParameter(xml)
        If mParameter.softcode = "" Then
            value = XmlCommand.GetResultXml("财务软件代码不能为空", "")
            Return value
        ElseIf mParameter.dbfile = "" AndAlso mParameter.dbserver = "" Then
            value = XmlCommand.GetResultXml("输入参数有误", "")
            Return value
        End If

        Return value

    End Function

    ''' <summary>
    ''' Callers use the mRowItemList field rather than this return value. When mParameter is
    ''' Nothing, it returns Nothing and leaves the field cleared and empty.
    ''' </summary>
    Private Function getRowItemList() As List(Of RowItem)
        Dim lst As List(Of RowItem) = Nothing

        mRowItemList.Clear()

        If mParameter Is Nothing Then
            Return lst
        Else
            ' Copies the connection details from the request into the input DataResolve uses to
            ' list account sets.
            Dim inPara As DataResolve.InPara

            inPara = New DataResolve.InPara
            inPara.ClientCode = mParameter.softcode
            inPara.sFile = mParameter.dbfile
            inPara.Server = mParameter.dbserver
            inPara.User = mParameter.dbuser
            inPara.Password = mParameter.dbpass

            mRowItemList = DataResolve.Instance.GetZTInfo(inPara)

            lst = mRowItemList
        End If

        Return lst
    End Function

    ''' <summary>
    ''' An empty ztdm selects the first set; otherwise the first set whose Code equals ztdm. It
    ''' returns Nothing for an empty list or when nothing matches, because the ztdm test is inside
    ''' the loop.
    ''' </summary>
    Private Function getInputRowItem() As RowItem
        Dim item As RowItem = Nothing

        For index As Integer = 0 To mRowItemList.Count - 1
            If mParameter.ztdm = "" Then
                item = mRowItemList(0)
                Exit For
            ElseIf mRowItemList(index).Code = mParameter.ztdm Then
                item = mRowItemList(index)
                Exit For
            End If
        Next
        Return item
    End Function

    ''' <summary>
    ''' Lists the available account sets as ztxx XML. Each Code and Name is formatted through
    ''' Core.Common.FormatValue, and the database name is added when a connection exists.
    ''' </summary>
    Public Function getAccounts(ByVal str As String) As String Implements IBalanceService.getAccounts

        Dim ErrMsg As String
        Dim ztxx As ztxx
        Dim ztxxrow As ztxxrow

        System.Diagnostics.Debug.WriteLine(vbCrLf & "采集开始时间： " & Format(Now, "yyyy-MM-dd HH:mm:ss.fff"))
        System.Diagnostics.Debug.WriteLine("采集账套列表")

        Try

            '1、检查入参
            ErrMsg = Me.CheckParameter(str)
            If ErrMsg <> "" Then
                Return ErrMsg
            End If

            '2、获取账套列表
            getRowItemList()
            If mRowItemList Is Nothing OrElse mRowItemList.Count = 0 Then
                Return XmlCommand.GetResultXml("没有账套数据", "")
            End If

            '3、将RowItem转换为实体类
            ztxx = New ztxx
            ztxx.Row = New List(Of ztxxrow)

            For index As Integer = 0 To mRowItemList.Count - 1
                ztxxrow = New ztxxrow
                ztxxrow.FCode = Core.Common.FormatValue(mRowItemList(index).Code, iDataFormat.iString, Nothing, -1)
                ' Every list item is cast to FinRowItem; any other type raises
                ' InvalidCastException, which the Catch below turns into an error result.
                ztxxrow.FName = Core.Common.FormatValue(CType(mRowItemList(index), FinRowItem).Name, iDataFormat.iString, Nothing, -1)
                ' Sets whose formatted name is empty are left out of the output.
                If ztxxrow.FName = "" Then
                    Continue For
                Else
                    ztxxrow.FDataBase = ""
                End If
                ztxxrow.FYear = CType(mRowItemList(index), FinRowItem).Year

                ' FDataBase stays "" unless the set has a connection whose connect string is
                ' present.
                If Not mRowItemList(index).ItemConn Is Nothing AndAlso _
                    Not mRowItemList(index).ItemConn.ConnectStringModel.ConnectString Is Nothing Then
                    ztxxrow.FDataBase = mRowItemList(index).ItemConn.ConnectStringModel.DataBase
                End If
                ztxx.Row.Add(ztxxrow)
            Next index

            System.Diagnostics.Debug.WriteLine("采集结束时间： " & Format(Now, "yyyy-MM-dd HH:mm:ss.fff"))

            Return XmlCommand.GetResultXml("", XmlCommand.GetXml(Of ztxx)(ztxx))

        Catch ex As Exception
            Return XmlCommand.GetResultXml(Common.GetException(ex).Message, "")
        End Try

    End Function

    ''' <summary>
    ''' Resolves the account set and period, registers the tables for the category, and runs the
    ''' transfer. It throws on bad input, and the thrown message reaches the caller through
    ''' GetData's Catch.
    ''' </summary>
    Private Function InvokeData(iDataCate As DataCate) As Boolean
        Dim errString As String = "", kjqj As String = "", ztid As String = ""
        Dim returnFlag As Boolean = False
        Dim _dataRead As DataRead

        getRowItemList()

        Dim newItem As RowItem = getInputRowItem()
        If newItem Is Nothing Then
            Throw New Exception("无效的账套代码")
        Else
            ztid = newItem.Code
            ' The period is checked only for balances and vouchers. It may be a single value of
            ' length 4 or 6, or a "from-to" pair whose two parts are each 4 or 6 long. For
            ' example, "202401-202403" passes and "20241" fails; any parts after the second are
            ' not checked.
            If iDataCate <> DataCate.iAcct Then
                If Split(mParameter.kjqj, "-").Length = 1 Then
                    If mParameter.kjqj.Length <> 4 AndAlso mParameter.kjqj.Length <> 6 Then
                        Throw New Exception("会计期间只能输入4位（YYYY）或6位格式（YYYYMM）")
                    End If
                ElseIf Split(mParameter.kjqj, "-")(0).Length <> 4 AndAlso Split(mParameter.kjqj, "-")(0).Length <> 6 Then
                    Throw New Exception("会计期间只能输入4位（YYYY）或6位格式（YYYYMM）")
                ElseIf Split(mParameter.kjqj, "-")(1).Length <> 4 AndAlso Split(mParameter.kjqj, "-")(1).Length <> 6 Then
                    Throw New Exception("会计期间只能输入4位（YYYY）或6位格式（YYYYMM）")
                End If
            End If

            ' The first four characters of kjqj give the year. When the selected set belongs to
            ' another year, a sibling set with the same ZTID, Name and CompanyName and that year
            ' is used instead. For example, a 2023 set with kjqj "202401" switches to the matching
            ' 2024 set's Code, or throws if there is none.
            If iDataCate <> DataCate.iAcct AndAlso CType(newItem, FinRowItem).Year <> Val(mParameter.kjqj.Substring(0, 4)) Then
                For i As Integer = 0 To mRowItemList.Count - 1
                    If CType(mRowItemList(i), FinRowItem).Year = Val(mParameter.kjqj.Substring(0, 4)) AndAlso _
                        CType(mRowItemList(i), FinRowItem).ZTID = CType(newItem, FinRowItem).ZTID AndAlso _
                        CType(mRowItemList(i), FinRowItem).Name = CType(newItem, FinRowItem).Name AndAlso _
                        CType(mRowItemList(i), FinRowItem).CompanyName = CType(newItem, FinRowItem).CompanyName Then
                        returnFlag = True
                        ztid = CType(mRowItemList(i), FinRowItem).Code
                        Exit For
                    End If
                Next
                If returnFlag = False Then
                    Throw New Exception("无法适配[" & Val(mParameter.kjqj.Substring(0, 4)) & "]连接信息")
                End If
            End If

        End If


        ' TransferObjects is a shared singleton, so it is cleared before each request to keep
        ' tables from an earlier call from being transferred again.
        TransferObjects.Instance.Objects.Clear()
        Select Case iDataCate
            Case DataCate.iAcct
                TransferObjects.Instance.Objects.Add(iTableObject.iAcct)
                TransferObjects.Instance.Objects.Add(iTableObject.iAcctX)
                TransferObjects.Instance.Objects.Add(iTableObject.iZHS)
            Case DataCate.iBal
                _dataRead = New DataRead
                ' Only the balance path passes the period and the LstCFLKM list to DataRead before
                ' the transfer runs.
                _dataRead.UpdateParameter(mParameter.kjqj, mParameter.LstCFLKM)

                TransferObjects.Instance.Objects.Add(iTableObject.iAcct)
                TransferObjects.Instance.Objects.Add(iTableObject.iAcctX)
                TransferObjects.Instance.Objects.Add(iTableObject.iVch)
                TransferObjects.Instance.Objects.Add(iTableObject.iChange)
                TransferObjects.Instance.Objects.Add(iTableObject.iBal)
            Case DataCate.iVch
                TransferObjects.Instance.Objects.Add(iTableObject.iAcct)
                TransferObjects.Instance.Objects.Add(iTableObject.iAcctX)
                TransferObjects.Instance.Objects.Add(iTableObject.iBal)
                TransferObjects.Instance.Objects.Add(iTableObject.iVchD)
                TransferObjects.Instance.Objects.Add(iTableObject.iZHS)
        End Select

        ' The transfer runs against ztid, which may be the year-matched sibling rather than the
        ' set first chosen; False makes GetData return an empty result.
        Return DataResolve.Instance.TranData(ztid)
    End Function

    ''' <summary>
    ''' Runs the shared request flow for getAcct, getBalance and getVoucher: validate, transfer,
    ''' check the read log, then read and serialize the data for the category. Every exit path
    ''' returns result XML.
    ''' </summary>
    Private Function GetData(ByVal str As String, ByVal iDataCate As DataCate) As String
        System.Diagnostics.Debug.WriteLine(vbCrLf & "采集开始时间： " & Format(Now, "yyyy-MM-dd HH:mm:ss.fff"))

        Try

            '1、检查入参
            Dim ErrMsg As String = Me.CheckParameter(str)

            If ErrMsg <> "" Then
                Return ErrMsg
            End If

            ' A False transfer is reported as an empty result with no message, which differs from
            ' the thrown errors that carry text.
            If Not InvokeData(iDataCate) Then
                Return XmlCommand.GetResultXml("", "")
            End If

            ' A non-empty log text from ReadLog is treated as an error and returned before any
            ' data is read.
            Dim _dataRead As New DataRead
            ErrMsg = _dataRead.ReadLog()
            If ErrMsg <> "" Then
                Return XmlCommand.GetResultXml(ErrMsg, "")
            End If

            Select Case iDataCate
                Case DataCate.iAcct
                    System.Diagnostics.Debug.WriteLine("采集科目表")

                    Dim acct As account = _dataRead.ReadAccount()

                    System.Diagnostics.Debug.WriteLine("采集结束时间： " & Format(Now, "yyyy-MM-dd HH:mm:ss.fff"))

                    ' A Nothing result from the reader gives an empty success result, not an
                    ' error.
                    If acct Is Nothing Then
                        Return XmlCommand.GetResultXml("", "")
                    Else
                        Return XmlCommand.GetResultXml("", XmlCommand.GetXml(Of account)(acct))
                    End If
                Case DataCate.iBal
                    System.Diagnostics.Debug.WriteLine("采集余额")
                    ' Balances are read for the requested qyid, period and kmjc, all taken from
                    ' the request.
                    Dim bal As balance = _dataRead.ReadBalance(mParameter.qyid, mParameter.kjqj, mParameter.kmjc)

                    System.Diagnostics.Debug.WriteLine("采集结束时间： " & Format(Now, "yyyy-MM-dd HH:mm:ss.fff"))

                    If bal Is Nothing Then
                        Return XmlCommand.GetResultXml("", "")
                    Else
                        Return XmlCommand.GetResultXml("", XmlCommand.GetXml(Of balance)(bal))
                    End If
                Case DataCate.iVch
                    System.Diagnostics.Debug.WriteLine("采集凭证")
                    ' The voucher reader receives the period after FormatValue string formatting.
                    Dim vch As voucher = _dataRead.ReadVoucher(Core.Common.FormatValue(mParameter.kjqj, iDataFormat.iString, Nothing, -1))

                    System.Diagnostics.Debug.WriteLine("采集结束时间： " & Format(Now, "yyyy-MM-dd HH:mm:ss.fff"))

                    If vch Is Nothing Then
                        Return XmlCommand.GetResultXml("", "")
                    Else
                        Return XmlCommand.GetResultXml("", XmlCommand.GetXml(Of voucher)(vch))
                    End If
                ' Reached only by numeric values outside the three defined categories.
                Case Else
                    Return XmlCommand.GetResultXml("", "")
            End Select

        Catch ex As Exception
            Return XmlCommand.GetResultXml(Common.GetException(ex).Message, "")
        End Try

    End Function

    ''' <summary>
    ''' getAcct, getBalance and getVoucher differ only in the category they pass to GetData.
    ''' </summary>
    Public Function getAcct(ByVal str As String) As String Implements IBalanceService.getAcct
        Return Me.GetData(str, DataCate.iAcct)
    End Function


    Public Function getBalance(ByVal str As String) As String Implements IBalanceService.getBalance
        Return Me.GetData(str, DataCate.iBal)
    End Function

    Public Function getVoucher(ByVal str As String) As String Implements IBalanceService.getVoucher
        Return Me.GetData(str, DataCate.iVch)
    End Function

    ''' <summary>
    ''' Needs no input parameters and skips CheckParameter. It returns an empty result when DataRead
    ''' yields no SoftWare object or no Row list.
    ''' </summary>
    Public Function getSoftWare() As String Implements IBalanceService.getSoftWare
        Dim _dataRead As New DataRead
        Dim soft As SoftWare = _dataRead.ReadSoftWare()
        If soft Is Nothing OrElse soft.Row Is Nothing Then
            Return XmlCommand.GetResultXml("", "")
        Else
            Return XmlCommand.GetResultXml("", XmlCommand.GetXml(Of SoftWare)(soft))
        End If
    End Function

#End Region
End Class
