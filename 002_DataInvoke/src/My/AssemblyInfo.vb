Imports System.Runtime.InteropServices

' BalanceService is a COM server: its types are visible to COM clients, which create it as
' DataInvoke.BalanceService.
<Assembly: ComVisible(True)>
