' Adapts the shared SQL library class to a Sybase database by overriding its Initial step. The
' override writes to the shared CurrentMainConfig: it sets the database category and then appends
' a fixed series of Checker entries to the GL checker list, each pairing a number with a table
' name. Any code that later reads that list sees these entries in the order they were added.
Imports Core
Imports Std

Public Class LCStdSybase
    Inherits LCStdSQL

    ''' <summary>
    ''' Replaces the base Initial and never calls MyBase.Initial, so the base body does not run
    ''' through this override.
    ''' </summary>
    Protected Overrides Sub Initial()
        CurrentMainConfig.DataBaseType = DataProvider.DbCate.Sybase
        ' Entries are only appended, never cleared or deduplicated, so one table name can appear
        ' under several numbers, e.g. A2Acct under 104, 105 and 106.
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "A2Acct"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "A2AcctAttr"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "A2FiscalYear"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "A2SYFZYE"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "A0Orgn"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "A2Acct"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "A2AcctAttr"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "A2FiscalYear"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(101, "A2CorpPeriod"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "A2AsstItem"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "A2AsstSort"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "A2AsstItem"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "A2FiscalYear"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "A2AsstSort"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "A2FiscalYear"))
        ' Number 106 has the largest group here, nine table names added consecutively.
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "A2VchEntry"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "A2Vch"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "A2VchSort"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "A2Acct"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "A2AcctAttr"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "A2AsstEntry"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "A2AsstItem"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "A2AsstSort"))
        CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "A2FiscalYear"))

    End Sub

End Class
