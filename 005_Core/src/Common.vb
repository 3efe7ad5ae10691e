Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports Microsoft.Win32

Namespace Core

    ''' <summary>Helpers every plug-in calls, mostly without qualification.</summary>
    Public Module Common

#Region "Values"
        ''' <summary>
        ''' Converts a DB, cell or registry value to the kind DataType names. An empty value
        ''' (Nothing, DBNull, "") gives DefaultValue, or "" for text kinds and 0 for numeric kinds
        ''' when that is Nothing. Digits >= 0 rounds numbers (half away from zero), -1 keeps them.
        ''' </summary>
        Public Function FormatValue(ByVal Value As Object, Optional ByVal DataType As Integer = iDataFormat.String,
                                    Optional ByVal DefaultValue As Object = Nothing, Optional ByVal Digits As Integer = -1) As Object
            Dim empty As Boolean = Value Is Nothing OrElse TypeOf Value Is DBNull OrElse
                (TypeOf Value Is String AndAlso CStr(Value).Trim = "")
            Select Case DataType
                Case iDataFormat.Integer
                    If Not empty AndAlso IsNumeric(Value) Then
                        Try
                            Return CInt(Math.Round(CDec(Value), MidpointRounding.AwayFromZero))
                        Catch ex As OverflowException
                        End Try
                    End If
                    Return If(DefaultValue, 0)
                Case iDataFormat.Number
                    If Not empty AndAlso IsNumeric(Value) Then
                        Dim d As Double = CDbl(Value)
                        If Digits >= 0 AndAlso Not Double.IsNaN(d) AndAlso Not Double.IsInfinity(d) AndAlso Math.Abs(d) < 1.0E+15 Then
                            d = CDbl(Math.Round(CDec(d), Digits, MidpointRounding.AwayFromZero))
                        End If
                        Return d
                    End If
                    Return If(DefaultValue, 0.0)
                Case iDataFormat.DateTime
                    Dim dte As DateTime
                    If Not empty AndAlso ToDate(Value, dte) Then Return dte
                    Return If(DefaultValue, DateTime.MinValue)
                Case iDataFormat.ShortDate
                    Dim dte As DateTime
                    If empty Then Return If(DefaultValue, "")
                    If ToDate(Value, dte) Then Return dte.ToString("yyyy-MM-dd")
                    Return CStr(Value).Trim
                Case Else
                    If empty Then Return If(DefaultValue, "")
                    If TypeOf Value Is DateTime Then Return CType(Value, DateTime).ToString("yyyy-MM-dd HH:mm:ss").Replace(" 00:00:00", "")
                    Return Convert.ToString(Value, CultureInfo.InvariantCulture).Trim
            End Select
        End Function

        Private Function ToDate(ByVal Value As Object, ByRef Result As DateTime) As Boolean
            If TypeOf Value Is DateTime Then
                Result = CType(Value, DateTime)
                Return True
            End If
            Dim s As String = Convert.ToString(Value, CultureInfo.InvariantCulture).Trim
            If DateTime.TryParseExact(s, New String() {"yyyy-MM-dd", "yyyy-M-d", "yyyyMMdd", "yyyy/M/d", "yyyy-MM-dd HH:mm:ss", "yyyy/M/d H:mm:ss", "yyyy-MM-ddTHH:mm:ss"},
                                      CultureInfo.InvariantCulture, DateTimeStyles.None, Result) Then Return True
            If IsDate(s) Then
                Result = CDate(s)
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' True for Nothing, DBNull, blank text, a DataTable without rows, a DataSet without tables,
        ''' an empty collection and a structure that still holds its default value.
        ''' </summary>
        Public Function CheckEmpty(ByVal Value As Object) As Boolean
            If Value Is Nothing OrElse TypeOf Value Is DBNull Then Return True
            If TypeOf Value Is String Then Return CStr(Value).Trim = ""
            If TypeOf Value Is DataTable Then Return CType(Value, DataTable).Rows.Count = 0
            If TypeOf Value Is DataSet Then Return CType(Value, DataSet).Tables.Count = 0
            If TypeOf Value Is ICollection Then Return CType(Value, ICollection).Count = 0
            Dim t As Type = Value.GetType()
            If t.IsValueType AndAlso Not t.IsPrimitive AndAlso Not t.IsEnum AndAlso t IsNot GetType(Decimal) AndAlso t IsNot GetType(DateTime) Then
                Return Value.Equals(Activator.CreateInstance(t))
            End If
            Return False
        End Function
#End Region

#Region "Dates"
        ''' <summary>First day of the period as yyyy-MM-dd (2015, 4 gives 2015-04-01). Mode is kept for the callers: both families want this same text.</summary>
        Public Function GetBegDate(ByVal Year As Integer, ByVal Period As Integer, Optional ByVal Mode As Integer = 0) As String
            Return New DateTime(Year, PeriodMonth(Period), 1).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Last day of the period as yyyy-MM-dd, the date only, so BETWEEN takes in the whole day.</summary>
        Public Function GetEndDate(ByVal Year As Integer, ByVal Period As Integer, Optional ByVal Mode As Integer = 0) As String
            Dim m As Integer = PeriodMonth(Period)
            Return New DateTime(Year, m, DateTime.DaysInMonth(Year, m)).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        End Function

        Private Function PeriodMonth(ByVal Period As Integer) As Integer
            ' An adjustment period past 12 belongs to December.
            Return Math.Min(Math.Max(Period, 1), 12)
        End Function
#End Region

#Region "Lists and objects"
        ''' <summary>FromValue to ToValue inclusive, by StepValue.</summary>
        Public Function CreateList(ByVal FromValue As Integer, ByVal ToValue As Integer, ByVal StepValue As Integer) As List(Of Integer)
            Dim lst As New List(Of Integer)
            If StepValue = 0 Then StepValue = 1
            Dim i As Integer = FromValue
            Do While If(StepValue > 0, i <= ToValue, i >= ToValue)
                lst.Add(i)
                i += StepValue
            Loop
            Return lst
        End Function

        ''' <summary>A list of the two entries, for a choice box.</summary>
        Public Function CreateList(ByVal Item1 As String, ByVal Item2 As String) As List(Of String)
            Return New List(Of String) From {Item1, Item2}
        End Function

        ''' <summary>The innermost exception of the chain: the one that tells what went wrong.</summary>
        Public Function GetException(ByVal ex As Exception) As Exception
            If ex Is Nothing Then Return New Exception("")
            Do While ex.InnerException IsNot Nothing
                ex = ex.InnerException
            Loop
            Return ex
        End Function

        ''' <summary>
        ''' Creates the type "Namespace.Class", loading the assembly named by its first part from the
        ''' folder of Core.dll when it is not loaded yet. Nothing when it cannot be created.
        ''' </summary>
        Public Function GetObject(ByVal TypeName As String) As Object
            Try
                If String.IsNullOrEmpty(TypeName) Then Return Nothing
                Dim t As Type = Nothing
                For Each asm As Assembly In AppDomain.CurrentDomain.GetAssemblies()
                    Try
                        t = asm.GetType(TypeName, False, True)
                    Catch ex As Exception
                        t = Nothing
                    End Try
                    If t IsNot Nothing Then Exit For
                Next
                If t Is Nothing Then
                    Dim file As String = Path.Combine(CoreFolder(), TypeName.Split("."c)(0) & ".dll")
                    If Not System.IO.File.Exists(file) Then Return Nothing
                    t = Assembly.LoadFrom(file).GetType(TypeName, False, True)
                End If
                If t Is Nothing Then Return Nothing
                Return Activator.CreateInstance(t)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>The folder Core.dll was loaded from (not a shadow copy's): the program's folder.</summary>
        Friend Function CoreFolder() As String
            Dim asm As Assembly = GetType(Common).Assembly
            Try
                Return Path.GetDirectoryName(New Uri(asm.CodeBase).LocalPath)
            Catch ex As Exception
                Return Path.GetDirectoryName(asm.Location)
            End Try
        End Function
#End Region

#Region "Text and messages"
        ''' <summary>The text without spaces (full-width too), line breaks and other invisible characters.</summary>
        Public Function OnlyText(ByVal s As String) As String
            If s Is Nothing Then Return ""
            Dim sb As New System.Text.StringBuilder
            For Each c As Char In s
                If Char.IsWhiteSpace(c) OrElse Char.IsControl(c) OrElse Char.GetUnicodeCategory(c) = UnicodeCategory.Format Then Continue For
                sb.Append(c)
            Next
            Return sb.ToString
        End Function

        Public Function MsgBox(ByVal Prompt As Object, Optional ByVal Buttons As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal Title As Object = Nothing) As MsgBoxResult
            Return Interaction.MsgBox(Prompt, Buttons, Title)
        End Function
#End Region

#Region "Uninstall entries"
        Private ReadOnly mUninstallKeys As String() = {"SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", "SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall"}

        ''' <summary>The first Uninstall entry whose DisplayName is Like Pattern: its name ("" = none) and key.</summary>
        Public Sub GetUninstall(ByVal Pattern As String, ByRef DisplayName As String, ByRef KeyName As String)
            GetUninstall(Pattern, DisplayName, Nothing, KeyName)
        End Sub

        ''' <summary>As above; Version gets the entry's DisplayVersion.</summary>
        Public Sub GetUninstall(ByVal Pattern As String, ByRef DisplayName As String, ByRef Version As String, ByRef KeyName As String)
            DisplayName = ""
            Version = ""
            KeyName = ""
            For Each root As String In mUninstallKeys
                For Each k As String In RegistryHelper.EnumKeys(Registry.LocalMachine, root)
                    Dim sName As String = RegistryHelper.GetValue(Registry.LocalMachine, root & "\" & k, "DisplayName")
                    If sName <> "" AndAlso sName Like Pattern Then
                        DisplayName = sName
                        Version = RegistryHelper.GetValue(Registry.LocalMachine, root & "\" & k, "DisplayVersion")
                        KeyName = root & "\" & k
                        Exit Sub
                    End If
                Next
            Next
        End Sub

        ''' <summary>Value ValueName of the Uninstall entry KeyName (a key GetUninstall returned, or an entry name); "" when missing.</summary>
        Public Sub GetUninstallPropValue(ByVal KeyName As String, ByVal ValueName As String, ByRef Value As String)
            Value = ""
            If String.IsNullOrEmpty(KeyName) Then Exit Sub
            If KeyName.IndexOf("\"c) >= 0 Then
                Value = RegistryHelper.GetValue(Registry.LocalMachine, KeyName, ValueName)
                Exit Sub
            End If
            For Each root As String In mUninstallKeys
                Value = RegistryHelper.GetValue(Registry.LocalMachine, root & "\" & KeyName, ValueName)
                If Value <> "" Then Exit Sub
            Next
        End Sub

        ''' <summary>
        ''' Install folder of the Uninstall entry Name (key name or DisplayName), with a trailing "\":
        ''' its InstallLocation, else the folder of its UninstallString without the switch Arg. "" when not found.
        ''' </summary>
        Public Function GetUninstallPath(ByVal Name As String, ByVal Arg As String) As String
            Dim key As String = ""
            For Each root As String In mUninstallKeys
                For Each k As String In RegistryHelper.EnumKeys(Registry.LocalMachine, root)
                    If String.Equals(k, Name, StringComparison.OrdinalIgnoreCase) OrElse
                       String.Equals(RegistryHelper.GetValue(Registry.LocalMachine, root & "\" & k, "DisplayName"), Name, StringComparison.OrdinalIgnoreCase) Then
                        key = root & "\" & k
                        Exit For
                    End If
                Next
                If key <> "" Then Exit For
            Next
            If key = "" Then Return ""
            Dim sPath As String = RegistryHelper.GetValue(Registry.LocalMachine, key, "InstallLocation").Trim
            If sPath = "" Then
                sPath = RegistryHelper.GetValue(Registry.LocalMachine, key, "UninstallString")
                If Not String.IsNullOrEmpty(Arg) Then
                    Dim i As Integer = sPath.LastIndexOf(Arg, StringComparison.OrdinalIgnoreCase)
                    If i > 0 Then sPath = sPath.Substring(0, i)
                End If
                sPath = sPath.Trim.Trim(""""c).Trim
                If sPath = "" Then Return ""
                sPath = Extend.FileOperator.GetParentPath(sPath)
            End If
            If sPath <> "" AndAlso Not sPath.EndsWith("\") Then sPath &= "\"
            Return sPath
        End Function
#End Region

    End Module

End Namespace
