' Pulls dimension items, accounts, opening balances and posted voucher lines out of an accounting
' database as SQL result sets, after detecting the installed edition from the Windows uninstall
' keys. InstallResults drives the detection through SearchRegedit, which returns the display name
' and version through ByRef arguments. Each Transfer override builds one SQL text from
' CurrentRowItem's Year, BegPeriod, EndPeriod and ExpPara flags, passes it to
' CurrentTransfer.TranData, and returns that call's Boolean result. The INTType and
' AccountdirectionIsInt flags pick one of up to three query variants in each method. The dimension
' type codes D, P, W, I, X (or C in the partner-only variant) listed by TransferProjectType are
' the same codes the project, account, balance and voucher queries write.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports Std
Imports Microsoft.Win32
''' <summary>
''' Extends UFCJT3SQL by overriding install detection and five transfer queries for the edition
''' whose uninstall entry carries the edition marker.
''' </summary>
Public Class UFCJT3PlusSQL
    Inherits UFCJT3SQL

    ''' <summary>
    ''' Key into CurrentRowItem.ExpPara for the flag that selects the first query variant in each
    ''' Transfer method; when it is false, the literal key AccountdirectionIsInt decides between the
    ''' two remaining variants.
    ''' </summary>
    Const INTType As String = "INTType"

    ''' <summary>
    ''' Returns at most one SearchParameter, whose first argument is the display name with ' V' and
    ''' the version appended: name 'Foo' and version '12.3' give 'Foo V12.3'. The second argument is
    ''' always an empty string, and an empty list means no matching uninstall entry was found.
    ''' </summary>
    Protected Overrides Function InstallResults() As List(Of SearchParameter)
        Dim ResList As List(Of SearchParameter) = Nothing
        Dim version As String = ""
        Dim AccountName As String = ""
        Dim ResArray As New List(Of SearchParameter)
        If 0 = ResArray.Count Then
            ' Searches the native uninstall key first; the pattern uses Like wildcards, so any
            ' DisplayName containing the text between the asterisks matches.
            SearchRegedit("Software\Microsoft\Windows\CurrentVersion\Uninstall", "*畅捷通T+*", AccountName, version)
            ' SearchRegedit assigns only names that already contain the edition marker, so a
            ' non-empty AccountName here means a match; with an empty version the bare name is
            ' used.
            If AccountName <> "" And AccountName.Contains("普及版") = True Then
                ResArray.Add(New SearchParameter(IIf(version = "", AccountName, (AccountName + " V" + version)), ""))
            Else
                ' Reached only when the first scan assigned no name; the Wow6432Node view is where
                ' 64-bit Windows keeps the uninstall entries of 32-bit installers.
                SearchRegedit("SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall", "*畅捷通T+*", AccountName, version)

                If AccountName <> "" And AccountName.Contains("普及版") = True Then
                    ResArray.Add(New SearchParameter(IIf(version = "", AccountName, (AccountName + " V" + version)), ""))
                End If
            End If
        End If
        ResList = ResArray
        Return ResList
    End Function
    ''' <summary>
    ''' Walks the immediate subkeys of strzcb under HKEY_LOCAL_MACHINE and copies the DisplayName
    ''' and trimmed DisplayVersion of a matching subkey into the two ByRef arguments. A match
    ''' without a version is recorded but the scan goes on, so a later match overwrites it. If the
    ''' root key is missing, the arguments are left untouched.
    ''' </summary>
    Private Shared Sub SearchRegedit(strzcb As String, LikeName As String, ByRef DisplayName As String, ByRef DisplayVersion As String)
        Dim retkey As RegistryKey = Nothing
        ' OpenSubKey opens the key read-only; Nothing means the key does not exist on this
        ' machine.
        Dim myReg As RegistryKey = Registry.LocalMachine.OpenSubKey(strzcb)
        If myReg Is Nothing Then Return
        Dim subKeys() As String
        Dim NameString As String
        Try
            subKeys = myReg.GetSubKeyNames()
            For i As Integer = 0 To subKeys.Length - 1
                NameString = subKeys(i)
                ' Each pass closes the subkey opened on the previous pass before opening the next,
                ' so at most one subkey handle is open at a time; Finally closes the last one.
                If Not retkey Is Nothing Then
                    retkey.Close()
                End If
                retkey = myReg.OpenSubKey(NameString)
                ' A subkey that cannot be opened is skipped rather than ending the scan.
                If retkey Is Nothing Then Continue For
                Dim softname As String
                softname = ""
                ' GetValue returns Nothing when DisplayName is absent; Like treats Nothing as an
                ' empty string, which fails the pattern, so such keys are skipped below before
                ' Contains is reached.
                softname = retkey.GetValue("DisplayName")
                ' Only names of this edition match, so another edition listed first cannot end
                ' the scan.
                If (Not softname Like LikeName) OrElse Not softname.Contains("普及版") Then
                    Continue For
                End If
                DisplayName = softname
                ' An absent DisplayVersion yields an empty string, and Trim removes surrounding
                ' blanks before the comparisons below.
                DisplayVersion = retkey.GetValue("DisplayVersion", "").ToString.Trim
                If DisplayVersion <> "" Then
                    ' Strips the version from the name so InstallResults does not show it twice;
                    ' 'Foo 12.3' with version '12.3' becomes 'Foo'.
                    If DisplayName.Contains(DisplayVersion) = True Then
                        DisplayName = DisplayName.Replace(DisplayVersion, "").Trim
                    End If
                    ' Drops a leading V or v because InstallResults adds its own ' V'; 'V12.3'
                    ' becomes '12.3'. This runs after the name stripping, so a name containing
                    ' 'V12.3' has already lost the prefixed form.
                    If DisplayVersion.ToUpper.StartsWith("V") Then
                        DisplayVersion = DisplayVersion.Substring(1, DisplayVersion.Length - 1)
                    End If
                    ' Only a match that has a version ends the scan.
                    Exit For
                End If
            Next i
        Catch
        Finally
            ' Runs on success, on early exit and after any exception, which the empty Catch
            ' swallows, so the caller keeps whatever was assigned before the failure.
            If Not retkey Is Nothing Then
                retkey.Close()
            End If
            If Not myReg Is Nothing Then
                myReg.Close()
            End If
        End Try
    End Sub


    Protected Overrides Function TransferProject() As Boolean
        Dim sql As String = ""
        ' INTType branch; the default branch below builds the same text, so both produce identical
        ' rows.
        If CBool(CurrentRowItem.ExpPara(INTType)) = True Then
            sql = "select 'D'" & AppendColName("ProjTypeCode")
            sql = sql & vbCrLf & ",a.code" & AppendColName("ProjCode")
            sql = sql & vbCrLf & ",a.name" & AppendColName("ProjName")
            ' The self-join gives each department its parent's code; a top-level department has no
            ' parent row, and isnull turns the missing code into an empty string.
            sql = sql & vbCrLf & ",isnull(b.code,'')" & AppendColName("ProjParentCode")
            sql = sql & vbCrLf & ",a.depth" & AppendColName("ProjLevel")
            sql = sql & vbCrLf & ",a.isEndNode" & AppendColName("ProjIsDetail")
            sql = sql & vbCrLf & " from AA_Department a "
            sql = sql & vbCrLf & "left join AA_Department b on a.idparent=b.id "
            ' Column names come only from the first select; each union member supplies six columns
            ' in the same positions.
            sql = sql & vbCrLf & "union all select 'P',code,name,'',1,1 from AA_Person "
            sql = sql & vbCrLf & "union all select 'W',code,name,'',1,1 from AA_Partner"
            sql = sql & vbCrLf & "union all select 'I',a.code,a.name,'',1,1 from AA_Inventory a "
            ' order by 1 applies to the whole union and sorts by type code only, so items within
            ' one type come in whatever order the server returns.
            sql = sql & vbCrLf & "union all select 'X',code,name,'',1,1 from AA_Project order by 1"
            Return CurrentTransfer.TranData(sql)
        Else
            ' Reached when INTType is false. With AccountdirectionIsInt set, partners alone form
            ' one dimension with type code C, sorted by type and then item code.
            If CurrentRowItem.ExpPara("AccountdirectionIsInt") = True Then
                sql = "select 'C'" & AppendColName("ProjTypeCode")
                sql = sql & vbCrLf & ",code" & AppendColName("ProjCode")
                sql = sql & vbCrLf & ",name" & AppendColName("ProjName")
                sql = sql & vbCrLf & ",''" & AppendColName("ProjParentCode")
                sql = sql & vbCrLf & ",1" & AppendColName("ProjLevel")
                sql = sql & vbCrLf & ",1" & AppendColName("ProjIsDetail")
                sql = sql & vbCrLf & " from AA_Partner  "
                sql = sql & vbCrLf & " order by 1,2"
                Return CurrentTransfer.TranData(sql)
            Else
                sql = "select 'D'" & AppendColName("ProjTypeCode")
                sql = sql & vbCrLf & ",a.code" & AppendColName("ProjCode")
                sql = sql & vbCrLf & ",a.name" & AppendColName("ProjName")
                sql = sql & vbCrLf & ",isnull(b.code,'')" & AppendColName("ProjParentCode")
                sql = sql & vbCrLf & ",a.depth" & AppendColName("ProjLevel")
                sql = sql & vbCrLf & ",a.isEndNode" & AppendColName("ProjIsDetail")
                sql = sql & vbCrLf & " from AA_Department a "
                sql = sql & vbCrLf & "left join AA_Department b on a.idparent=b.id "
                sql = sql & vbCrLf & "union all select 'P',code,name,'',1,1 from AA_Person "
                sql = sql & vbCrLf & "union all select 'W',code,name,'',1,1 from AA_Partner"
                sql = sql & vbCrLf & "union all select 'I',a.code,a.name,'',1,1 from AA_Inventory a "
                sql = sql & vbCrLf & "union all select 'X',code,name,'',1,1 from AA_Project order by 1"
                Return CurrentTransfer.TranData(sql)
            End If
        End If
    End Function

    ''' <summary>
    ''' Lists the dimension types as code and name pairs; the codes are the ones the other Transfer
    ''' methods write in their type and project code columns.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim sql As String = ""
        ' INTType branch: constant rows without a FROM, so all five types are listed even when a
        ' table is empty.
        If CurrentRowItem.ExpPara(INTType) = True Then
            sql = "select 'D'" & AppendColName("ProjTypeCode")
            sql = sql & vbCrLf & ",'部门'" & AppendColName("ProjTypeName")
            sql = sql & vbCrLf & "union all select 'P','个人' "
            sql = sql & vbCrLf & "union all select 'W','往来单位'"
            sql = sql & vbCrLf & "union all select 'I','存货' "
            sql = sql & vbCrLf & "union all select 'X','项目' "
        Else
            If CurrentRowItem.ExpPara("AccountdirectionIsInt") = True Then
                ' Written to the shared row item before the query runs, in line with the single C
                ' type this branch emits.
                CurrentRowItem.ExpPara("iMaxProjectCount") = 1
                ' distinct over the table collapses to one row when AA_PartnerClass has any row,
                ' and to none when it is empty.
                sql = "select distinct 'C'" & AppendColName("ProjTypeCode")
                sql = sql & vbCrLf & ",'往来核算'" & AppendColName("ProjTypeName")
                sql = sql & vbCrLf & " from AA_PartnerClass order by 1"
            Else
                sql = "select distinct 'D'" & AppendColName("ProjTypeCode")
                sql = sql & vbCrLf & ",'部门'" & AppendColName("ProjTypeName")
                sql = sql & vbCrLf & "from AA_Department "
                sql = sql & vbCrLf & "union all select distinct 'P','个人' from AA_Person "
                sql = sql & vbCrLf & "union all select distinct 'W','往来单位' from AA_Partner "
                sql = sql & vbCrLf & "union all select distinct 'I','存货' from AA_Inventory "
                sql = sql & vbCrLf & "union all select distinct 'X','项目' from AA_Project"
            End If
        End If
        Return CurrentTransfer.TranData(sql)
    End Function


    Protected Overrides Function TransferAccount() As Boolean
        Dim sql As String = ""
        If CurrentRowItem.ExpPara(INTType) = True Then
            sql = "select a.code" & AppendColName("AcctCode")
            sql = sql & vbCrLf & ",a.name" & AppendColName("AcctName")
            ' Type names map to category numbers, and any name not listed gives 0.
            sql = sql & vbCrLf & ",case when t.name='资产' then 1 " & _
            " when t.name='负债' then 2 when t.name='权益' then 3 when t.name='成本' then 4 " & _
            "when t.name='损益' then 5 when t.name='共同' then 6 else 0 end " & AppendColName("AcctCate")
            ' The direction column is compared with 652 in this branch and the
            ' AccountdirectionIsInt branch, and with a fixed text value in the default branch; a
            ' match gives 1 and anything else gives -1.
            sql = sql & vbCrLf & ",(case when dcdirection=652 then 1 else -1 end)" & AppendColName("AcctDC")
            ' Counts the dimension flags that are set. Customer and supplier together count once
            ' because both map to slot 3 with code W. An account with department and supplier
            ' flags gives 1+0+1+0+0 = 2, with codes D, null, W, null, null.
            sql = sql & vbCrLf & ",(case when isauxaccdepartment=1 then 1 else 0 end)+(case when isauxaccperson=1 then 1 else 0 end)+(case when isauxacccustomer=1 or isauxaccsupplier=1 then 1 else 0 end)+(case when isauxaccinventory=1 then 1 else 0 end)+(case when isauxaccproject=1 then 1 else 0 end)" & AppendColName("AcctProjCount")
            sql = sql & vbCrLf & ",(case when isauxaccdepartment=1 then 'D' else null end)" & AppendColName("AcctProjTypeCode1")
            sql = sql & vbCrLf & ",(case when isauxaccperson=1 then 'P' else null end)" & AppendColName("AcctProjTypeCode2")
            sql = sql & vbCrLf & ",(case when isauxacccustomer=1 or isauxaccsupplier=1 then 'W' else null end)" & AppendColName("AcctProjTypeCode3")
            sql = sql & vbCrLf & ",(case when isauxaccinventory=1 then 'I' else null end)" & AppendColName("AcctProjTypeCode4")
            sql = sql & vbCrLf & ",(case when isauxaccproject=1 then 'X' else null end)" & AppendColName("AcctProjTypeCode5")
            sql = sql & vbCrLf & ",a.isquantity" & AppendColName("FX_SFSLHS")
            ' The left joins keep accounts that have no unit, default currency or type; unit name
            ' and currency code then come back null, and a missing type gives category 0.
            sql = sql & vbCrLf & ",u.name " & AppendColName("FX_SLHSUnit")
            sql = sql & vbCrLf & ",a.isFinalTransferExchange " & AppendColName("FX_SFQMTH")
            sql = sql & vbCrLf & ",c.code " & AppendColName("FX_WBBZ")
            sql = sql & vbCrLf & " from AA_Account a"
            sql = sql & vbCrLf & " left join AA_Unit u on a.idUnit =u.id "
            sql = sql & vbCrLf & " left join AA_Currency c on a.iddefaultcurrencyDTO=c.id  "
            sql = sql & vbCrLf & " left join AA_AccountType t on a.idaccounttypeDTO=t.id  "
            sql = sql & vbCrLf & " where accountingyear = " & CurrentRowItem.Year

            sql = sql & vbCrLf & " order by 1"
        Else
            ' Partner-only variant: the six flags are counted one by one, so customer and supplier
            ' each add 1, and only slot 3 is filled, with C when the customer flag is set.
            If CurrentRowItem.ExpPara("AccountdirectionIsInt") = True Then
                sql = "select a.code" & AppendColName("AcctCode")
                sql = sql & vbCrLf & ",a.name" & AppendColName("AcctName")
                sql = sql & vbCrLf & ",case when t.name='资产' then 1 " & _
                " when t.name='负债' then 2 when t.name='权益' then 3 when t.name='成本' then 4 " & _
                "when t.name='损益' then 5 when t.name='共同' then 6 else 0 end " & AppendColName("AcctCate")
                sql = sql & vbCrLf & ",(case when dcdirection=652 then 1 else -1 end)" & AppendColName("AcctDC")
                sql = sql & vbCrLf & ",(case when isauxaccdepartment=1 then 1 else 0 end)+" & _
                    "(case when isauxaccperson=1 then 1 else 0 end)+" & _
                    "(case when isauxacccustomer=1 then 1 else 0 end)+" & _
                    "(case when isauxaccsupplier=1 then 1 else 0 end)+" & _
                    "(case when isauxaccinventory=1 then 1 else 0 end)+" & _
                    "(case when isauxaccproject=1 then 1 else 0 end)" & AppendColName("AcctProjCount")
                sql = sql & vbCrLf & ",(case when isauxacccustomer=1 then 'C' else null end)" & AppendColName("AcctProjTypeCode3")
                sql = sql & vbCrLf & ",a.isquantity" & AppendColName("FX_SFSLHS")
                sql = sql & vbCrLf & ",u.name " & AppendColName("FX_SLHSUnit")
                sql = sql & vbCrLf & ",a.isFinalTransferExchange " & AppendColName("FX_SFQMTH")
                sql = sql & vbCrLf & ",c.code " & AppendColName("FX_WBBZ")
                sql = sql & vbCrLf & " from AA_Account a"
                sql = sql & vbCrLf & " left join AA_Unit u on a.idUnit =u.id "
                sql = sql & vbCrLf & " left join AA_Currency c on a.iddefaultcurrencyDTO=c.id  "
                sql = sql & vbCrLf & " left join AA_AccountType t on a.idaccounttypeDTO=t.id  "
                sql = sql & vbCrLf & " where accountingyear = " & CurrentRowItem.Year
                sql = sql & vbCrLf & " order by 1"
            Else
                ' Default variant: identical to the INTType branch except that the direction is
                ' compared with a text value instead of 652.
                sql = "select a.code" & AppendColName("AcctCode")
                sql = sql & vbCrLf & ",a.name" & AppendColName("AcctName")
                sql = sql & vbCrLf & ",case when t.name='资产' then 1 " & _
                " when t.name='负债' then 2 when t.name='权益' then 3 when t.name='成本' then 4 " & _
                "when t.name='损益' then 5 when t.name='共同' then 6 else 0 end " & AppendColName("AcctCate")
                sql = sql & vbCrLf & ",(case when dcdirection='BCB904BB-5154-4B1F-8A46-6ECAF2BE4E12' then 1 else -1 end)" & AppendColName("AcctDC")
                sql = sql & vbCrLf & ",(case when isauxaccdepartment=1 then 1 else 0 end)+(case when isauxaccperson=1 then 1 else 0 end)" & _
                "+(case when isauxacccustomer=1 or isauxaccsupplier=1 then 1 else 0 end)+(case when isauxaccinventory=1 then 1 else 0 end)+(case when isauxaccproject=1 then 1 else 0 end)" & AppendColName("AcctProjCount")
                sql = sql & vbCrLf & ",(case when isauxaccdepartment=1 then 'D' else null end)" & AppendColName("AcctProjTypeCode1")
                sql = sql & vbCrLf & ",(case when isauxaccperson=1 then 'P' else null end)" & AppendColName("AcctProjTypeCode2")
                sql = sql & vbCrLf & ",(case when isauxacccustomer=1 or isauxaccsupplier=1 then 'W' else null end)" & AppendColName("AcctProjTypeCode3")
                sql = sql & vbCrLf & ",(case when isauxaccinventory=1 then 'I' else null end)" & AppendColName("AcctProjTypeCode4")
                sql = sql & vbCrLf & ",(case when isauxaccproject=1 then 'X' else null end)" & AppendColName("AcctProjTypeCode5")
                sql = sql & vbCrLf & ",a.isquantity" & AppendColName("FX_SFSLHS")
                sql = sql & vbCrLf & ",u.name " & AppendColName("FX_SLHSUnit")
                sql = sql & vbCrLf & ",a.isFinalTransferExchange " & AppendColName("FX_SFQMTH")
                sql = sql & vbCrLf & ",c.code " & AppendColName("FX_WBBZ")
                sql = sql & vbCrLf & " from AA_Account a"
                sql = sql & vbCrLf & " left join AA_Unit u on a.idUnit =u.id "
                sql = sql & vbCrLf & " left join AA_Currency c on a.iddefaultcurrencyDTO=c.id  "
                sql = sql & vbCrLf & " left join AA_AccountType t on a.idaccounttypeDTO=t.id  "
                sql = sql & vbCrLf & " where accountingyear = " & CurrentRowItem.Year
                sql = sql & vbCrLf & " order by 1"
            End If
        End If

        Return CurrentTransfer.TranData(sql)
    End Function

    ''' <summary>
    ''' Produces opening balances per account and, in separate rows, per auxiliary dimension item.
    ''' Every union member must keep the column count and order of the first select, because only
    ''' that select carries the names from AppendColName.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim sql As String = ""
        If CBool(CurrentRowItem.ExpPara(INTType)) = True Then
            ' INTType branch, part one: account-level opening amounts, quantities, currency and
            ' cumulative debit and credit figures taken straight from GL_AccountPeriodBegin, with
            ' all five project code columns empty.
            sql = "select a.code" & AppendColName("AcctCode")
            sql = sql & vbCrLf & " ,''" & AppendColName("ProjCode1")
            sql = sql & vbCrLf & " ,''" & AppendColName("ProjCode2")
            sql = sql & vbCrLf & " ,''" & AppendColName("ProjCode3")
            sql = sql & vbCrLf & " ,''" & AppendColName("ProjCode4")
            sql = sql & vbCrLf & " ,''" & AppendColName("ProjCode5")
            sql = sql & vbCrLf & " ,b.periodbeginbalanceamount" & AppendColName("BegBal")
            sql = sql & vbCrLf & " ,b.periodbeginbalancequantity " & AppendColName("BegQty")
            sql = sql & vbCrLf & " ,c.code	" & AppendColName("FX_CurNO")
            sql = sql & vbCrLf & " ,c.name	" & AppendColName("FX_CurName")
            sql = sql & vbCrLf & " ,b.periodbeginbalanceorigamount" & AppendColName("FX_BAmount_s")
            sql = sql & vbCrLf & " ,b.cumamountdr" & AppendColName("FX_LJ_JF")
            sql = sql & vbCrLf & " ,b.cumamountcr	" & AppendColName("FX_LJ_DF")
            sql = sql & vbCrLf & " ,b.cumorigamountdr" & AppendColName("FX_LJ_JF_WB")
            sql = sql & vbCrLf & " ,b.cumorigamountcr" & AppendColName("FX_LJ_DF_WB")
            sql = sql & vbCrLf & " ,b.cumquantitydr" & AppendColName("FX_LJ_JF_SL")
            sql = sql & vbCrLf & " ,b.cumquantitycr" & AppendColName("FX_LJ_DF_SL")
            sql = sql & vbCrLf & " from GL_AccountPeriodBegin b "
            sql = sql & vbCrLf & " left join AA_Account a on b.idaccountDTO=a.id"
            sql = sql & vbCrLf & " left join AA_Unit u on a.idUnit=u.id"
            ' Currency is matched by name here, whereas the journal part below matches it by id.
            sql = sql & vbCrLf & " left join AA_Currency c on b.currency=c.name"
            ' Reads the row item's UseMonth when its Year equals AcctInfo_UseYear, and period 1
            ' otherwise, plus period 0 in both cases. For example, UseMonth 4 in the start year
            ' selects periods 4 and 0.
            sql = sql & (vbCrLf & " where b.accountingyear=" & CurrentRowItem.Year & " and (b.accountingperiod=" & IIf(CurrentRowItem.Year = CurrentRowItem.AcctInfo_UseYear, CurrentRowItem.AcctInfo_UseMonth, 1) & " or b.accountingperiod=0)")
            sql = sql & vbCrLf & " union all "
            ' Part two has seventeen columns that line up with part one by position: journal rows
            ' carrying any auxiliary dimension, with each dimension's code in its own slot.
            sql = sql & vbCrLf & " select a.code	"
            sql = sql & vbCrLf & " ,d.code,p.code,c.code,i.code,proj.code"
            ' Balance is (opening debit + opening credit) + (debit - credit): opening debit 100,
            ' opening credit 0, debit 30 and credit 10 give 120. Quantity and original-currency
            ' amounts follow the same formula.
            sql = sql & vbCrLf & " ,(isnull(periodBeginAmountDr,0)+isnull(periodBeginAmountCr,0))+(isnull(amountDr,0)-isnull(amountCr,0))"
            sql = sql & vbCrLf & " ,(isnull(periodBeginQuantityDr,0)+isnull(periodBeginQuantityCr,0))+(isnull(QuantityDr,0)-isnull(QuantityCr,0))"
            sql = sql & vbCrLf & " ,cur.code"
            sql = sql & vbCrLf & " ,cur.name"
            sql = sql & vbCrLf & " ,(isnull(periodBeginOrigAmountDr,0)+isnull(periodBeginOrigAmountCr,0))+(isnull(OrigamountDr,0)-isnull(OrigamountCr,0))"
            ' The plain debit and credit figures fill the cumulative columns named in part one.
            sql = sql & vbCrLf & " ,isnull(amountDr,0)	"
            sql = sql & vbCrLf & " ,isnull(amountCr,0)"
            sql = sql & vbCrLf & " ,isnull(OrigamountDr,0)	"
            sql = sql & vbCrLf & " ,isnull(OrigamountCr,0)	"
            sql = sql & vbCrLf & " ,isnull(QuantityDr,0)	"
            sql = sql & vbCrLf & " ,isnull(QuantityCr,0)"
            sql = sql & vbCrLf & " from GL_Journal b "
            sql = sql & vbCrLf & " left join AA_Account a on b.idaccount=a.id"
            sql = sql & vbCrLf & " left join AA_Department d on b.idauxAccDepartment=d.id"
            sql = sql & vbCrLf & " left join AA_Person p on b.idauxAccPerson=p.id"
            ' One join serves customer and supplier: a journal row matches the partner referenced
            ' by either id, so both land in slot 3, and a row whose two ids point to different
            ' partners yields two result rows.
            sql = sql & vbCrLf & " left join (select * from AA_Partner ) c on (b.idauxAccCustomer=c.id or b.idauxAccSupplier=c.id)"
            sql = sql & vbCrLf & " left join AA_Inventory i on b.idauxAccInventory=i.id "
            sql = sql & vbCrLf & " left join AA_Project proj on b.idauxAccProject=proj.id"
            sql = sql & vbCrLf & " left join AA_Currency cur on b.idcurrency =cur.id"
            sql = sql & vbCrLf & " where 1=1"
            ' isnull(...,-1)<>-1 keeps a row when at least one auxiliary id is non-null and not
            ' -1, so rows without any dimension stay out of this part.
            sql = sql & vbCrLf & " and (isnull(b.idauxAccDepartment,-1)<>-1"
            sql = sql & vbCrLf & " 	or isnull(b.idauxAccInventory,-1)<>-1"
            sql = sql & vbCrLf & " 	or isnull(b.idauxAccCustomer,-1)<>-1"
            sql = sql & vbCrLf & " 	or isnull(b.idauxAccSupplier,-1)<>-1"
            sql = sql & vbCrLf & " 	or isnull(b.idauxAccPerson,-1)<>-1"
            sql = sql & vbCrLf & " 	or isnull(b.idauxAccProject,-1)<>-1 )"
            ' Only journal rows of the row item's year with currentperiod 0 are read.
            sql = sql & vbCrLf & " and b.year=" & CurrentRowItem.Year & " and b.currentperiod=0"
            ' order by 1 sorts the whole union by account code.
            sql = sql & vbCrLf & "   order by 1"
        Else
            ' AccountdirectionIsInt branch: four columns per row, namely account code, a single
            ' project code, balance and a zero quantity.
            If CurrentRowItem.ExpPara("AccountdirectionIsInt") = True Then
                sql = "select b.code" & AppendColName("AcctCode")
                sql = sql & vbCrLf & " ,''" & AppendColName("ProjCode1")
                sql = sql & vbCrLf & " ,isnull(sum(a.NCYE),0)" & AppendColName("BegBal")
                sql = sql & vbCrLf & " ,0" & AppendColName("BegQty")
                sql = sql & vbCrLf & " from ( "
                ' The innermost query sums opening debit and credit per account code for BegPeriod
                ' and Year; this level keeps the debit sum when direction is 652 and the credit
                ' sum otherwise.
                sql = sql & vbCrLf & "       select a.科目代码 as KMDM"
                sql = sql & vbCrLf & "       ,a.科目名称 as KMMC"
                sql = sql & vbCrLf & "       ,case when a.direction=652 then isnull(sum(a.借方余额),0) else isnull(SUM(a.贷方余额),0) end as NCYE,0 as NCSL"
                sql = sql & vbCrLf & "       ,a.direction "
                sql = sql & vbCrLf & "       from (select a.idaccount as ID,b.code as 科目代码,b.name as 科目名称"
                sql = sql & vbCrLf & "       ,isnull(a.periodBeginAmountDr,0) as 借方余额,isnull(a.periodBeginAmountCr,0) as 贷方余额,a.direction "
                sql = sql & vbCrLf & "       from GL_Journal a "
                sql = sql & vbCrLf & "       right join AA_Account b on a.idaccount=b.id "
                sql = sql & vbCrLf & "       where a.currentperiod=" & CurrentRowItem.BegPeriod
                sql = sql & vbCrLf & "       and a.Year=" & CurrentRowItem.Year
                sql = sql & vbCrLf & "   ) a group by a.科目代码,a.科目名称,a.direction) a "
                ' Rolls balances up the code tree: each account of the year collects the balances
                ' of every code starting with its own. With 112201 at 50 and 112202 at 30, account
                ' 1122 gets 80 while each child keeps its own figure. Accounts without journal
                ' rows get 0 from isnull.
                sql = sql & vbCrLf & "   right join AA_Account b on a.KMDM like b.code+'%' and b.accountingyear=" & CurrentRowItem.Year
                sql = sql & vbCrLf & "   group by b.code "
                sql = sql & vbCrLf & " union all "
                ' Part two: one row per account and customer, giving debit minus credit, with each
                ' side multiplied by +1 when direction is 652 and by -1 otherwise; a credit of 40
                ' with another direction gives 0 - (40 x -1) = 40.
                sql = sql & vbCrLf & "   select distinct b.code"
                sql = sql & vbCrLf & "   ,isnull(c.code,'') as XMDM1"
                sql = sql & vbCrLf & "   ,sum(isnull(a.periodBeginAmountDr,0)*(case when a.direction=652 then 1 else -1 end))-sum(ISNULL(a.periodBeginAmountCr,0)*(case when a.direction=652 then 1 else -1 end))"
                sql = sql & vbCrLf & "   ,0 "
                sql = sql & vbCrLf & "   from GL_Journal a "
                sql = sql & vbCrLf & "   left join AA_Account b on a.idaccount=b.id "
                sql = sql & vbCrLf & "   left join AA_Partner c on a.idauxAccCustomer=c.id "
                ' Only journal rows with a customer id contribute; supplier ids play no part in
                ' this variant.
                sql = sql & vbCrLf & "   where a.idauxAccCustomer is not null "
                sql = sql & vbCrLf & "   and a.currentperiod=" & CurrentRowItem.BegPeriod
                sql = sql & vbCrLf & "   and a.Year=" & CurrentRowItem.Year
                sql = sql & vbCrLf & "   group by b.code,c.code"
                sql = sql & vbCrLf & " order by 1,2"
            Else
                ' Default branch: nine columns with six project code slots, of which slot 6 is
                ' always empty.
                sql = "select b.code" & AppendColName("AcctCode")
                sql = sql & vbCrLf & " ,''" & AppendColName("ProjCode1")
                sql = sql & vbCrLf & " ,''" & AppendColName("ProjCode2")
                sql = sql & vbCrLf & " ,''" & AppendColName("ProjCode3")
                sql = sql & vbCrLf & " ,''" & AppendColName("ProjCode4")
                sql = sql & vbCrLf & " ,''" & AppendColName("ProjCode5")
                sql = sql & vbCrLf & " ,''" & AppendColName("ProjCode6")
                sql = sql & vbCrLf & " ,isnull(sum(a.NCYE),0)" & AppendColName("BegBal")
                sql = sql & vbCrLf & " ,0 " & AppendColName("BegQty")
                sql = sql & vbCrLf & " from  ( "
                sql = sql & vbCrLf & "       select a.科目代码 as KMDM"
                sql = sql & vbCrLf & "       ,a.科目名称 as KMMC"
                ' Same roll-up as the branch above, except that direction is matched against a
                ' fixed text value and the outer join to AA_Account carries no year condition.
                sql = sql & vbCrLf & "       ,case when a.direction='BCB904BB-5154-4B1F-8A46-6ECAF2BE4E12' then isnull(sum(a.借方余额),0) else isnull(SUM(a.贷方余额),0) end as NCYE,0 as NCSL"
                sql = sql & vbCrLf & "       ,a.direction from (select a.idaccount as ID,b.code as 科目代码,b.name as 科目名称,isnull(a.periodBeginAmountDr,0) as 借方余额,isnull(a.periodBeginAmountCr,0) as 贷方余额,a.direction "
                sql = sql & vbCrLf & "       from GL_Journal a "
                sql = sql & vbCrLf & "       right join AA_Account b on a.idaccount=b.id "
                sql = sql & vbCrLf & "       where a.currentperiod=" & CurrentRowItem.BegPeriod
                sql = sql & vbCrLf & "       and a.Year=" & CurrentRowItem.Year
                sql = sql & vbCrLf & "       ) a group by a.科目代码,a.科目名称,a.direction) a "
                sql = sql & vbCrLf & "       right join AA_Account b on a.KMDM like b.code+'%' group by b.code "
                sql = sql & vbCrLf & " union all "
                ' Each following member fills one slot from one dimension: department in slot 1,
                ' person 2, partner 3, inventory 4 and project 5. Amounts are abs(sum of debit -
                ' sum of credit), so debit 0 and credit 70 give 70, without a sign.
                sql = sql & vbCrLf & "   select b.code as KMDM, c.code as XMDM1, '' as XMDM2,'' as XMDM3,'' as XMDM4,'' as XMDM5,'' as XMDM6,abs(sum(isnull(a.periodBeginAmountDr,0))-sum(ISNULL(a.periodBeginAmountCr,0))),0 from GL_Journal a "
                sql = sql & vbCrLf & "   left join AA_Account b on a.idaccount=b.id "
                sql = sql & vbCrLf & "   left join AA_Department c on a.idauxAccDepartment=c.id "
                sql = sql & vbCrLf & "   where a.idauxAccDepartment is not null "
                sql = sql & vbCrLf & "   and a.currentperiod=" & CurrentRowItem.BegPeriod
                sql = sql & vbCrLf & "   and a.Year=" & CurrentRowItem.Year
                sql = sql & vbCrLf & "   group by b.code,c.code "
                sql = sql & vbCrLf & " union all "
                sql = sql & vbCrLf & "   select b.code,'' as XMDM1,c.code as XMDM2,'' as XMDM3,'' as XMDM4,'' as XMDM5,'' as XMDM6, abs(sum(isnull(a.periodBeginAmountDr,0))-sum(ISNULL(a.periodBeginAmountCr,0))),0 from GL_Journal a left join AA_Account b on a.idaccount=b.id left join AA_Person c on a.idauxAccPerson=c.id "
                sql = sql & vbCrLf & "   where a.idauxAccPerson is not null "
                sql = sql & vbCrLf & "   and a.currentperiod=" & CurrentRowItem.BegPeriod
                sql = sql & vbCrLf & "   and a.Year=" & CurrentRowItem.Year
                sql = sql & vbCrLf & "   group by b.code,c.code "
                sql = sql & vbCrLf & " union all "
                sql = sql & vbCrLf & "   select distinct b.code,'' as XMDM1,'' as XMDM2,isnull(c.code,'') as XMDM3,'' as XMDM4,'' as XMDM5,'' as XMDM6, abs(sum(isnull(a.periodBeginAmountDr,0))-sum(ISNULL(a.periodBeginAmountCr,0))),0 from GL_Journal a "
                sql = sql & vbCrLf & "   left join AA_Account b on a.idaccount=b.id "
                ' Customer and supplier share slot 3 through a join on either id; isnull turns an
                ' unmatched partner into an empty code.
                sql = sql & vbCrLf & "   left join (select * from AA_Partner ) c on a.idauxAccCustomer=c.id or a.idauxAccSupplier= c.id"
                sql = sql & vbCrLf & "   where (a.idauxAccCustomer is not null  or a.idauxAccSupplier is not null) "
                sql = sql & vbCrLf & "   and a.currentperiod=" & CurrentRowItem.BegPeriod
                sql = sql & vbCrLf & "   and a.Year=" & CurrentRowItem.Year
                sql = sql & vbCrLf & "   group by b.code,c.code "
                sql = sql & vbCrLf & " union all "
                sql = sql & vbCrLf & "   select b.code,'' as XMDM1,'' as XMDM2,'' as XMDM3,c.code as XMDM4,'' as XMDM5,'' as XMDM6, abs(sum(isnull(a.periodBeginAmountDr,0))-sum(ISNULL(a.periodBeginAmountCr,0))),0 from GL_Journal a "
                sql = sql & vbCrLf & "   left join AA_Account b on a.idaccount=b.id "
                sql = sql & vbCrLf & "   left join AA_Inventory c on a.idauxAccInventory=c.id "
                sql = sql & vbCrLf & "   where a.idauxAccInventory is not null "
                sql = sql & vbCrLf & "   and a.Year=" & CurrentRowItem.Year
                sql = sql & vbCrLf & "   and a.currentperiod=" & CurrentRowItem.BegPeriod
                sql = sql & vbCrLf & "   group by b.code,c.code "
                sql = sql & vbCrLf & " union all "
                sql = sql & vbCrLf & "   select b.code,'' as XMDM1,'' as XMDM2,'' as XMDM3,'' as XMDM4,c.code as XMDM5,''as XMDM6, abs(sum(isnull(a.periodBeginAmountDr,0))-sum(ISNULL(a.periodBeginAmountCr,0))),0 from GL_Journal a "
                sql = sql & vbCrLf & "   left join AA_Account b on a.idaccount=b.id "
                sql = sql & vbCrLf & "   left join AA_Project c on a.idauxAccProject=c.id "
                sql = sql & vbCrLf & "   where a.idauxAccProject is not null "
                sql = sql & vbCrLf & "   and a.Year=" & CurrentRowItem.Year
                sql = sql & vbCrLf & "   and a.currentperiod=" & CurrentRowItem.BegPeriod
                sql = sql & vbCrLf & "   group by b.code,c.code "
                ' This order by closes the last union member but sorts the whole union by account
                ' code.
                sql = sql & vbCrLf & "   order by 1"
            End If
        End If
        Return CurrentTransfer.TranData(sql)
    End Function
    ''' <summary>
    ''' Lists posted voucher lines for periods BegPeriod through EndPeriod, inclusive, of the row
    ''' item's year: one row per entry, joined with its journal record and the codes of its
    ''' auxiliary dimensions. VchGroup is always 1 and MakeUser always 'ADMIN'.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim sql As String = ""
        ' True unless INTType is false and AccountdirectionIsInt is true, so the INTType and
        ' default cases share this query and the Else part serves only the partner-only case.
        If Not (CBool(CurrentRowItem.ExpPara(INTType)) = False AndAlso CurrentRowItem.ExpPara("AccountdirectionIsInt") = True) Then
            sql = "select  null" & AppendColName("Flag")
            sql = sql & vbCrLf & ",a.voucherdate" & AppendColName("MakeDate")
            sql = sql & vbCrLf & ",a.accountingperiod " & AppendColName("IntPeriod")
            sql = sql & vbCrLf & ",1" & AppendColName("VchGroup")
            sql = sql & vbCrLf & ",a.code" & AppendColName("GroupNum")
            sql = sql & vbCrLf & ",isnull(a.attachedvouchernum,0)" & AppendColName("AttachmentCount")
            sql = sql & vbCrLf & ",c.code" & AppendColName("AcctCode")
            ' A dimension code is emitted only when the account has that flag set; otherwise the
            ' slot is empty even if the journal row references an item.
            sql = sql & vbCrLf & ",(case when c.isauxaccdepartment=1 then e.code else '' end) " & AppendColName("ProjCode1")
            sql = sql & vbCrLf & ",(case when c.isauxaccperson=1 then f.code else '' end) " & AppendColName("ProjCode2")
            ' Slot 3 takes the customer code when the customer flag is set, and the supplier code
            ' only when it is not.
            sql = sql & vbCrLf & ",(case when c.isauxacccustomer=1 then g.code else (case when c.isauxaccsupplier=1 then h.code else '' end) end) " & AppendColName("ProjCode3")
            sql = sql & vbCrLf & ",(case when c.isauxaccinventory=1 then i.code else '' end) " & AppendColName("ProjCode4")
            sql = sql & vbCrLf & ",(case when c.isauxaccproject=1 then j.Code else '' end) " & AppendColName("ProjCode5")
            sql = sql & vbCrLf & ",b.summary" & AppendColName("Summary")
            sql = sql & vbCrLf & ",isnull(b.amountdr,0)" & AppendColName("DebitBal")
            sql = sql & vbCrLf & ",ISNULL(b.amountcr,0)" & AppendColName("CreditBal")
            sql = sql & vbCrLf & ",ISNULL(b.quantitydr,0)" & AppendColName("DebitQty")
            sql = sql & vbCrLf & ",ISNULL(b.quantitycr,0)" & AppendColName("CreditQty")
            sql = sql & vbCrLf & ",'ADMIN'" & AppendColName("MakeUser")
            ' State is 1 for lines of vouchers whose SourceType is 'Trans', unless the summary
            ' equals the one fixed text, and 0 for all other lines.
            sql = sql & vbCrLf & " ,case when (a.SourceType='Trans' and b.summary<>'结转汇兑损益') then 1 else 0 end " & AppendColName("FX_VchState")
            sql = sql & vbCrLf & ",curr.code" & AppendColName("FX_CurNO")
            sql = sql & vbCrLf & ",curr.name" & AppendColName("FX_CurName")
            sql = sql & vbCrLf & ",b.exchangerate" & AppendColName("FX_Rate")
            sql = sql & vbCrLf & ",unit.name" & AppendColName("FX_UnitID")
            sql = sql & vbCrLf & ",b.price" & AppendColName("FX_Price")
            ' The original-currency amount follows the side that carries a value: debit 0 and
            ' credit 500 with an original credit of 80 give 80.
            sql = sql & vbCrLf & ",case when isnull(b.amountdr,0)<>0  then isnull(b.origamountdr,0) else isnull(b.origamountcr,0) end " & AppendColName("FX_Amount_s")
            sql = sql & vbCrLf & " from GL_Doc a left join GL_Entry b on a.id=b.idDocDTO "
            sql = sql & vbCrLf & "left join AA_Account c on b.idaccount=c.id "
            ' Joined by entry id only; the d.ispost filter below drops entries without a posted
            ' journal row.
            sql = sql & vbCrLf & "left join GL_Journal d on b.id=d.entryid "
            sql = sql & vbCrLf & "left join AA_Department e on d.idauxAccDepartment=e.id "
            sql = sql & vbCrLf & "left join AA_Person f on d.idauxAccPerson=f.id "
            sql = sql & vbCrLf & "left join AA_Partner g on d.idauxAccCustomer=g.id "
            sql = sql & vbCrLf & "left join AA_Partner h on d.idauxAccSupplier=h.id "
            sql = sql & vbCrLf & "left join AA_Inventory i on d.idauxAccInventory=i.id "
            sql = sql & vbCrLf & "left join AA_Project j on d.idauxAccProject=j.id "
            sql = sql & vbCrLf & "left join AA_Unit unit on b.idUnit =unit.id "
            sql = sql & vbCrLf & "left join AA_Currency curr on b.idcurrency=curr.id  "
            sql = sql & vbCrLf & "where  d.ispost=1 and a.accountingperiod between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod & " "
            sql = sql & vbCrLf & " and a.accountingyear=" & CurrentRowItem.Year
            ' Sorts by period, then the constant group, then voucher code.
            sql = sql & vbCrLf & "order by 3,4,5"
        Else
            ' Partner-only variant: no state column, and only the customer code, in slot 3.
            If CurrentRowItem.ExpPara("AccountdirectionIsInt") = True Then
                sql = "select null" & AppendColName("Flag")
                sql = sql & vbCrLf & ",a.voucherdate" & AppendColName("MakeDate")
                sql = sql & vbCrLf & ",a.accountingperiod" & AppendColName("IntPeriod")
                sql = sql & vbCrLf & ",1" & AppendColName("VchGroup")
                sql = sql & vbCrLf & ",a.code" & AppendColName("GroupNum")
                sql = sql & vbCrLf & ",isnull(a.attachedvouchernum,0)" & AppendColName("AttachmentCount")
                sql = sql & vbCrLf & ",c.code" & AppendColName("AcctCode")
                sql = sql & vbCrLf & ",(case when c.isauxacccustomer=1 then g.code else '' end)" & AppendColName("ProjCode3")
                sql = sql & vbCrLf & ",b.summary" & AppendColName("Summary")
                sql = sql & vbCrLf & ",isnull(b.amountdr,0)" & AppendColName("DebitBal")
                sql = sql & vbCrLf & ",ISNULL(b.amountcr,0)" & AppendColName("CreditBal")
                sql = sql & vbCrLf & ",ISNULL(b.quantitydr,0)" & AppendColName("DebitQty")
                sql = sql & vbCrLf & ",ISNULL(b.quantitycr,0)" & AppendColName("CreditQty")
                sql = sql & vbCrLf & ",'ADMIN' " & AppendColName("MakeUser")
                sql = sql & vbCrLf & ",curr.code" & AppendColName("FX_CurNO")
                sql = sql & vbCrLf & ",curr.name" & AppendColName("FX_CurName")
                sql = sql & vbCrLf & ",b.exchangerate" & AppendColName("FX_Rate")
                sql = sql & vbCrLf & ",unit.name" & AppendColName("FX_UnitID")
                sql = sql & vbCrLf & ",b.price" & AppendColName("FX_Price")
                sql = sql & vbCrLf & ",case when isnull(b.amountdr,0)<>0  then isnull(b.origamountdr,0) else isnull(b.origamountcr,0) end " & AppendColName("FX_Amount_s")
                sql = sql & vbCrLf & "from GL_Doc a "
                sql = sql & vbCrLf & "left join GL_Entry b on a.id=b.idDocDTO "
                sql = sql & vbCrLf & "left join AA_Account c on b.idaccount=c.id "
                ' Besides the entry id, the journal join requires matching period, year, date and
                ' document number.
                sql = sql & vbCrLf & "left join GL_Journal d on b.id=d.entryid and d.currentperiod=a.accountingperiod " & _
                    " and  d.year=a.accountingyear and d.madedate=a.voucherdate and d.docno=a.code "
                sql = sql & vbCrLf & "left join AA_Partner g on d.idauxAccCustomer=g.id "
                sql = sql & vbCrLf & "left join AA_Unit unit on b.idUnit =unit.id "
                sql = sql & vbCrLf & "left join AA_Currency curr on b.idcurrency=curr.id  "
                sql = sql & vbCrLf & "where d.ispost=1 and  a.accountingperiod between " & CurrentRowItem.BegPeriod & " and " & CurrentRowItem.EndPeriod & " "
                sql = sql & vbCrLf & " and a.accountingyear=" & CurrentRowItem.Year
                ' Voucher date is the last sort key, after period, group and code.
                sql = sql & vbCrLf & "order by 3,4,5,2"
            End If
        End If

        Return CurrentTransfer.TranData(sql)

    End Function
End Class
