' Declares the COM-visible string-in, string-out calls; the fixed Guid and DispIds keep callers
' bound to each method.
Imports System.Runtime.InteropServices
Imports System

<Guid("063942E9-53F5-410F-A3C9-94AAE62AD9D7")> _
Public Interface IBalanceService
  '获取控制台所有科目
  <DispId(1)> _
  Function getAccounts(ByVal str As String) As String
  '获取控制台某个科目
  <DispId(2)> _
  Function getAcct(ByVal str As String) As String
  '获取某个科目的余额
  <DispId(3)> _
  Function getBalance(ByVal str As String) As String
  '获取凭证汇总信息
  <DispId(4)> _
  Function getVoucher(ByVal str As String) As String
  '获取控制台所有软件
  <DispId(5)> _
  Function getSoftWare() As String
End Interface
