' Gets daily exchange rates for a base currency from the public floatrates JSON feed and returns
' the rates for the requested currencies. Convert downloads the feed and parses it by splitting
' text rather than with a JSON parser, building a code-to-info map. GetFloatRatesCurrencyRates
' filters that map to the requested codes and adds the base currency at 1.0. A failed download or
' parse returns Nothing.
Imports System.Net
Imports System.Globalization

Namespace QDAPI
Public Class clCurrencyRates
    Friend Structure RatesInfo
        Dim code As String
        Dim name As String
        Dim rate As Double
    End Structure

    ''' <summary>
    ''' Keys are upper-cased, and requested codes absent from the feed are left out. For example,
    ''' master "eur " with requests "usd" and "xyz" yields USD with its rate plus EUR at 1.0.
    ''' </summary>
    Public Shared Function GetFloatRatesCurrencyRates(ByVal MasterCurrency As String, ByVal CurrenciesToGeRatesFrom As List(Of String)) As Dictionary(Of String, Double)
        Dim MatchedCurrencyRatesResult As New Dictionary(Of String, Double)

        Dim CurrencyRates As Dictionary(Of String, RatesInfo) = Convert(MasterCurrency.ToUpper.Trim)
        If IsNothing(CurrencyRates) Then
            Return Nothing
        Else
            For Each cr As String In CurrenciesToGeRatesFrom
                If CurrencyRates.ContainsKey(cr.ToUpper) Then
                    MatchedCurrencyRatesResult.Add(cr.ToUpper, CurrencyRates(cr.ToUpper).rate)
                End If
            Next
            If Not MatchedCurrencyRatesResult.ContainsKey(MasterCurrency.ToUpper.Trim) Then
                MatchedCurrencyRatesResult.Add(MasterCurrency.ToUpper.Trim, 1.0)
            End If
            Return MatchedCurrencyRatesResult
        End If

    End Function

    Friend Shared Function Convert(ByVal fromCurrency As String) As Dictionary(Of String, RatesInfo)
        Try
            Dim CurrencyInfo As New Dictionary(Of String, RatesInfo)
            ' Adds TLS 1.2 to the protocols already enabled. This setting applies to the whole
            ' process.
            ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12
            Dim Response As String = New Net.WebClient().DownloadString(String.Format("https://www.floatrates.com/daily/{0}.json", fromCurrency.ToLower.Trim))

            'תחילה נגדיר את המפריד של מספרים עשרוניים שלפי הגדרות השפה
            Dim decimalSeparator As String = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator

            '{"code":"eur","alphaCode":"EUR","numericCode":"978","name":"Euro","rate":0.8619277499593,"date":"Thu, 15 Dec 2016 00:05:16 GMT","inverseRate":1.1602549706954}
            Dim MyCurrencyInfo() As String = Split(Response, "{""code"":")

            Dim code As String = ""
            Dim name As String = ""
            Dim rate As Double = 0

            For j As Integer = 0 To MyCurrencyInfo.Length - 1
                ' Only chunks holding a quoted field separator are currency records, so the text
                ' before the first record is skipped.
                If MyCurrencyInfo(j).Contains(""",""") Then
                    ' Each field is split on commas and its quotes are stripped, so "name":"Euro"
                    ' becomes name:Euro and is read by its prefix.
                    Dim MyCurrencyInfo2() As String = Split(MyCurrencyInfo(j), ",")
                    For i As Integer = 0 To MyCurrencyInfo2.Length - 1
                        Dim TempCurrencyInfo3 As String = MyCurrencyInfo2(i).Replace("""", "")
                        If TempCurrencyInfo3.Contains(":") Then
                            If TempCurrencyInfo3.StartsWith("alphaCode") Then
                                code = Split(TempCurrencyInfo3, ":")(1).Trim.ToUpper
                            ElseIf TempCurrencyInfo3.StartsWith("name") Then
                                name = Split(TempCurrencyInfo3, ":")(1).Trim
                            ElseIf TempCurrencyInfo3.StartsWith("rate") Then
                                Dim MyCurrencyInfo3() As String = Split(TempCurrencyInfo3, ":")
                                Try
                                    ' The stored rate is the inverse of the feed's rate, so a feed
                                    ' value of 0.8 becomes 1.25. The dot is swapped for the
                                    ' culture's decimal separator because CDbl parses using the
                                    ' current culture. If parsing fails, -99999999.99 is stored.
                                    rate = 1 / CDbl(MyCurrencyInfo3(1).Trim.Replace(".", decimalSeparator))
                                Catch ex As Exception
                                    rate = -99999999.99
                                End Try
                            End If
                        End If
                    Next
                End If
                ' code, name and rate carry over between chunks. Only the first record for a code
                ' is kept, and an empty code is ignored.
                If Not CurrencyInfo.ContainsKey(code.ToUpper) AndAlso code.ToUpper <> "" Then
                    Dim ri As RatesInfo
                    ri.code = code.ToUpper
                    ri.name = name
                    ri.rate = rate
                    CurrencyInfo.Add(code.ToUpper, ri)
                End If
            Next
            Return CurrencyInfo
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Delegates unchanged to the floatrates lookup.
    ''' </summary>
    Public Shared Function GetYahooCurrencyRates(ByVal MasterCurrency As String, ByVal CurrenciesToGeRatesFrom As List(Of String)) As Dictionary(Of String, Double)
        Return GetFloatRatesCurrencyRates(MasterCurrency, CurrenciesToGeRatesFrom)
    End Function
End Class
End Namespace
