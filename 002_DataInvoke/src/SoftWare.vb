' Defines the shapes that XmlSerializer turns into XML answers. SoftWare wraps a list of
' SoftWarerow items, and voucher wraps a list of voucherrow items, each of which can carry its own
' FZHSItem list. Both roots serialize as an item element, e.g.
' <item><SoftWare><Row>…</Row></SoftWare></item> for SoftWare and
' <item><voucher><Row>…</Row></voucher></item> for voucher. Each public read/write property
' becomes a child element named after the property. XmlCommand.GetXml is the serializer for these
' types.
Imports System
Imports System.Collections.Generic
Imports System.Xml.Serialization

Public Class SoftWarerow
  ''' <summary>
  ''' XmlSerializer needs a public parameterless constructor to handle this type.
  ''' </summary>
  Sub New()
  End Sub
  Private msofttype As String
  Private msoftcode As String
  Private msoftname As String
  Public Property softtype() As String
    Get
      Return msofttype
    End Get
    Set(ByVal value As String)
      msofttype = value
    End Set
  End Property

  Public Property softcode() As String
    Get
      Return msoftcode
    End Get
    Set(ByVal value As String)
      msoftcode = value
    End Set
  End Property
  Public Property softname() As String
    Get
      Return msoftname
    End Get
    Set(ByVal value As String)
      msoftname = value
    End Set
  End Property

End Class

''' <summary>
''' The item root name is the same as voucher's, so the XML root alone does not show which type was
''' sent.
''' </summary>
<XmlRoot("item")> _
Public Class SoftWare
  ''' <summary>
  ''' Each list entry is written as a Row element inside a SoftWare element.
  ''' </summary>
  <XmlArray("SoftWare")> _
  <XmlArrayItem("Row")> _
  Public Row As List(Of SoftWarerow)
  Sub New()
  End Sub
End Class


''' <summary>
''' Every property becomes its own child element of a Row. Numeric properties left unset are written
''' as 0.
''' </summary>
Public Class voucherrow
  Private mFVchDate As String
  Public Property FVchDate() As String

    Get
      Return mFVchDate
    End Get
    Set(ByVal value As String)
      mFVchDate = value
    End Set
  End Property

  Private mFYear As Integer
  Public Property FYear() As Integer
    Get
      Return mFYear
    End Get
    Set(ByVal value As Integer)
      mFYear = value
    End Set
  End Property

  Private mFperdNumber As Integer
  Public Property FperdNumber() As Integer
    Get
      Return mFperdNumber
    End Get
    Set(ByVal value As Integer)
      mFperdNumber = value
    End Set
  End Property

  Private mFVchtypeName As String
  Public Property FVchtypeName() As String
    Get
      Return mFVchtypeName
    End Get
    Set(ByVal value As String)
      mFVchtypeName = value
    End Set
  End Property


  Private mFVchNO As String
  Public Property FVchNO() As String
    Get
      Return mFVchNO
    End Get
    Set(ByVal value As String)
      mFVchNO = value
    End Set
  End Property

  Private mFAttachMents As Integer
  Public Property FAttachMents() As Integer
    Get
      Return mFAttachMents
    End Get
    Set(ByVal value As Integer)
      mFAttachMents = value
    End Set
  End Property

  Private mFBillerName As String
  Public Property FBillerName() As String
    Get
      Return mFBillerName
    End Get
    Set(ByVal value As String)
      mFBillerName = value
    End Set
  End Property

#Region "分录"
  Private mFVchRowId As String
  Public Property FVchRowId() As String
    Get
      Return mFVchRowId
    End Get
    Set(ByVal value As String)
      mFVchRowId = value
    End Set
  End Property

  Private mFVchInfo As String
  Public Property FVchInfo() As String
    Get
      Return mFVchInfo
    End Get
    Set(ByVal value As String)
      mFVchInfo = value
    End Set
  End Property

  Private mFAcctID As String
  Public Property FAcctID() As String
    Get
      Return mFAcctID
    End Get
    Set(ByVal value As String)
      mFAcctID = value
    End Set
  End Property

  Private mFAcctName As String
  Public Property FAcctName() As String
    Get
      Return mFAcctName
    End Get
    Set(ByVal value As String)
      mFAcctName = value
    End Set
  End Property

  ''' <summary>
  ''' The Double properties are written by XmlSerializer in invariant culture, so a decimal point is
  ''' always a dot.
  ''' </summary>
  Private mFRate As Double
  Public Property FRate() As Double
    Get
      Return mFRate
    End Get
    Set(ByVal value As Double)
      mFRate = value
    End Set
  End Property

  Private mFUnitID As String
  Public Property FUnitID() As String
    Get
      Return mFUnitID
    End Get
    Set(ByVal value As String)
      mFUnitID = value
    End Set
  End Property

  Private mFPrice As Double
  Public Property FPrice() As Double
    Get
      Return mFPrice
    End Get
    Set(ByVal value As Double)
      mFPrice = value
    End Set
  End Property

  Private mFDQty As Double
  Public Property FDQty() As Double
    Get
      Return mFDQty
    End Get
    Set(ByVal value As Double)
      mFDQty = value
    End Set
  End Property

  Private mFDAmount_s As Double
  Public Property FDAmount_s() As Double
    Get
      Return mFDAmount_s
    End Get
    Set(ByVal value As Double)
      mFDAmount_s = value
    End Set
  End Property

  Private mFDAmount_n As Double
  Public Property FDAmount_n() As Double
    Get
      Return mFDAmount_n
    End Get
    Set(ByVal value As Double)
      mFDAmount_n = value
    End Set
  End Property

  Private mFCQty As Double
  Public Property FCQty() As Double
    Get
      Return mFCQty
    End Get
    Set(ByVal value As Double)
      mFCQty = value
    End Set
  End Property

  Private mFCAmount_s As Double
  Public Property FCAmount_s() As Double
    Get
      Return mFCAmount_s
    End Get
    Set(ByVal value As Double)
      mFCAmount_s = value
    End Set
  End Property

  Private mFCAmount_n As Double
  Public Property FCAmount_n() As Double
    Get
      Return mFCAmount_n
    End Get
    Set(ByVal value As Double)
      mFCAmount_n = value
    End Set
  End Property

  Private mFlogic As Integer
  Public Property Flogic() As Integer
    Get
      Return mFlogic
    End Get
    Set(ByVal value As Integer)
      mFlogic = value
    End Set
  End Property


#End Region
  ''' <summary>
  ''' Stays Nothing unless set; when set, its entries are written as Row elements under FZHS inside
  ''' this voucher row.
  ''' </summary>
  Private mFZHS As List(Of FZHSItem)
  <XmlArray("FZHS")> _
  <XmlArrayItem("Row")> _
  Public Property FZHS() As List(Of FZHSItem)
    Get
      Return mFZHS
    End Get
    Set(ByVal value As List(Of FZHSItem))
      mFZHS = value
    End Set
  End Property

End Class
''' <summary>
''' A flat three-string entry serialized as a Row under FZHS, with one child element per property.
''' </summary>
Public Class FZHSItem
  Private mFZHSNum As String
  Public Property FZHSNum() As String
    Get
      Return mFZHSNum
    End Get
    Set(ByVal value As String)
      mFZHSNum = value
    End Set
  End Property

  Private mFZHSNO As String
  Public Property FZHSNO() As String
    Get
      Return mFZHSNO
    End Get
    Set(ByVal value As String)
      mFZHSNO = value
    End Set
  End Property

  Private mFZHSName As String
  Public Property FZHSName() As String
    Get
      Return mFZHSName
    End Get
    Set(ByVal value As String)
      mFZHSName = value
    End Set
  End Property

End Class

''' <summary>
''' There is no explicit constructor here; the implicit parameterless one lets XmlSerializer handle
''' the type, and Row starts as Nothing.
''' </summary>
<XmlRoot("item")> _
Public Class voucher
  <XmlArrayItem("Row")> _
  <XmlArray("voucher")> _
  Public Row As List(Of voucherrow)
End Class
