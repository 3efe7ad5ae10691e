Imports System
Imports System.Collections.Generic
Imports System.Xml.Serialization

''' <summary>
''' One account-set row. FYear is a string here but an Integer in voucherrow.
''' </summary>
Public Class ztxxrow
  Private mFCode As String
  Public Property FCode() As String
    Get
      Return mFCode
    End Get
    Set(ByVal value As String)
      ' Value and value name the same parameter because Visual Basic identifiers ignore case, so
      ' each setter stores its argument.
      mFCode = Value
    End Set
  End Property

  Private mFName As String
  Public Property FName() As String
    Get
      Return mFName
    End Get
    Set(ByVal value As String)
      mFName = Value
    End Set
  End Property
  Private mFYear As String
  Public Property FYear() As String
    Get
      Return mFYear
    End Get
    Set(ByVal value As String)
      mFYear = Value
    End Set
  End Property
  Private mFDataBase As String
  Public Property FDataBase() As String
    Get
      Return mFDataBase
    End Get
    Set(ByVal value As String)
      mFDataBase = Value
    End Set
  End Property

  ''' <summary>
  ''' XmlSerializer needs a public parameterless constructor to build one ztxxrow for each Row
  ''' element it reads.
  ''' </summary>
  Sub New()
  End Sub
End Class
''' <summary>
''' Serializes as &lt;item&gt;&lt;ztxx&gt;&lt;Row&gt;…&lt;/Row&gt;&lt;/ztxx&gt;&lt;/item&gt;.
''' </summary>
<XmlRoot("item")> _
Public Class ztxx
  ''' <summary>
  ''' Row starts as Nothing. While it stays Nothing, serializing writes no ztxx element, and reading
  ''' XML without one leaves it Nothing, so callers must check before iterating.
  ''' </summary>
  <XmlArrayItem("Row")> _
  <XmlArray("ztxx")> _
  Public Row As List(Of ztxxrow)
End Class
