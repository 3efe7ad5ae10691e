''' <summary>
''' The enums the plug-ins and the host share. The plug-ins spell the same member differently file by
''' file, so several names below are aliases with one value.
''' </summary>
Public Class StdEnum

#Region "LoadCate"
    ''' <summary>
    ''' How GetAccounts lists the account sets. Every name the plug-ins compare AccountLoadCate with
    ''' picks the vendor's account-set catalogue, the mode AY3xDBF tests as 0. txt, which the host sets
    ''' for server logins, is that mode too.
    ''' </summary>
    Public Enum LoadCate
        Account = 0
        ACCT = 0
        Add = 0
        All = 0
        Auto = 0
        AutoGet = 0
        brief = 0
        ByAccount = 0
        ByFile = 0
        C = 0
        CopyReal = 0
        DataBase = 0
        DBCollection = 0
        ddsGLData = 0
        [Default] = 0
        DoEasy = 0
        First = 0
        ForDB = 0
        ForFile = 0
        FromAnyiGL = 0
        FromFin = 0
        FromSelf = 0
        FromSet = 0
        GetFromGroup = 0
        HAS_ENTER = 0
        Load = 0
        LoadAcct = 0
        LoadDefault = 0
        LoadFile = 0
        LoadFromDefine = 0
        LoadFromExpUser = 0
        Master = 0
        Normal = 0
        OnlyCurrent = 0
        OnlySearchMasterDB = 0
        OrgName = 0
        S1 = 0
        SDCWSingle = 0
        Simple = 0
        SingleAcct = 0
        Smart = 0
        SQLSERVER = 0
        txt = 0
        Year = 0
        库 = 0
        文件模式 = 0
    End Enum
#End Region

#Region "ColumnName"
    ''' <summary>
    ''' Output column names for AppendColName. Only the names count: AppendColName writes the name.
    ''' </summary>
    Public Enum ColumnName
        AcctCate
        AcctCode
        AcctDC
        AcctName
        AcctProjCount
        AttachmentCount
        BegBal
        BegQty
        BuyPrice
        Code
        CreditBal
        CreditQty
        DebitBal
        DebitQty
        Flag
        FX_Amount_s
        FX_BAmount_s
        FX_CurName
        FX_CurNO
        FX_LJ_DF
        FX_LJ_DF_SL
        FX_LJ_DF_WB
        FX_LJ_JF
        FX_LJ_JF_SL
        FX_LJ_JF_WB
        FX_Price
        FX_Rate
        FX_SFQMTH
        FX_SFSLHS
        FX_SLHSUnit
        FX_UnitID
        FX_VchState
        FX_WBBZ
        GroupNum
        ICAmount
        ICBalPeriod
        ICBegBal
        ICBegDiff
        ICBegQty
        ICBussCode
        ICBussName
        ICBussTypeFlag
        ICCateCode
        ICCode
        ICCustomName
        ICEndBal
        ICEndDiff
        ICEndQty
        ICItemCode
        ICItemModel
        ICItemName
        ICItemUnit
        ICListDate
        ICListID
        ICListNo
        ICMaker
        ICName
        ICPlanAmount
        ICPlanPrice
        ICPrice
        ICQty
        ICRecBal
        ICRecDiff
        ICRecQty
        ICSendBal
        ICSendDiff
        ICSendQty
        ICSendStockCode
        ICStockCode
        ICStockName
        ICSummary
        ICSumRecBal
        ICSumRecDiff
        ICSumRecQty
        ICSumSendBal
        ICSumSendDiff
        ICSumSendQty
        ICTypeCode
        IntPeriod
        MakeDate
        MakeUser
        PlanPrice
        PriceFlag
        SalePrice
        Summary
        VchGroup
    End Enum
#End Region

#Region "检查代码"
    ''' <summary>
    ''' Checker codes under their AY8x names: 101 period, 104 account, 105 balance, 106 voucher,
    ''' 108 project, 109 project type, 110 balance with movements.
    ''' </summary>
    Public Enum AssistCate
        SK_TYPE_VCH = 101
        SK_TYPE_GLACCT = 104
        SK_TYPE_GLBAL = 105
        SK_TYPE_VCHHEAD = 106
        SK_TYPE_VCHDETAIL = 108
        SK_TYPE_PROJ = 109
        SK_TYPE_GLBALDETAIL = 110
    End Enum

    ''' <summary>
    ''' Checker codes under their GrandNG names (same numbers as AssistCate).
    ''' </summary>
    Public Enum tbControl
        km = 104
        hz = 105
        proj = 108
        hz_full = 110
    End Enum
#End Region

End Class
