''' <summary>
''' One row the plug-in lists: a code and the connection its data is read through. The host sees
''' the rows only as RowItem.
''' </summary>
Public Class RowItem

    ''' <summary>
    ''' The row's code. The rows LoadData raises carry a code unique among them; while a row is
    ''' transferred it holds the account set's own code, which the plug-ins' SQL uses.
    ''' </summary>
    Public Property Code As String = ""

    ''' <summary>
    ''' Connection to the account set; Nothing for file plug-ins that read everything themselves.
    ''' </summary>
    Public Property ItemConn As Core.DataProvider

End Class

''' <summary>
''' One account set for one year, as GetAccounts builds it and LoadData raises it.
''' </summary>
Public Class FinRowItem
    Inherits RowItem

    Private mExpPara As New Hashtable()

    ''' <summary>
    ''' The account set's own code while the row's Code is the unique row code.
    ''' </summary>
    Friend SetCode As String

    Public Property Name As String = ""
    Public Property CompanyName As String = ""
    ''' <summary>
    ''' The code GetAccounts gave the account set; the same on every year row of the set.
    ''' </summary>
    Public Property ZTID As String = ""
    Public Property Year As Integer
    ''' <summary>
    ''' First and last year of the account set.
    ''' </summary>
    Public Property BegYear As Integer
    Public Property EndYear As Integer
    ''' <summary>
    ''' Period range of this year, from GetPeriods.
    ''' </summary>
    Public Property BegPeriod As Integer
    Public Property EndPeriod As Integer
    ''' <summary>
    ''' 1 when the year is closed.
    ''' </summary>
    Public Property YearEnd As Integer
    Public Property AcctInfo_UseYear As Integer
    Public Property AcctInfo_UseMonth As Integer
    Public Property AcctInfo_CurrentYear As Integer
    Public Property AcctInfo_CurrentMonth As Integer

    ''' <summary>
    ''' Plug-in values by key. A key never written reads as Nothing; writing a key adds it.
    ''' </summary>
    Public ReadOnly Property ExpPara As Hashtable
        Get
            Return mExpPara
        End Get
    End Property

    ''' <summary>
    ''' A row for another year of the same set: the same values and a copy of ExpPara (the values in
    ''' it are shared).
    ''' </summary>
    Friend Function CopyRow() As FinRowItem
        Dim r As FinRowItem = DirectCast(MemberwiseClone(), FinRowItem)
        r.mExpPara = DirectCast(mExpPara.Clone(), Hashtable)
        Return r
    End Function

End Class
