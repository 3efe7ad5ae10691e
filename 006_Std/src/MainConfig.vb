''' <summary>
''' What a plug-in reads its data with: the engine, the main connection, the connection inputs and
''' the check lists. Initial fills it, the host writes the connection inputs after Init.
''' </summary>
Public Class MainConfig

    Private mConnectParamter As New ConnectParameter()
    Private mCheckService As New CheckService()

    ''' <summary>
    ''' The source engine; Initial and AutoGet set it.
    ''' </summary>
    Public Property DataBaseType As Core.DataProvider.DbCate

    ''' <summary>
    ''' The main connection. LoadData creates it before GetAccounts; plug-ins may replace it.
    ''' </summary>
    Public Property MainConn As Core.DataProvider

    Public ReadOnly Property ConnectParamter As ConnectParameter
        Get
            Return mConnectParamter
        End Get
    End Property

    Public ReadOnly Property CheckService As CheckService
        Get
            Return mCheckService
        End Get
    End Property

End Class

''' <summary>
''' Connection inputs: server, login, database or file path(s), and how the sets are listed.
''' </summary>
Public Class ConnectParameter

    Private mSearchFilters As New List(Of SearchFilter)()

    Public Property Server As String = ""
    Public Property User As String = ""
    Public Property Password As String = ""
    ''' <summary>
    ''' Database name, or file path; the Excel plug-ins take several paths joined by ";".
    ''' </summary>
    Public Property DataBase As String = ""
    ''' <summary>
    ''' Read by AccountLoadCate.
    ''' </summary>
    Public Property LoadFlag As StdEnum.LoadCate

    ''' <summary>
    ''' The file or folder pickers a settings UI offers.
    ''' </summary>
    Public ReadOnly Property SearchFilters As List(Of SearchFilter)
        Get
            Return mSearchFilters
        End Get
    End Property

End Class

''' <summary>
''' The checks each plug-in registers per module: general ledger, inventory, fixed assets, wages.
''' </summary>
Public Class CheckService

    Private mGLChecker As New List(Of Checker)()
    Private mICChecker As New List(Of Checker)()
    Private mFAChecker As New List(Of Checker)()
    Private mWageChecker As New List(Of Checker)()

    Public ReadOnly Property GLChecker As List(Of Checker)
        Get
            Return mGLChecker
        End Get
    End Property

    Public ReadOnly Property ICChecker As List(Of Checker)
        Get
            Return mICChecker
        End Get
    End Property

    Public ReadOnly Property FAChecker As List(Of Checker)
        Get
            Return mFAChecker
        End Get
    End Property

    Public ReadOnly Property WageChecker As List(Of Checker)
        Get
            Return mWageChecker
        End Get
    End Property

End Class

''' <summary>
''' A check code paired with the table it inspects; an empty table name adds the code alone.
''' </summary>
Public Class Checker

    Private mCode As Integer
    Private mTable As String

    ''' <summary>
    ''' Check codes by scene (the numbers of StdEnum.AssistCate).
    ''' </summary>
    Public Enum Scene
        General_Period = 101
        General_Account = 104
        General_Ledger = 105
        General_Voucher = 106
        General_Project = 108
        General_Project_Type = 109
        General_QtyLedger = 110
    End Enum

    Public Sub New(ByVal Code As Integer, Optional ByVal TableName As String = "")
        mCode = Code
        mTable = TableName
    End Sub

End Class

''' <summary>
''' A file or folder picker: caption, file pattern, and True for a folder or several files.
''' </summary>
Public Class SearchFilter

    Private mCaption As String
    Private mPattern As String
    Private mMulti As Boolean

    Public Sub New(ByVal Caption As String, ByVal Pattern As String, ByVal Multi As Boolean)
        mCaption = Caption
        mPattern = Pattern
        mMulti = Multi
    End Sub

End Class

''' <summary>
''' One install that InstallResults found: its display name and the parameter AutoGet reads.
''' </summary>
Public Class SearchParameter

    Private mSoftWareName As String
    Private mParameter As String

    Public Sub New(ByVal SoftWareName As String, Optional ByVal Parameter As String = "")
        mSoftWareName = If(SoftWareName, "")
        mParameter = If(Parameter, "")
    End Sub

    Public ReadOnly Property SoftWareName As String
        Get
            Return mSoftWareName
        End Get
    End Property

    Public ReadOnly Property Parameter As String
        Get
            Return mParameter
        End Get
    End Property

End Class

''' <summary>
''' Lets the host list the installs a plug-in finds without initialising it.
''' </summary>
Public Interface ISearch
    Function InstallList() As List(Of SearchParameter)
End Interface

''' <summary>
''' What Init hands the plug-in: the configuration store and its model row.
''' </summary>
Public Interface IInitParameter
    ReadOnly Property ConfigData As Global.Config.ConfigData
    ReadOnly Property Model As Global.Config.Model
End Interface

Public Class InitParameter
    Implements IInitParameter

    Private mConfigData As Global.Config.ConfigData
    Private mModel As Global.Config.Model

    Public Sub New(ByVal ConfigData As Global.Config.ConfigData, ByVal Model As Global.Config.Model)
        mConfigData = ConfigData
        mModel = Model
    End Sub

    Public ReadOnly Property ConfigData As Global.Config.ConfigData Implements IInitParameter.ConfigData
        Get
            Return mConfigData
        End Get
    End Property

    Public ReadOnly Property Model As Global.Config.Model Implements IInitParameter.Model
        Get
            Return mModel
        End Get
    End Property

End Class
