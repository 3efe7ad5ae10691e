''' <summary>
''' Configures the shared SQL base behaviour for Oracle by overriding Initial to set the main
''' configuration's database type to the Oracle category. It then adds a fixed sequence of
''' Std.Checker entries to the configuration's GL checker collection. Each entry pairs a numeric
''' code with a name, and consecutive entries share a code, giving blocks for 104, 105, 101, 108,
''' 109 and 106. Names such as A2FiscalYear and A2AsstSort repeat across codes. Apart from the
''' database type, this method matches LCStdAnywhere line for line, so the two checker lists are
''' kept in step by hand.
''' </summary>
Public Class LCStdOracle : Inherits LCStdSQL

    Protected Overrides Sub Initial()
        Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.Oracle
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(104, "A2Acct"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(104, "A2AcctAttr"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(104, "A2FiscalYear"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "A2SYFZYE"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "A0Orgn"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "A2Acct"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "A2AcctAttr"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(105, "A2FiscalYear"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(101, "A2CorpPeriod"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "A2AsstItem"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "A2AsstSort"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "A2AsstItem"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(108, "A2FiscalYear"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "A2AsstSort"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(109, "A2FiscalYear"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "A2VchEntry"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "A2Vch"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "A2VchSort"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "A2Acct"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "A2AcctAttr"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "A2AsstEntry"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "A2AsstItem"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "A2AsstSort"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Std.Checker(106, "A2FiscalYear"))

    End Sub
End Class
