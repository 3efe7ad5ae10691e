''' <summary>
''' Holds the request parameters that XmlCommand.ReadParameter fills from an XML string, one
''' property per tag read. Every property is a plain field wrapper with no checks. The constructor
''' gives each field a non-Nothing starting value, so a request missing a tag still leaves usable
''' defaults. ParameterReult beside it only holds the two key names used for results.
''' </summary>
Class ParameterInput


  Private msofttype As String
  Private msoftcode As String
  Private mdbfile As String
  Private mdbserver As String
  Private mdbuser As String
  Private mdbpass As String
  Private mztdm As String
  Private mkmjc As Integer
  Private mkjqj As String
  ''' <summary>
  ''' Filled from every non-blank kmcode tag with duplicates removed, or left empty.
  ''' </summary>
  Private mLstCFLKM As List(Of String)
  Private mqyid As String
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
  Public Property dbfile() As String
    Get
      Return mdbfile
    End Get
    Set(ByVal value As String)
      mdbfile = value
    End Set
  End Property
  Public Property dbserver() As String
    Get
      Return mdbserver
    End Get
    Set(ByVal value As String)
      mdbserver = value
    End Set
  End Property
  Public Property dbuser() As String
    Get
      Return mdbuser
    End Get
    Set(ByVal value As String)
      mdbuser = value
    End Set
  End Property
  Public Property dbpass() As String
    Get
      Return mdbpass
    End Get

    Set(ByVal value As String)
      mdbpass = value
    End Set
  End Property
  Public Property ztdm() As String
    Get
      Return mztdm
    End Get
    Set(ByVal value As String)
      mztdm = value
    End Set
  End Property
  Public Property kmjc() As Integer
    Get
      Return mkmjc
    End Get
    Set(ByVal value As Integer)
      mkmjc = value
    End Set
  End Property
  Public Property kjqj() As String
    Get
      Return mkjqj
    End Get
    Set(ByVal value As String)
      mkjqj = value
    End Set
  End Property

  Public Property LstCFLKM() As List(Of String)
    Get
      Return mLstCFLKM
    End Get
    Set(ByVal value As List(Of String))
      mLstCFLKM = value
    End Set
  End Property
  Public Property qyid() As String
    Get
      Return mqyid
    End Get
    Set(ByVal value As String)
      mqyid = value
    End Set
  End Property

  Public Sub New()

    ' The list is created here so callers can add to LstCFLKM or loop over it without a Nothing
    ' check.
    mLstCFLKM = New List(Of String)()
    msofttype = ""
    msoftcode = ""
    mdbfile = ""
    mdbserver = ""
    mdbuser = ""
    mdbpass = ""
    mztdm = ""
    mkmjc = 0
    ' An Integer 0 is assigned to a String field here, so kjqj starts as the text "0", not as an
    ' empty string.
    mkjqj = 0
    mqyid = ""
  End Sub
End Class
''' <summary>
''' Only constant key names; the class has no instance state.
''' </summary>
Class ParameterReult
  Public Const resultcode As String = "resultcode"
  Public Const errormsg As String = "errormsg"
End Class
