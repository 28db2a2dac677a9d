' Reads and writes multi-language strings in which untagged native text comes first and each
' translation follows a tag such as {FR}, running to the next "{" or the end.
' GetLocalizedStringFromMultiLanguage picks the best match with fallbacks and uses
' GetExactStringFromMultiLanguage for the native text. WriteLocalizedStringToMultiLanguage adds or
' replaces one tagged section. InStr runs under Option Compare Binary and ids are uppercased, so
' stored tags match only when written in uppercase.
Option Explicit On
Option Compare Binary
Option Strict Off

Imports System.Xml
Namespace QDAPI
Public Module LocaliseUserSettingsAPI

    ''' <summary>
    ''' Tries the exact tag, then, for a five-character id, its two-letter prefix: "fr-ca" becomes
    ''' "FR-CA" and then "FR". If both miss, NativeIfBlank returns the native text at once;
    ''' otherwise {EN-US} and then {EN} are tried. With "Hello{FR}Bonjour", id "fr-ca" gives
    ''' "Bonjour", while id "es" finds nothing and gives "Hello".
    ''' </summary>
    Function GetLocalizedStringFromMultiLanguage(ByVal MultiLanguageString As String, ByVal LanguageId As String, ByVal NativeIfBlank As Boolean) As String
        Dim LanguageFound As Boolean
        Dim AlternateLanguageAvailable As String
        Dim LocalizedString As String

        LanguageFound = False
        AlternateLanguageAvailable = ""
        ' A blank id is treated as EN-US.
        If LanguageId = "" Then
            LanguageId = "EN-US"
        End If
        LanguageId = UCase(Trim(LanguageId))

        If InStr(MultiLanguageString, "{" & LanguageId & "}") = 0 Then  'no version of the string for this language Id : we will check if there is a version for generic ID
            ' Ids of any other length get no prefix or English fallback and fall through to the
            ' not-found branch.
            If LanguageId.Length = 5 Then
                LanguageId = LanguageId.Substring(0, 2)
                If InStr(MultiLanguageString, "{" & LanguageId & "}") = 0 Then 'no version of the string for this language Id : we will check if there is a version for inone of EN-US, EN then
                    If NativeIfBlank Then
                        GetLocalizedStringFromMultiLanguage = GetExactStringFromMultiLanguage(MultiLanguageString, "")
                        Exit Function
                    Else
                        If InStr(MultiLanguageString, "{EN-US}") = 0 Then
                            If InStr(MultiLanguageString, "{EN}") = 0 Then 'no version of the string for EN then : no version available, ever we will load the non multi language
                                LanguageFound = False
                            Else
                                LanguageID = "EN"
                                LanguageFound = True
                            End If
                        Else
                            LanguageID = "EN-US"
                            LanguageFound = True
                        End If
                    End If
                Else
                    LanguageFound = True
                End If
            End If
        Else
            LanguageFound = True
        End If

        If LanguageFound Then
            'we assume that if there is no end tag this is the last strngin XML
            Dim PosStart As Integer
            ' With NativeIfBlank, an empty section falls back to the native text.
            PosStart = InStr(MultiLanguageString, "{" & LanguageId & "}")
            Dim temp As String = Mid(MultiLanguageString, PosStart + Len("{" & LanguageId & "}"))
            Dim PosEnd As Integer = InStr(temp, "{")
            If PosEnd > 0 Then
                LocalizedString = Left(temp, PosEnd - 1)
            Else
                LocalizedString = temp
            End If
            If NativeIfBlank Then
                If LocalizedString <> "" Then
                    GetLocalizedStringFromMultiLanguage = LocalizedString
                Else
                    GetLocalizedStringFromMultiLanguage = GetExactStringFromMultiLanguage(MultiLanguageString, "")
                End If
            Else
                GetLocalizedStringFromMultiLanguage = LocalizedString
            End If

        Else

            'we assume that if there is no end tag this is the last strngin XML
            Dim PosStart As Integer
            PosStart = InStr(MultiLanguageString, "{")
            ' A string that starts with a tag has no native text, so the first tagged section is
            ' returned instead. A leading "{" with no "}" returns the whole string.
            If PosStart = 1 Then
                Dim PosStartLast As Integer = InStr(PosStart + 1, MultiLanguageString, "}")
                If PosStartLast > 0 Then
                    Dim temp As String = Mid(MultiLanguageString, PosStartLast + 1)
                    Dim Posend As Integer = InStr(temp, "{")
                    If Posend > 0 Then
                        GetLocalizedStringFromMultiLanguage = Left(temp, Posend - 1)
                    Else
                        GetLocalizedStringFromMultiLanguage = temp
                    End If
                Else
                    GetLocalizedStringFromMultiLanguage = MultiLanguageString
                End If
            Else
                GetLocalizedStringFromMultiLanguage = GetExactStringFromMultiLanguage(MultiLanguageString, "")
            End If
        End If
    End Function

    ''' <summary>
    ''' Unlike the localized lookup, this has no fallback: a missing tag gives "", and a blank id
    ''' gives the text before the first "{".
    ''' </summary>
    Function GetExactStringFromMultiLanguage(ByVal MultiLanguageString As String, ByVal LanguageId As String) As String
        If LanguageId <> "" Then
            LanguageId = UCase(Trim(LanguageId))

            If InStr(MultiLanguageString, "{" & LanguageId & "}") = 0 Then
                Return ""
            Else
                Dim PosFound As Integer = InStr(MultiLanguageString, "{" & LanguageId & "}")
                Dim temp As String = Mid(MultiLanguageString, PosFound + Len("{" & LanguageId & "}"))
                Dim Posend As Integer = InStr(temp, "{")
                If Posend > 0 Then
                    Return Left(temp, Posend - 1)
                Else
                    Return temp
                End If
            End If
        Else
            Dim Posend As Integer = InStr(MultiLanguageString, "{")
            If Posend > 0 Then
                Return Left(MultiLanguageString, Posend - 1)
            Else
                Return MultiLanguageString
            End If
        End If
    End Function

    Function WriteLocalizedStringToMultiLanguage(ByVal StringToWrite As String, ByVal MultiLanguageString As String, ByVal LanguageId As String, Optional ByVal OverwriteExisting As Boolean = True) As String
        ' Both braces become ")" so the new text can neither open nor close a tag.
        StringToWrite = StringToWrite.Replace("{", ")")
        StringToWrite = StringToWrite.Replace("}", ")")

        Dim LanguageTag
        LanguageTag = Trim(UCase(LanguageId))
        ' A blank id leaves the string unchanged.
        If Trim(LanguageTag) = "" Then
            Return MultiLanguageString
        End If
        Dim PosFound As Integer = InStr(MultiLanguageString, "{" & LanguageTag & "}")

        'no tag for this language: we add the MultiLanguage at the end, in the language tag:
        If PosFound = 0 Then
            MultiLanguageString = MultiLanguageString & "{" & LanguageTag & "}" & StringToWrite
        Else
            If OverwriteExisting Then
                ' temp starts at the tag's closing brace. For "A{FR}x{DE}y" with new text "n",
                ' temp is "}x{DE}y", the kept head is "A{FR}" and the result is "A{FR}n{DE}y".
                Dim temp = Mid(MultiLanguageString, PosFound + Len("{" & LanguageTag & "}") - 1)
                Dim Posend As Integer = InStr(temp, "{")
                If Posend > 0 Then
                    MultiLanguageString = Left(MultiLanguageString, PosFound + Len("{" & LanguageTag & "}") - 1) & StringToWrite & Mid(temp, Posend)
                Else
                    MultiLanguageString = Left(MultiLanguageString, PosFound + Len("{" & LanguageTag & "}") - 1) & StringToWrite
                End If
            End If
        End If
        ' Without overwrite, an existing section is kept and the native text before the first "{"
        ' is removed: "Hi{FR}x" plus DE text "s" gives "{FR}x{DE}s".
        If Not OverwriteExisting Then
            PosFound = InStr(MultiLanguageString, "{")
            If PosFound > 0 Then
                MultiLanguageString = MultiLanguageString.Substring(PosFound - 1)
            End If
        End If
        Return MultiLanguageString
    End Function

End Module
End Namespace
