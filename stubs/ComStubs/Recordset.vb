' Stand-in for the COM object "ADODB.Recordset" (ADO), which does not exist outside Windows.
' The plug-ins (GrandNG*.vb) only create it and set CursorLocation = 3 (adUseClient); the data
' itself is read through Core.DataProvider, so this holds the one property and nothing more.
Imports System.Runtime.InteropServices

<ProgId("ADODB.Recordset")> _
Public Class Recordset

#Region "Common"
    Private mCursorLocation As Integer = 2
#End Region

    ''' <summary>2 = adUseServer (ADO's default), 3 = adUseClient.</summary>
    Public Property CursorLocation() As Integer
        Get
            Return mCursorLocation
        End Get
        Set(ByVal value As Integer)
            mCursorLocation = value
        End Set
    End Property

End Class
