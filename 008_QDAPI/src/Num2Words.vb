' Provides the NUM2WORDS spreadsheet function, which spells out a number in words by passing it to
' ConvertNumToWords.NumToText. Evaluate chooses how to fill NumToText's arguments from how many
' arguments the cell formula supplies. The interface language code captured by the constructor is
' used only when the formula gives just the number.
Imports System.Data.SQLite
Namespace QDAPI
Public Class Num2Words
    Inherits SpreadsheetGear.CustomFunctions.Function
    Private MyAPI As QDAPI.Common
    Private CurrentLang As String
    ''' <summary>
    ''' Accepts 1, 2, 6, 8 or 9 arguments; any other count returns #N/A. Both genders stay masculine
    ''' unless 8 or 9 arguments are given.
    ''' </summary>
    Overrides Sub Evaluate(ByVal arguments As SpreadsheetGear.CustomFunctions.IArguments, ByVal result As SpreadsheetGear.CustomFunctions.IValue)
        Dim myconv As New QDAPI.ConvertNumToWords()

        If arguments.Count = 1 Then
            Dim ArgValue1 As Double = arguments.GetNumber(0)
            ' With only the number given, the language is CurrentLang, read from the settings when
            ' this instance was built.
            result.Text = myconv.NumToText(ArgValue1, CurrentLang, "", "", QDAPI.ConvertNumToWords.Gender.Masculine, "", "", QDAPI.ConvertNumToWords.Gender.Masculine)
        ElseIf arguments.Count = 2 Then
            Dim ArgValue1 As Double = arguments.GetNumber(0)
            Dim ArgValue2 As String = arguments.GetText(1)
            result.Text = myconv.NumToText(ArgValue1, ArgValue2, "", "", QDAPI.ConvertNumToWords.Gender.Masculine, "", "", QDAPI.ConvertNumToWords.Gender.Masculine)
        ElseIf arguments.Count = 6 Then
            Dim ArgValue1 As Double = arguments.GetNumber(0)
            Dim ArgValue2 As String = arguments.GetText(1)
            Dim ArgValue3 As String = arguments.GetText(2)
            Dim ArgValue4 As String = arguments.GetText(3)
            Dim ArgValue5 As String = arguments.GetText(4)
            Dim ArgValue6 As String = arguments.GetText(5)
            result.Text = myconv.NumToText(ArgValue1, ArgValue2, ArgValue4, ArgValue3, QDAPI.ConvertNumToWords.Gender.Masculine, ArgValue6, ArgValue5, QDAPI.ConvertNumToWords.Gender.Masculine)
        ElseIf arguments.Count = 8 Or arguments.Count = 9 Then
            Dim ArgValue1 As Double = arguments.GetNumber(0)
            Dim ArgValue2 As String = arguments.GetText(1)
            Dim ArgValue3 As String = arguments.GetText(2)
            Dim ArgValue4 As String = arguments.GetText(3)
            Dim ArgValue5 As String = arguments.GetText(4)
            Dim ArgValue6 As String = arguments.GetText(5)
            Dim genre1 As QDAPI.ConvertNumToWords.Gender = QDAPI.ConvertNumToWords.Gender.Masculine
            Dim genre2 As QDAPI.ConvertNumToWords.Gender = QDAPI.ConvertNumToWords.Gender.Masculine
            ' The text is trimmed and upper-cased, so " f" matches "F". Any other letter returns
            ' #N/A before any conversion runs.
            Select Case Trim(UCase(arguments.GetText(6)))
                Case "M"
                    genre1 = QDAPI.ConvertNumToWords.Gender.Masculine
                Case "F"
                    genre1 = QDAPI.ConvertNumToWords.Gender.Feminine
                Case "N"
                    genre1 = QDAPI.ConvertNumToWords.Gender.Neutral
                Case Else
                    result.Error = SpreadsheetGear.ValueError.NA
                    Exit Sub
            End Select
            Select Case Trim(UCase(arguments.GetText(7)))
                Case "M"
                    genre2 = QDAPI.ConvertNumToWords.Gender.Masculine
                Case "F"
                    genre2 = QDAPI.ConvertNumToWords.Gender.Feminine
                Case "N"
                    genre2 = QDAPI.ConvertNumToWords.Gender.Neutral
                Case Else
                    result.Error = SpreadsheetGear.ValueError.NA
                    Exit Sub
            End Select

            Dim tmp As String = myconv.NumToText(ArgValue1, ArgValue2, ArgValue4, ArgValue3, genre1, ArgValue6, ArgValue5, genre2)
            ' A ninth argument replaces the last character of the converted text: "abc." with ";"
            ' becomes "abc;".
            If arguments.Count = 9 Then tmp = Left(tmp, Len(tmp) - 1) & arguments.GetText(8)
            result.Text = tmp
        Else
            result.Error = SpreadsheetGear.ValueError.NA
        End If

    End Sub

    Public Sub New(ByVal MyAPI As Common)
        MyBase.New("NUM2WORDS", SpreadsheetGear.CustomFunctions.Volatility.Invariant, SpreadsheetGear.CustomFunctions.ValueType.Text)
        Me.MyAPI = MyAPI
        ' Read once and normalised here. Later changes to the interface language are not seen by
        ' this instance.
        CurrentLang = UCase(Trim(MyAPI.CommonSettings.UserInterfaceLanguageCode))
    End Sub

End Class

End Namespace
