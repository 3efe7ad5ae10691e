''' <summary>
''' Configures the shared SQL base behaviour for the Anywhere database by overriding Initial to set
''' the main configuration's database type to the Anywhere category. It then adds a fixed sequence
''' of Std.Checker entries to the configuration's GL checker collection. Each entry pairs a numeric
''' code with a name, and consecutive entries share a code, giving blocks for 104, 105, 101, 108,
''' 109 and 106. The same name, such as A2FiscalYear or A2Acct, appears under several codes. The
''' entry list is identical to the one in LCStdOracle, so a change to one list usually needs the
''' same change in the other.
''' </summary>
Public Class LCStdAnywhere : Inherits LCStdSQL

    Protected Overrides Sub Initial()
        Me.CurrentMainConfig.DataBaseType = Core.DataProvider.DbCate.Anywhere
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
