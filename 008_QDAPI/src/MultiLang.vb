Imports SpreadsheetGear
Imports SpreadsheetGear.CustomFunctions
Namespace QDAPI
''' <summary>
''' Multilang-Function
''' </summary>
''' <remarks></remarks>
Public Class MultiLang
    Inherits [Function]
    ''' <summary>
    ''' Supplies the user interface language used when the first argument is blank.
    ''' </summary>
    Private MyAPI As Common

    ''' <summary>
    ''' Evaluate UDF-Function of SpreadsheetGear
    ''' </summary>
    ''' <param name="arguments"></param>
    ''' <param name="result"></param>
    ''' <remarks></remarks>
    Public Overrides Sub Evaluate(ByVal arguments As IArguments, ByVal result As IValue)
        If arguments.Count < 1 Or arguments.Count > 10 Then
            result.Error = ValueError.Value
            Exit Sub
        End If
        Dim args(arguments.Count - 1) As String
        Dim enidx As Integer = -1
        Dim uslidx As Integer = -1

        Dim OrgCC As String = ""

        For i As Integer = 0 To arguments.Count - 1
            args(i) = Trim$(arguments.GetText(i))
            If i = 0 Then
                ' The first argument is the wanted language code of 2 or 5 characters, such as
                ' "DE" or "EN-US"; a blank code falls back to the UI language setting.
                OrgCC = Trim$(UCase(args(i)))
                If OrgCC = "" Then OrgCC = UCase(Trim$(MyAPI.CommonSettings.UserInterfaceLanguageCode))

                If Not Len(OrgCC) = 2 And Not Len(OrgCC) = 5 Then
                    result.Error = ValueError.NA
                    Exit Sub
                End If
            Else
                ' Each further argument must have the form "{code}text" with its closing brace at
                ' position 4 or later; anything else gives #N/A.
                If Not Left(args(i) & " ", 1) = "{" Then
                    result.Error = ValueError.NA
                    Exit Sub
                End If
                If InStr(4, args(i) & "    ", "}") = 0 Then
                    result.Error = ValueError.NA
                    Exit Sub
                End If
                Dim blocklang As String = ""
                ' The code is the text between the braces: "{DE}Hallo" has "}" at position 4, so
                ' Mid$ from 2 for 2 characters gives "DE", and "{EN-US}Hi" gives "EN-US".
                blocklang = UCase(Trim$(Mid$(args(i), 2, InStr(4, args(i) & "    ", "}") - 2)))

                ' If several blocks carry EN-US or EN, the last one seen is kept as the fallback.
                If blocklang = "EN-US" Then
                    enidx = i
                ElseIf blocklang = "EN" Then
                    uslidx = i
                End If

                If Not Len(blocklang) = 2 And Not Len(blocklang) = 5 Then
                    result.Error = ValueError.NA
                    Exit Sub
                End If

                ' The first block matching the wanted code wins and returns at once, so later
                ' arguments are not validated.
                If blocklang = OrgCC Then
                    result.Text = Trim$(Mid$(args(i), InStr(4, args(i) & "     ", "}") + 1))
                    Exit Sub
                End If
            End If
        Next

        ' Without a match, the fallback order is EN-US, then EN, then the first block. With only
        ' the code argument, InStr finds no "}" and Mid$ from 1 returns that argument itself.
        If enidx > -1 Then
            result.Text = Trim$(Mid$(args(enidx), InStr(4, args(enidx) & "     ", "}") + 1))
        ElseIf uslidx > -1 Then
            result.Text = Trim$(Mid$(args(uslidx), InStr(4, args(uslidx) & "     ", "}") + 1))
        ElseIf arguments.Count > 1 Then
            result.Text = Trim$(Mid$(args(1), InStr(4, args(1) & "     ", "}") + 1))
        Else
            result.Text = Trim$(Mid$(args(0), InStr(4, args(0) & "     ", "}") + 1))
        End If
        Exit Sub
    End Sub

    ''' <summary>
    ''' Constructor of function
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(MyAPI As Common)
        ' Declared as a text-valued function with standard volatility.
        MyBase.New("MULTILANG", Volatility.Standard, SpreadsheetGear.CustomFunctions.ValueType.Text)
        Me.MyAPI = MyAPI
    End Sub
End Class
End Namespace
