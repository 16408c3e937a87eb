' Holds one set of culture and format-pattern strings for showing money, quantities, percentages,
' plain numbers, dates and times. Each value is a protected field with a default and a public
' read/write property. UtilityFunction.FormatParam builds a fresh instance and sets every property
' from the language and Property tables. The defaults here therefore apply only to instances
' created some other way.
Imports System.Web
Imports MySql.Data.MySqlClient
Namespace POSControl
Public Class FormatClass
    ''' <summary>
    ''' Culture name; FormatParam replaces it with the language's LangCultureString when that column
    ''' holds a value.
    ''' </summary>
    Protected _CultureString As String = "en-US"
    Protected _CurrencySymbol As String = "$"
    Protected _CurrencyCode As String = "US"
    Protected _CurrencyName As String = "USD"
    ''' <summary>
    ''' Custom numeric pattern with thousands separators and two decimals, so 1234.5 formats as
    ''' 1,234.50 under en-US.
    ''' </summary>
    Protected _CurrencyFormat As String = "#,##0.00"
    Protected _DateFormat As String = "yyyy-MM-dd"
    Protected _TimeFormat As String = "HH:mm:ss"
    ''' <summary>
    ''' Whole-number pattern: 1234.6 rounds to 1,235, while MaterialQtyFormat keeps two decimals for
    ''' fractional quantities.
    ''' </summary>
    Protected _QtyFormat As String = "#,##0"
    ''' <summary>
    ''' Day first, with no leading zeros on day or month and a two-digit year, unlike the year-first
    ''' DateFormat above.
    ''' </summary>
    Protected _ShortDate As String = "d/M/yy"
    Protected _ShortDateTime As String = "d/M/yy HH:mm"
    Protected _MaterialQtyFormat As String = "#,##0.00"
    ''' <summary>
    ''' Standard percent specifier: the value is multiplied by 100, so 0.15 shows as 15 with two
    ''' decimals and the culture's percent sign.
    ''' </summary>
    Protected _PercentFormat As String = "P"
    Protected _NumericFormat As String = "#,##0.00"
    Protected _FullDateFormat As String = "d MMMM yyyy"
    Protected _FullDateTimeFormat As String = "d MMMM yyyy HH:mm:ss"
    ''' <summary>
    ''' The semicolon splits two sections: positives use the first and negatives the second without
    ''' a minus sign, so -1234.5 shows as (1,234.50).
    ''' </summary>
    Protected _AccountingFormat As String = "##,##0.00;(##,##0.00)"
    ''' <summary>
    ''' Like every property below, this passes straight through to its protected field, and any
    ''' string is stored as given without checking.
    ''' </summary>
    Public Property CultureString() As String
        Get
            Return _CultureString
        End Get
        Set(ByVal Value As String)
            _CultureString = Value
        End Set
    End Property
    Public Property CurrencySymbol() As String
        Get
            Return _CurrencySymbol
        End Get
        Set(ByVal Value As String)
            _CurrencySymbol = Value
        End Set
    End Property
    Public Property CurrencyCode() As String
        Get
            Return _CurrencyCode
        End Get
        Set(ByVal Value As String)
            _CurrencyCode = Value
        End Set
    End Property
    Public Property CurrencyName() As String
        Get
            Return _CurrencyName
        End Get
        Set(ByVal Value As String)
            _CurrencyName = Value
        End Set
    End Property
    Public Property CurrencyFormat() As String
        Get
            Return _CurrencyFormat
        End Get
        Set(ByVal Value As String)
            _CurrencyFormat = Value
        End Set
    End Property
    Public Property DateFormat() As String
        Get
            Return _DateFormat
        End Get
        Set(ByVal Value As String)
            _DateFormat = Value
        End Set
    End Property
    Public Property TimeFormat() As String
        Get
            Return _TimeFormat
        End Get
        Set(ByVal Value As String)
            _TimeFormat = Value
        End Set
    End Property
    Public Property QtyFormat() As String
        Get
            Return _QtyFormat
        End Get
        Set(ByVal Value As String)
            _QtyFormat = Value
        End Set
    End Property
    Public Property ShortDate() As String
        Get
            Return _ShortDate
        End Get
        Set(ByVal Value As String)
            _ShortDate = Value
        End Set
    End Property
    Public Property ShortDateTime() As String
        Get
            Return _ShortDateTime
        End Get
        Set(ByVal Value As String)
            _ShortDateTime = Value
        End Set
    End Property
    Public Property MaterialQtyFormat() As String
        Get
            Return _MaterialQtyFormat
        End Get
        Set(ByVal Value As String)
            _MaterialQtyFormat = Value
        End Set
    End Property
    Public Property PercentFormat() As String
        Get
            Return _PercentFormat
        End Get
        Set(ByVal Value As String)
            _PercentFormat = Value
        End Set
    End Property
    Public Property NumericFormat() As String
        Get
            Return _NumericFormat
        End Get
        Set(ByVal Value As String)
            _NumericFormat = Value
        End Set
    End Property
    Public Property FullDateFormat() As String
        Get
            Return _FullDateFormat
        End Get
        Set(ByVal Value As String)
            _FullDateFormat = Value
        End Set
    End Property
    Public Property FullDateTimeFormat() As String
        Get
            Return _FullDateTimeFormat
        End Get
        Set(ByVal Value As String)
            _FullDateTimeFormat = Value
        End Set
    End Property
    Public Property AccountingFormat() As String
        Get
            Return _AccountingFormat
        End Get
        Set(ByVal Value As String)
            _AccountingFormat = Value
        End Set
    End Property
End Class
End Namespace
