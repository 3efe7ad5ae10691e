Namespace Objects.Define

    ''' <summary>What Std's GetDefineData is asked for. Account, Subject and 科目 all mean the chart of accounts.</summary>
    Public Enum CodeCate
        None = 0
        Normal = 1
        Fin = 2
        Voucher = 3
        Account = 4
        Subject = Account
        科目 = Account
    End Enum

End Namespace
