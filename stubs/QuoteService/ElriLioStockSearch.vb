' Stand-in for the outside stock quote web service (a server that can't be had here): answers
' GetQuote from the small quotes file beside its .asmx, with the fields in the order the ticker view
' reads them (0 symbol ... 17 ask, 18 exchange); change and percent change are computed.
Imports System.Globalization

Namespace QuoteService

    <WebService([Namespace]:="outthebox.web.services")>
    Public Class ElriLioStockSearch
        Inherits WebService

        <WebMethod()>
        Public Function GetQuote(ByVal symbol As String) As String()
            ' quotes.txt: one line a symbol, "|" between the fields, the ones computed here left out.
            For Each line As String In IO.File.ReadAllLines(Server.MapPath("quotes.txt"))
                Dim fields As New List(Of String)(line.Split("|"c))
                If line.StartsWith("#") OrElse Not String.Equals(fields(0), symbol, StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim last As Decimal = Decimal.Parse(fields(1), CultureInfo.InvariantCulture)
                Dim previous As Decimal = Decimal.Parse(fields(9), CultureInfo.InvariantCulture)
                fields.Insert(4, (last - previous).ToString("+0.00;-0.00;0.00", CultureInfo.InvariantCulture))
                fields.Insert(11, ((last - previous) / previous * 100).ToString("+0.00;-0.00;0.00", CultureInfo.InvariantCulture) & "%")
                Return fields.ToArray()
            Next
            Dim unknown(18) As String
            unknown(0) = symbol
            For i As Integer = 1 To 18
                unknown(i) = "N/A"
            Next
            Return unknown
        End Function

    End Class

End Namespace
