Namespace Core

    ''' <summary>
    ''' Enums shared by the plug-ins. Each plug-in spells a member its own way, so every meaning is
    ''' declared once under its fullest name and the other spellings follow it with the same value.
    ''' </summary>
    Public Module Enums

#Region "iDataFormat"
        ''' <summary>
        ''' The kind FormatValue converts a value to. Constants rather than an Enum: plug-ins import
        ''' its members, and an imported Enum would bring System.Enum.Format over VB's Format.
        ''' </summary>
        Public NotInheritable Class iDataFormat
            ' Text (=1). Codes, names and SQL literals.
            Public Const [String] As Integer = 1
            Public Const iString As Integer = [String]
            Public Const Str As Integer = [String]
            Public Const Text As Integer = [String]
            Public Const iText As Integer = [String]
            Public Const TEXT_Format As Integer = [String]
            Public Const dfText As Integer = [String]
            Public Const strData As Integer = [String]
            Public Const StringType As Integer = [String]
            Public Const StringFormat As Integer = [String]
            Public Const CharFormat As Integer = [String]
            Public Const dfString As Integer = [String]
            Public Const DefaultFmt As Integer = [String]
            Public Const iStr As Integer = [String]
            Public Const ObjectStr As Integer = [String]
            Public Const tString As Integer = [String]
            Public Const wcs_TrimString As Integer = [String]
            Public Const iNumeric As Integer = [String]
            ' Whole number (=2). Years, periods, levels and counts.
            Public Const [Integer] As Integer = 2
            Public Const Int As Integer = [Integer]
            Public Const iInteger As Integer = [Integer]
            Public Const iInt As Integer = [Integer]
            Public Const IntegerType As Integer = [Integer]
            Public Const intData As Integer = [Integer]
            Public Const iInt32 As Integer = [Integer]
            Public Const iAutoFormat As Integer = [Integer]
            Public Const tInt As Integer = [Integer]
            Public Const IntegerOrSingleDigital As Integer = [Integer]
            Public Const itgr As Integer = [Integer]
            Public Const IsInt As Integer = [Integer]
            Public Const Int32 As Integer = [Integer]
            Public Const IntegerFormat As Integer = [Integer]
            Public Const iLong As Integer = [Integer]
            Public Const Int_Format As Integer = [Integer]
            Public Const IntFormat As Integer = [Integer]
            Public Const Int_F As Integer = [Integer]
            Public Const wcs_Int As Integer = [Integer]
            ' Number that may be fractional (=3). Amounts and quantities.
            Public Const Number As Integer = 3
            Public Const iDouble As Integer = Number
            Public Const iDecimal As Integer = Number
            Public Const iNumber As Integer = Number
            Public Const Num As Integer = Number
            Public Const dfNumber As Integer = Number
            Public Const Dbl As Integer = Number
            ' Date (=6).
            Public Const [DateTime] As Integer = 6
            Public Const [Date] As Integer = [DateTime]
            Public Const DateValue As Integer = [DateTime]
            Public Const dte As Integer = [DateTime]
            Public Const dfDATE As Integer = [DateTime]
            Public Const tDate As Integer = [DateTime]
            ' Short-date text (yyyy-MM-dd), "" kept as "".
            Public Const ShortDate As Integer = 7
        End Class
#End Region

#Region "ePeriodType"
        ''' <summary>How Std's GetPeriodSQL derives the periods: every plug-in transfers calendar months.</summary>
        Public Enum ePeriodType
            Month = 0
            Year = Month
            Standard = Month
            Start = Month
            iMonthIndex = Month
            月 = Month
            YearPT = Month
            ePeriod = Month
            FromDatabase = Month
            Access = Month
            Other = Month
            iYear = Month
            iPrimary = Month
            ReportPeriod = Month
            Day = Month
            signpriod = Month
            KingDee = Month
            Normal = Month
            pe1_12 = Month
            iBalance = Month
            UF = Month
            Numerical = Month
            AnyAccount = Month
        End Enum
#End Region

#Region "ServiceType"
        ''' <summary>Check codes of the Transfer routines (the same numbers the other plug-ins pass).</summary>
        Public Enum ServiceType
            Period_Get = 101
            Account_Info_Get = 104
            Account_Bal_Get = 105
            Voucher_Get = 106
            Project_Get = 108
            ProjectType_Get = 109
            Account_Blc_Get = 110
        End Enum
#End Region

#Region "eNGPzType"
        ''' <summary>Voucher type schemes of the NG products (the Case 1..4 of NG_PZType).</summary>
        Public Enum eNGPzType
            jiezhang = 1
            shoufu = 2
            xianshou = 3
            xianyin = 4
        End Enum
#End Region

    End Module

End Namespace
