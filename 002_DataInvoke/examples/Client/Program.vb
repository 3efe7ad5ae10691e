Imports System.IO

''' <summary>
''' Does a COM client's part: creates BalanceService, calls the method named on the command line
''' with the XML request read from the file named after it, and prints the reply.
''' Usage: DataInvokeClient.exe getSoftWare | getAccounts|getAcct|getBalance|getVoucher request.xml
''' </summary>
Module Program

    Function Main(ByVal args() As String) As Integer
        If args.Length < 1 OrElse (args(0).ToLower <> "getsoftware" AndAlso args.Length < 2) Then
            Console.Error.WriteLine("usage: DataInvokeClient getSoftWare | getAccounts|getAcct|getBalance|getVoucher <request.xml>")
            Return 2
        End If

        Dim service As Object
        Try
            ' As a COM client does, by ProgID; where COM is missing the class is made directly.
            service = CreateObject("DataInvoke.BalanceService")
        Catch ex As Exception
            service = New DataInvoke.BalanceService()
        End Try

        Dim reply As String
        Select Case args(0).ToLower
            Case "getsoftware"
                reply = service.getSoftWare()
            Case "getaccounts"
                reply = service.getAccounts(File.ReadAllText(args(1)))
            Case "getacct"
                reply = service.getAcct(File.ReadAllText(args(1)))
            Case "getbalance"
                reply = service.getBalance(File.ReadAllText(args(1)))
            Case "getvoucher"
                reply = service.getVoucher(File.ReadAllText(args(1)))
            Case Else
                Console.Error.WriteLine("unknown method: " & args(0))
                Return 2
        End Select
        Console.WriteLine(reply)
        Return 0
    End Function

End Module
