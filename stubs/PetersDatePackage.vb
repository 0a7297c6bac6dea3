' Stand-in for PeterBlum's PetersDatePackage: a text box whose xDate reads and writes its text in the
' pattern of xDateTimeFormatInfo (invariant culture when none is set). Empty text reads as Date.MinValue.
Imports System.Globalization

Namespace PeterBlum.PetersDatePackage
    Public Class DateTextBox
        Inherits TextBox
        Public Property xDateTimeFormatInfo As DateTimeFormatInfo

        Public Property xDate As Date
            Get
                If Trim(Text) = "" Then Return Date.MinValue
                Return Date.Parse(Text, If(xDateTimeFormatInfo, CultureInfo.InvariantCulture.DateTimeFormat))
            End Get
            Set(value As Date)
                Dim f = If(xDateTimeFormatInfo, CultureInfo.InvariantCulture.DateTimeFormat)
                Text = If(value = Date.MinValue, "", value.ToString(f.ShortDatePattern, f))
            End Set
        End Property
    End Class
End Namespace
