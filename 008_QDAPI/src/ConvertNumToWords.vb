' Converts a Double amount into words in French, German, Italian, Dutch or English, using currency
' and cent names that the caller supplies. NumToText chooses a language branch and fills a word
' table for 0 to 99. It formats the absolute value with two decimals and the current culture's
' separators, then cuts that text into up to five three-digit groups and a two-digit cents part.
' Each group is spelled as a hundreds word plus one table lookup and gets its scale word. A chain
' of string rewrites then fixes singulars, plurals, feminine forms and joiners. The private
' helpers turn digit text into table indexes, strip or collapse spaces, capitalise, and remove
' placeholder tokens when the caller gave no names.
Namespace QDAPI
''' <summary>
''' The class has no fields. Every call to NumToText builds its own word table and working strings,
''' so calls share no state and can run in any order.
''' </summary>
Public Class ConvertNumToWords
    ' Gender of the currency or cent word, used to write the feminine form of "one" where the language has one
    Public Enum Gender
        ''' <summary>
        ''' Only Feminine is ever tested. Masculine and Neutral both leave the masculine "un"/"uno"
        ''' unchanged. The German, Dutch and English branches ignore both gender arguments.
        ''' </summary>
        Masculine
        Feminine
        Neutral
    End Enum

    ''' <summary>
    ''' Returns the amount in words with a capitalised first letter and a closing period. When all
    ''' four currency and cent names are empty, it instead returns a fully lowercased phrase with no
    ''' period, where the cents follow the language's "point" word. Language codes are trimmed and
    ''' matched case-insensitively, and any unlisted code falls through to English. Example with
    ''' "dollars"/"dollar"/"cents"/"cent": 2.05 gives "Two dollars and five cents."
    ''' </summary>
    Public Function NumToText(ByVal Number As Double, LanguageForWords As String, PluralCurrency As String, SingularCurrency As String, GenderOfCurrency As Gender, PluralCent As String, SingularCent As String,
                            GenderOfCent As Gender) As String

        ' Formats a known value with the same pattern used later, so the current culture's
        ' separators can be read off by position. Where it renders as "1,000.10", the group
        ' separator is character 2 and the decimal separator is character 6. The group split below
        ' relies on both separators being one character each.
        Dim FormatNumber As String = Format(1000.1, "#,##0.00")
        Dim CurrentLetter As String = Mid(FormatNumber, 2, 1)
        Dim DecimalPoint As String = Mid(FormatNumber, 6, 1)
        Dim NumberToTreat As Double = 0
        Dim DotWord As String = ""
        Dim ReturnedString As String = ""
        ' Works as a sign flag. Each branch sets it to 1 for a negative input, and that value
        ' later makes the branch prefix its minus word ("moins", "unter", "meno", "min", "minus").
        Dim NumSeparators As Integer = 0
        Dim CharCounter As Integer
        Dim Pointer As Integer = 0
        ' NumTreated holds the thousands group. NumAfterDecimal holds the last three digits before
        ' the decimal point. FirstPosAfterDecimal, SecondPosAfterDecimal and ThirdPosAfterDecimal
        ' hold the millions, billions and the next group up. FourthPosAfterDecimal holds the two
        ' cent digits. Every group is a three-character, zero-padded digit string, or empty when
        ' the amount has no such group.
        Dim NumTreated As String = ""
        Dim inc As Integer = 0
        Dim NumAfterDecimal As String = ""
        Dim FirstPosAfterDecimal As String = ""
        Dim SecondPosAfterDecimal As String = ""
        Dim ThirdPosAfterDecimal As String = ""
        Dim FourthPosAfterDecimal As String = ""
        Dim PosFound As Integer = 0
        Dim WordFound As Integer = 0
        Dim NumToCheck As String
        Dim IncByThree As Integer = 0
        Dim SearchStart As Integer = 0
        Dim NumToTreat As String = ""
        ' Word table indexed by value. Each branch writes entries 0 to 99. The hundreds digit and
        ' the last two digits of every group are looked up here directly, so a group always costs
        ' exactly two lookups.
        Dim BasicWord(100) As String
        Dim TreatedWord As String = ""
        Dim FormattedNumber As String = ""
        Dim WordWithDot As String = ""
        ' True only when the caller passed no names at all. It switches the cents joiner to the
        ' language's "point" word and sends the final string through ManageStandardString instead
        ' of appending a period.
        Dim NewGenderChange As Boolean = False
        Dim NumToFormat As String

        ' Checking presence of word to remove
        If PluralCurrency = "" And SingularCurrency = "" And PluralCent = "" And SingularCent = "" Then
            ' Each empty name becomes the "<REMOVE>" token. This way the rewrites below, which
            ' search for "un <currency>", "<currency>" at the start and so on, always search for a
            ' non-empty text. ManageStandardString deletes the tokens at the end.
            PluralCurrency = "<REMOVE>"
            SingularCurrency = "<REMOVE>"
            SingularCent = "<REMOVE>"
            PluralCent = "<REMOVE>"
            NewGenderChange = True
        Else
            NewGenderChange = False
        End If

        ' Case file by language
        Select Case Trim(UCase(LanguageForWords))
            ' French branch. FR-BE and FR-CH differ from the base table only in the entries
            ' overwritten below. In the units group, FR-CH also keeps its own word for eighty
            ' unchanged.
            Case "FR", "FR-BE", "FR-CH", "FR-CA", "FR-LU"

                NumberToTreat = Number

                ' Later rewrites search for exact substrings built from these entries, such as
                ' "zéro cent", a trailing "zéro ", "un cent" and "un <currency>". Changing the
                ' spelling or spacing of entries 0 and 1 therefore changes which of those rules
                ' fire.
                BasicWord(0) = "zéro"
                BasicWord(1) = "un"
                BasicWord(2) = "deux"
                BasicWord(3) = "trois"
                BasicWord(4) = "quatre"
                BasicWord(5) = "cinq"
                BasicWord(6) = "six"
                BasicWord(7) = "sept"
                BasicWord(8) = "huit"
                BasicWord(9) = "neuf"
                BasicWord(10) = "dix"
                BasicWord(11) = "onze"
                BasicWord(12) = "douze"
                BasicWord(13) = "treize"
                BasicWord(14) = "quatorze"
                BasicWord(15) = "quinze"
                BasicWord(16) = "seize"
                BasicWord(17) = "dix sept"
                BasicWord(18) = "dix huit"
                BasicWord(19) = "dix neuf"
                BasicWord(20) = "vingt"
                BasicWord(21) = "vingt-et-un"
                BasicWord(22) = "vingt deux"
                BasicWord(23) = "vingt trois"
                BasicWord(24) = "vingt quatre"
                BasicWord(25) = "vingt cinq"
                BasicWord(26) = "vingt six"
                BasicWord(27) = "vingt sept"
                BasicWord(28) = "vingt huit"
                BasicWord(29) = "vingt neuf"
                BasicWord(30) = "trente"
                BasicWord(31) = "trente-et-un"
                BasicWord(32) = "trente deux"
                BasicWord(33) = "trente trois"
                BasicWord(34) = "trente quatre"
                BasicWord(35) = "trente cinq"
                BasicWord(36) = "trente six"
                BasicWord(37) = "trente sept"
                BasicWord(38) = "trente huit"
                BasicWord(39) = "trente neuf"
                BasicWord(40) = "quarante"
                BasicWord(41) = "quarante-et-un"
                BasicWord(42) = "quarante deux"
                BasicWord(43) = "quarante trois"
                BasicWord(44) = "quarante quatre"
                BasicWord(45) = "quarante cinq"
                BasicWord(46) = "quarante six"
                BasicWord(47) = "quarante sept"
                BasicWord(48) = "quarante huit"
                BasicWord(49) = "quarante neuf"
                BasicWord(50) = "cinquante"
                BasicWord(51) = "cinquante-et-un"
                BasicWord(52) = "cinquante deux"
                BasicWord(53) = "cinquante trois"
                BasicWord(54) = "cinquante quatre"
                BasicWord(55) = "cinquante cinq"
                BasicWord(56) = "cinquante six"
                BasicWord(57) = "cinquante sept"
                BasicWord(58) = "cinquante huit"
                BasicWord(59) = "cinquante neuf"
                BasicWord(60) = "soixante"
                BasicWord(61) = "soixante-et-un"
                BasicWord(62) = "soixante deux"
                BasicWord(63) = "soixante trois"
                BasicWord(64) = "soixante quatre"
                BasicWord(65) = "soixante cinq"
                BasicWord(66) = "soixante six"
                BasicWord(67) = "soixante sept"
                BasicWord(68) = "soixante huit"
                BasicWord(69) = "soixante neuf"
                BasicWord(70) = "soixante dix"
                BasicWord(71) = "soixante-et-onze"
                BasicWord(72) = "soixante douze"
                BasicWord(73) = "soixante treize"
                BasicWord(74) = "soixante quatorze"
                BasicWord(75) = "soixante quinze"
                BasicWord(76) = "soixante seize"
                BasicWord(77) = "soixante dix sept"
                BasicWord(78) = "soixante dix huit"
                BasicWord(79) = "soixante dix neuf"
                BasicWord(80) = "quatre-vingt"
                BasicWord(81) = "quatre-vingt un"
                BasicWord(82) = "quatre-vingt deux"
                BasicWord(83) = "quatre-vingt trois"
                BasicWord(84) = "quatre-vingt quatre"
                BasicWord(85) = "quatre-vingt cinq"
                BasicWord(86) = "quatre-vingt six"
                BasicWord(87) = "quatre-vingt sept"
                BasicWord(88) = "quatre-vingt huit"
                BasicWord(89) = "quatre-vingt neuf"
                BasicWord(90) = "quatre-vingt dix"
                BasicWord(91) = "quatre-vingt onze"
                BasicWord(92) = "quatre-vingt douze"
                BasicWord(93) = "quatre-vingt treize"
                BasicWord(94) = "quatre-vingt quatorze"
                BasicWord(95) = "quatre-vingt quinze"
                BasicWord(96) = "quatre-vingt seize"
                BasicWord(97) = "quatre-vingt dix sept"
                BasicWord(98) = "quatre-vingt dix huit"
                BasicWord(99) = "quatre-vingt dix neuf"


                ' Special checking for SWISS FRENCH and BELGIAN FRENCH
                If Trim(UCase(LanguageForWords)) = "FR-BE" Then
                    BasicWord(70) = "septante"
                    BasicWord(71) = "septante-et-un"
                    BasicWord(72) = "septante deux"
                    BasicWord(73) = "septante trois"
                    BasicWord(74) = "septante quatre"
                    BasicWord(75) = "septante cinq"
                    BasicWord(76) = "septante six"
                    BasicWord(77) = "septante sept"
                    BasicWord(78) = "septante huit"
                    BasicWord(79) = "septante neuf"

                    BasicWord(90) = "nonante"
                    BasicWord(91) = "nonante-et-un"
                    BasicWord(92) = "nonante deux"
                    BasicWord(93) = "nonante trois"
                    BasicWord(94) = "nonante quatre"
                    BasicWord(95) = "nonante cinq"
                    BasicWord(96) = "nonante six"
                    BasicWord(97) = "nonante sept"
                    BasicWord(98) = "nonante huit"
                    BasicWord(99) = "nonante neuf"
                ElseIf Trim(UCase(LanguageForWords)) = "FR-CH" Then
                    BasicWord(70) = "septante"
                    BasicWord(71) = "septante-et-un"
                    BasicWord(72) = "septante deux"
                    BasicWord(73) = "septante trois"
                    BasicWord(74) = "septante quatre"
                    BasicWord(75) = "septante cinq"
                    BasicWord(76) = "septante six"
                    BasicWord(77) = "septante sept"
                    BasicWord(78) = "septante huit"
                    BasicWord(79) = "septante neuf"

                    BasicWord(80) = "octante"
                    BasicWord(81) = "octante-et-un"
                    BasicWord(82) = "octante deux"
                    BasicWord(83) = "octante trois"
                    BasicWord(84) = "octante quatre"
                    BasicWord(85) = "octante cinq"
                    BasicWord(86) = "octante six"
                    BasicWord(87) = "octante sept"
                    BasicWord(88) = "octante huit"
                    BasicWord(89) = "octante neuf"

                    BasicWord(90) = "nonante"
                    BasicWord(91) = "nonante-et-un"
                    BasicWord(92) = "nonante deux"
                    BasicWord(93) = "nonante trois"
                    BasicWord(94) = "nonante quatre"
                    BasicWord(95) = "nonante cinq"
                    BasicWord(96) = "nonante six"
                    BasicWord(97) = "nonante sept"
                    BasicWord(98) = "nonante huit"
                    BasicWord(99) = "nonante neuf"
                End If

                ' Convert number to text here
                ' Step one, taking care of either negative or positive number, we take only positives numbers
                If NumberToTreat < 0 Then
                    ' Only the sign is recorded here. Every group below is spelled from the
                    ' absolute value, and "moins " is prefixed just before capitalisation.
                    NumSeparators = 1
                    NumberToTreat = Math.Abs(NumberToTreat)
                Else
                    NumSeparators = 0
                End If

                ' Step two, put in good format (two digits after the decimal point, with thousand separators)
                FormattedNumber = Trim(Format(NumberToTreat, "#,##0.00"))

                ' First loop: taking off left separator
                Do While Left(FormattedNumber, 1) = CurrentLetter
                    ' Drops a group separator found at the very start, one character per pass, so
                    ' that the first group begins at position 1 and the split offsets below line
                    ' up.
                    FormattedNumber = Mid(FormattedNumber, 2, Len(FormattedNumber) - 1)
                Loop

                ' The "#,##0.00" pattern above rounds to two decimals and inserts group
                ' separators, so groups and cents can be cut out by position. Example in a
                ' "1,000.10" culture: 1234567.891 becomes "1,234,567.89".
                NumToCheck = FormattedNumber

                ' First count number of 3 step order of digit until separator
                IncByThree = 0
                ' Counts the group separators, and the count equals the number of three-digit
                ' groups minus one. Each search resumes one character past the previous hit.
                ' Example: "1,234,567.89" has two separators, so IncByThree ends at 2.
                SearchStart = 1
                Do While InStr(SearchStart, NumToCheck, CurrentLetter, CompareMethod.Binary) > 0
                    IncByThree = IncByThree + 1
                    SearchStart = InStr(SearchStart, NumToCheck, CurrentLetter, CompareMethod.Binary) + 1
                Loop

                ' Init each step data
                NumAfterDecimal = ""
                ' All group strings are cleared so that groups the chosen case does not fill stay
                ' empty, and their spelling steps below are skipped.
                NumTreated = ""
                FirstPosAfterDecimal = ""
                SecondPosAfterDecimal = ""
                ThirdPosAfterDecimal = ""
                FourthPosAfterDecimal = ""

                ' then, the loop to separate each single step
                Select Case IncByThree

                    ' With no separator the amount is below one thousand. The digits before the
                    ' decimal separator are left-padded to three characters. Example: "7.25" gives
                    ' "007".
                    Case 0 '  x.xx
                        CharCounter = InStr(NumToCheck, DecimalPoint, CompareMethod.Binary)
                        NumAfterDecimal = Left(NumToCheck, CharCounter - 1)
                        NumAfterDecimal = StrDup(3 - Len(NumAfterDecimal), "0") & NumAfterDecimal

                    ' With one separator, the leftmost group may have one to three digits and is
                    ' padded. The units group is the three characters after the separator.
                    ' Example: "12,345.00" gives thousands "012" and units "345".
                    Case 1  ' x,xxx.xx
                        Pointer = InStr(NumToCheck, CurrentLetter, CompareMethod.Binary)
                        NumTreated = Left(NumToCheck, Pointer - 1)
                        NumTreated = StrDup(3 - Len(NumTreated), "0") & NumTreated
                        NumAfterDecimal = Mid(NumToCheck, Pointer + 1, 3)

                    ' Each further group starts four characters after the previous one (three
                    ' digits plus a one-character separator), which explains the +1, +5, +9 and
                    ' +13 offsets from the first separator. Example: "1,234,567.89" gives millions
                    ' "001", thousands "234" and units "567".
                    Case 2  ' x,xxx,xxx.xx
                        Pointer = InStr(NumToCheck, CurrentLetter, CompareMethod.Binary)
                        FirstPosAfterDecimal = Left(NumToCheck, Pointer - 1)
                        FirstPosAfterDecimal = StrDup(3 - Len(FirstPosAfterDecimal), "0") & FirstPosAfterDecimal
                        NumTreated = Mid(NumToCheck, Pointer + 1, 3)
                        NumAfterDecimal = Mid(NumToCheck, Pointer + 5, 3)

                    Case 3  ' x,xxx,xxx,xxx.xx
                        Pointer = InStr(NumToCheck, CurrentLetter, CompareMethod.Binary)
                        SecondPosAfterDecimal = Left(NumToCheck, Pointer - 1)
                        SecondPosAfterDecimal = StrDup(3 - Len(SecondPosAfterDecimal), "0") & SecondPosAfterDecimal
                        FirstPosAfterDecimal = Mid(NumToCheck, Pointer + 1, 3)
                        NumTreated = Mid(NumToCheck, Pointer + 5, 3)
                        NumAfterDecimal = Mid(NumToCheck, Pointer + 9, 3)

                    ' Four separators is the largest case listed. An amount with five or more
                    ' separators matches no case here, so every group string stays empty.
                    Case 4 ' x,xxx,xxx,xxx,xxx.xx
                        Pointer = InStr(NumToCheck, CurrentLetter, CompareMethod.Binary)
                        ThirdPosAfterDecimal = Left(NumToCheck, Pointer - 1)
                        ThirdPosAfterDecimal = StrDup(3 - Len(ThirdPosAfterDecimal), "0") & ThirdPosAfterDecimal
                        SecondPosAfterDecimal = Mid(NumToCheck, Pointer + 1, 3)
                        FirstPosAfterDecimal = Mid(NumToCheck, Pointer + 5, 3)
                        NumTreated = Mid(NumToCheck, Pointer + 9, 3)
                        NumAfterDecimal = Mid(NumToCheck, Pointer + 13, 3)

                End Select

                ' Then, dealing with the number out of the three digit order
                FourthPosAfterDecimal = Right(NumToCheck, 2)
                ' The last two characters are always the cents, because the pattern fixes two
                ' decimals. "00" is blanked so that no cents phrase is added. Example:
                ' "1,234,567.89" gives "89", while "12.00" gives nothing.
                If FourthPosAfterDecimal = "00" Then FourthPosAfterDecimal = ""

                ' Init the returned string
                ReturnedString = ""

                ' step I : dealing with the billion
                If ThirdPosAfterDecimal <> "" Then
                    ' checking the left part
                    NumToTreat = ThirdPosAfterDecimal
                    ' Hundreds are the first digit's word followed by " cent "; MyVal turns the
                    ' one-character text into the table index. Example: "215" gives "deux cent ".
                    ' A zero hundreds digit gives "zéro cent ". Its first nine characters are then
                    ' cut, which leaves a single space instead of any word.
                    TreatedWord = TreatedWord & BasicWord(MyVal(" " & Left(NumToTreat, 1), DecimalPoint)) & " cent "
                    If Left(TreatedWord, 9) = "zéro cent" Then TreatedWord = Mid(TreatedWord, 10, 100)

                    'checking the right part and add a "billion" at the end.
                    TreatedWord = TreatedWord & BasicWord(MyVal(" " & Mid(NumToTreat, 2, 2), DecimalPoint)) & " "
                    ' The last two digits are looked up as one index, so "215" reads entry 15 and
                    ' becomes "deux cent quinze ". For "00" the lookup adds "zéro ", which is cut
                    ' here so that an exact hundred ends in "cent ".
                    If Right(TreatedWord, 5) = "zéro " Then TreatedWord = Left(TreatedWord, Len(TreatedWord) - 5)
                    ' The scale word is added only when the group produced any word, so a "000"
                    ' group adds nothing but spaces. Scale words go in as plurals, and a lone "un"
                    ' is made singular after all groups are joined.
                    If Trim(TreatedWord) <> "" Then
                        TreatedWord = TreatedWord & "billions "
                    End If
                    ' "un cent" has its first three characters overwritten with spaces, because
                    ' French writes "cent" rather than "un cent". The spaces are collapsed later.
                    ' Only the first occurrence in the group is changed.
                    If InStr(TreatedWord, "un cent", CompareMethod.Binary) > 0 Then
                        Mid(TreatedWord, InStr(TreatedWord, "un cent", CompareMethod.Binary), 3) = "   "
                    End If

                    ' Steps run from the largest group down, and each one appends to
                    ' ReturnedString, so the sentence reads from the highest scale to the units.
                    ReturnedString = ReturnedString & TreatedWord
                End If

                ' step II : dealing with the milliard
                If SecondPosAfterDecimal <> "" Then
                    ' checking the left part
                    NumToTreat = SecondPosAfterDecimal
                    ' Billions group, spelled like the group above and suffixed with "milliards ".
                    ' Example: "002" gives " deux milliards ". A zero hundreds digit followed by
                    ' "zéro " for "00" leaves only spaces.
                    TreatedWord = BasicWord(MyVal(" " & Left(NumToTreat, 1), DecimalPoint)) & " cent "
                    If Left(TreatedWord, 9) = "zéro cent" Then TreatedWord = Mid(TreatedWord, 10, 100)

                    'checking the right part and add a "milliards" at the end.
                    TreatedWord = TreatedWord & BasicWord(MyVal(" " & Mid(NumToTreat, 2, 2), DecimalPoint)) & " "
                    If Right(TreatedWord, 5) = "zéro " Then TreatedWord = Left(TreatedWord, Len(TreatedWord) - 5)
                    If Trim(TreatedWord) <> "" Then
                        TreatedWord = TreatedWord & "milliards "
                    End If
                    If InStr(TreatedWord, "un cent", CompareMethod.Binary) > 0 Then
                        Mid(TreatedWord, InStr(TreatedWord, "un cent", CompareMethod.Binary), 3) = "   "
                    End If

                    ReturnedString = ReturnedString & TreatedWord
                End If

                ' step III : dealing with the million
                If FirstPosAfterDecimal <> "" Then
                    ' checking the left part
                    NumToTreat = FirstPosAfterDecimal
                    ' Millions group with the same hundreds and tens lookup. Example: "001" gives
                    ' " un millions ", which is later rewritten to "un million" and, before the
                    ' currency, to "un million de".
                    TreatedWord = BasicWord(MyVal(" " & Left(NumToTreat, 1), DecimalPoint)) & " cent "
                    If Left(TreatedWord, 9) = "zéro cent" Then TreatedWord = Mid(TreatedWord, 10, 100)

                    'checking the right part and add a "millions" at the end.
                    TreatedWord = TreatedWord & BasicWord(MyVal(" " & Mid(NumToTreat, 2, 2), DecimalPoint)) & " "
                    If Right(TreatedWord, 5) = "zéro " Then TreatedWord = Left(TreatedWord, Len(TreatedWord) - 5)
                    If Trim(TreatedWord) <> "" Then
                        TreatedWord = TreatedWord & "millions "
                    End If
                    If InStr(TreatedWord, "un cent", CompareMethod.Binary) > 0 Then
                        Mid(TreatedWord, InStr(TreatedWord, "un cent", CompareMethod.Binary), 3) = "   "
                    End If

                    ReturnedString = ReturnedString & TreatedWord
                End If

                'step IV : dealing with the thousand
                If NumTreated <> "" Then
                    ' checking on left
                    NumToTreat = NumTreated
                    ' Thousands group with the same lookup. Example: "345" gives "trois cent
                    ' quarante cinq ".
                    TreatedWord = BasicWord(MyVal(" " & Left(NumToTreat, 1), DecimalPoint)) & " cent "
                    If Left(TreatedWord, 9) = "zéro cent" Then TreatedWord = Mid(TreatedWord, 10, 100)

                    'checking the right part and add a "mille" at the end.
                    TreatedWord = TreatedWord & BasicWord(MyVal(" " & Mid(NumToTreat, 2, 2), DecimalPoint)) & " "
                    If Right(TreatedWord, 5) = "zéro " Then TreatedWord = Left(TreatedWord, Len(TreatedWord) - 5)
                    If Trim(TreatedWord) <> "" Then
                        ' "mille" never takes an s. The test that follows drops a leading "un"
                        ' together with its space, because French writes "mille" rather than "un
                        ' mille". Example: "001" gives " un mille ", and cutting from the fourth
                        ' character leaves " mille ". Since only the start is tested, "vingt-et-un
                        ' mille" keeps its "un".
                        TreatedWord = TreatedWord & "mille "
                    End If

                    ' Remove single "un" word
                    If Left(TreatedWord, 2) = "un" Or Left(TreatedWord, 3) = " un" Then TreatedWord = Mid(TreatedWord, 4, 100)

                    If InStr(TreatedWord, "un cent", CompareMethod.Binary) > 0 Then
                        Mid(TreatedWord, InStr(TreatedWord, "un cent", CompareMethod.Binary), 3) = "   "
                    End If

                    ReturnedString = ReturnedString & TreatedWord
                End If

                ' step V: Manage number below 1000
                If NumAfterDecimal <> "" Then
                    ' checking on left
                    NumToTreat = NumAfterDecimal
                    ' Units group. Its words are always followed by the plural currency name,
                    ' which many later rewrites use as an anchor.
                    TreatedWord = BasicWord(MyVal(" " & Left(NumToTreat, 1), DecimalPoint)) & " cent "
                    If Left(TreatedWord, 9) = "zéro cent" Then TreatedWord = Mid(TreatedWord, 10, 100)

                    ' Plural form of eighty before the currency
                    If Trim(UCase(LanguageForWords)) <> "FR-CH" Then
                        ' From this point entry 80 reads "quatre-vingts", so only the units group
                        ' and the cents get the plural s. The higher groups were already built
                        ' with "quatre-vingt". ManageStandardString also receives this changed
                        ' table. FR-CH skips the change and keeps "octante".
                        BasicWord(80) = "quatre-vingts"
                    End If

                    ' Second part
                    TreatedWord = TreatedWord & BasicWord(MyVal(" " & Mid(NumToTreat, 2, 2), DecimalPoint)) & " "
                    ' Example: "080" becomes " quatre-vingts " once the "zéro cent" prefix is cut.
                    ' "081" still reads "quatre-vingt un", because only entry 80 was changed.
                    If Right(TreatedWord, 5) = "zéro " Then TreatedWord = Left(TreatedWord, Len(TreatedWord) - 5)

                    ' Example: "100" reads "un cent " after the trailing "zéro " is cut, and
                    ' becomes "   cent " here. "101" becomes "   cent un ".
                    If InStr(TreatedWord, "un cent", CompareMethod.Binary) > 0 Then
                        Mid(TreatedWord, InStr(TreatedWord, "un cent", CompareMethod.Binary), 3) = "   "
                    End If

                    ' The currency is appended even when the group is "000". An amount below one
                    ' unit therefore yields a string that starts with the currency name, and the
                    ' zero handling further down depends on that.
                    ReturnedString = ReturnedString & TreatedWord & Trim(PluralCurrency) & " "
                End If

                ' Then, managing the single one  "un" depending of masculine / feminine
                If InStr(Trim(ReturnedString), "un " & Trim(PluralCurrency), CompareMethod.Binary) > 0 Then
                    ' With a feminine currency, the first "un <currency>" becomes "une
                    ' <currency>". Because every table word is followed by a space, 21
                    ' ("vingt-et-un ") with a feminine currency ends in "vingt-et-une".
                    If GenderOfCurrency = Gender.Feminine Then
                        PosFound = InStr(ReturnedString, "un " & PluralCurrency, CompareMethod.Binary)
                        ReturnedString = Left(ReturnedString, PosFound - 1) & "une " & Mid(ReturnedString, PosFound + 3, Len(ReturnedString))
                    End If
                End If

                ' Use the singular currency when the amount is exactly one
                If InStr(Trim(ReturnedString), "un " & Trim(PluralCurrency), CompareMethod.Binary) = 1 Then
                    ' When the trimmed string starts with "un <plural>", the amount is exactly
                    ' one, and the whole string becomes "un <singular>". Cents have not been
                    ' appended yet, so nothing is lost. Example: 1.00 gives "un euro".
                    ReturnedString = "un " & Trim(SingularCurrency)
                End If

                ' The same singular rule for the feminine form produced just above, so 1.00 with a
                ' feminine currency gives "une <singular>".
                If InStr(Trim(ReturnedString), "une " & Trim(PluralCurrency), CompareMethod.Binary) = 1 Then
                    ReturnedString = "une " & Trim(SingularCurrency)
                End If

                ' Cents step. The two cent digits are read as one index, so "05" reads "cinq" and
                ' "50" reads "cinquante".
                If FourthPosAfterDecimal <> "" Then ' treatment of coma and cent
                    ' step VI: Manage number after comma and calculate cents value if any
                    NumToTreat = FourthPosAfterDecimal

                    ' The singular cent name is chosen only when the cents word is "un". The
                    ' joiner is " et " normally and " virgule " in placeholder mode. Example: 3.01
                    ' gives "trois euros et un centime".
                    If BasicWord(MyVal(" " & NumToTreat, DecimalPoint)) <> "un" And BasicWord(MyVal(" " & NumToTreat, DecimalPoint)) <> "une" Then
                        ReturnedString = ReturnedString + IIf(NewGenderChange = False, " et ", " virgule ") + BasicWord(MyVal(" " & NumToTreat, DecimalPoint)) + " " & Trim(PluralCent)
                    Else
                        ReturnedString = ReturnedString + IIf(NewGenderChange = False, " et ", " virgule ") + BasicWord(MyVal(" " & NumToTreat, DecimalPoint)) + " " & Trim(SingularCent)
                    End If

                    ' At the end, to check if there are any number "1" and correct it for a feminine cent word
                    If InStr(Trim(ReturnedString), "un " & Trim(PluralCent), CompareMethod.Binary) > 0 Then
                        ' With a feminine cent name, the first "un <plural cent>" becomes "une".
                        ' The second test below does the same for the singular cent name, which
                        ' appears when the cents value is one.
                        If GenderOfCent = Gender.Feminine Then
                            PosFound = InStr(ReturnedString, "un " & PluralCent, CompareMethod.Binary)
                            ReturnedString = Left(ReturnedString, PosFound - 1) & "une " & Mid(ReturnedString, PosFound + 3, Len(ReturnedString))
                        End If
                    End If

                    If InStr(Trim(ReturnedString), "un " & Trim(SingularCent), CompareMethod.Binary) > 0 Then
                        If GenderOfCent = Gender.Feminine Then
                            PosFound = InStr(ReturnedString, "un " & SingularCent, CompareMethod.Binary)
                            ReturnedString = Left(ReturnedString, PosFound - 1) & "une " & Mid(ReturnedString, PosFound + 3, Len(ReturnedString))
                        End If
                    End If

                End If

                ReturnedString = Space(10) + ReturnedString
                ReturnedString = Trim(ReturnedString)
                ' Collapses runs of spaces left by blanked and cut words. Each pass keeps the
                ' first space of the first pair and drops the second. Example: "a   b" becomes "a
                ' b" and then "a b". Only up to 500 characters after the pair are kept.
                Do While InStr(ReturnedString, "  ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "  ", CompareMethod.Binary)) & Mid(ReturnedString, InStr(ReturnedString, "  ", CompareMethod.Binary) + 2, 500)
                Loop

                ' After, let's check if billion or million sentence take only one number behind (so, at the end) and not one "one" by step
                If InStr(ReturnedString, "un milliards", CompareMethod.Binary) > 0 Then
                    ' Scale words were added as plurals. A lone "un" in front of one is made
                    ' singular by overwriting the same number of characters, which turns the s
                    ' into a space. Only the first match changes. Example: "un milliards" becomes
                    ' "un milliard ", and the extra space is collapsed just below.
                    Mid(ReturnedString, InStr(ReturnedString, "un milliards", CompareMethod.Binary), 12) = "un milliard "
                End If
                ' The same for "un millions" and, below, "un billions". "vingt-et-un millions"
                ' does not contain "un millions" with a space in front, so... it does, since the
                ' match is on the substring. Any phrase that ends in "un" before the scale word is
                ' made singular.
                If InStr(ReturnedString, "un millions", CompareMethod.Binary) > 0 Then
                    Mid(ReturnedString, InStr(ReturnedString, "un millions", CompareMethod.Binary), 11) = "un million "
                End If
                If InStr(ReturnedString, "un billions", CompareMethod.Binary) > 0 Then
                    Mid(ReturnedString, InStr(ReturnedString, "un billions", CompareMethod.Binary), 11) = "un billion "
                End If

                ' Collapses the spaces that the singular rewrites above turned out of the removed
                ' s.
                Do While InStr(ReturnedString, "  ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "  ", CompareMethod.Binary)) & Mid(ReturnedString, InStr(ReturnedString, "  ", CompareMethod.Binary) + 2, 500)
                Loop

                ' Finally let's check if there is only one zero before the euro currency, if yes, then it takes only one zero and not a revolving one
                If Left(ReturnedString, Len(Trim(PluralCurrency))) = Trim(PluralCurrency) Then
                    ' An amount below one unit starts with the currency name. If cents follow, the
                    ' text up to three characters past the first "et" is dropped, so only the
                    ' cents remain. Otherwise the result is "zéro <singular>". Example: 0.05 gives
                    ' "euros et cinq centimes", then "cinq centimes".
                    If InStr(ReturnedString, "et", CompareMethod.Binary) > 0 Then
                        ReturnedString = Mid(ReturnedString, InStr(ReturnedString, "et", CompareMethod.Binary) + 3, 100)
                    Else
                        ReturnedString = "zéro " & Trim(SingularCurrency)
                    End If
                End If

                ' Add "de" between the big units and the currency
                If InStr(ReturnedString, "millions " & Trim(PluralCurrency), CompareMethod.Binary) > 0 Then
                    ' French puts "de" between a scale word and the currency when the amount ends
                    ' on that scale word. Example: 2,000,000 gives "deux millions euros", then
                    ' "deux millions de euros". The tail after the match is taken from a fixed
                    ' offset of 15 characters.
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "millions " & Trim(PluralCurrency), CompareMethod.Binary) - 1) & "millions de " & Trim(PluralCurrency) & Mid(ReturnedString, InStr(ReturnedString, "millions " & Trim(PluralCurrency), CompareMethod.Binary) + 15, 100)
                End If

                ' The singular scale word gets the same "de" after the plural has been handled.
                ' "millions de" no longer contains "million <currency>", so both rules never fire
                ' on one phrase. Example: 1,000,000 becomes "un million de euros".
                If InStr(ReturnedString, "million " & Trim(PluralCurrency), CompareMethod.Binary) > 0 Then
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "million " & Trim(PluralCurrency), CompareMethod.Binary) - 1) & "million de " & Trim(PluralCurrency) & Mid(ReturnedString, InStr(ReturnedString, "million " & Trim(PluralCurrency), CompareMethod.Binary) + 14, 100)
                End If

                ' The same "de" insertion for "milliards"/"milliard" and, below, for
                ' "billions"/"billion". Each pair handles the plural first.
                If InStr(ReturnedString, "milliards " & Trim(PluralCurrency), CompareMethod.Binary) > 0 Then
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "milliards " & Trim(PluralCurrency), CompareMethod.Binary) - 1) & "milliards de " & Trim(PluralCurrency) & Mid(ReturnedString, InStr(ReturnedString, "milliards " & Trim(PluralCurrency), CompareMethod.Binary) + 16, 100)
                End If

                If InStr(ReturnedString, "milliard " & Trim(PluralCurrency), CompareMethod.Binary) > 0 Then
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "milliard " & Trim(PluralCurrency), CompareMethod.Binary) - 1) & "milliard de " & Trim(PluralCurrency) & Mid(ReturnedString, InStr(ReturnedString, "milliard " & Trim(PluralCurrency), CompareMethod.Binary) + 15, 100)
                End If

                If InStr(ReturnedString, "billions " & Trim(PluralCurrency), CompareMethod.Binary) > 0 Then
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "billions " & Trim(PluralCurrency), CompareMethod.Binary) - 1) & "billions de " & Trim(PluralCurrency) & Mid(ReturnedString, InStr(ReturnedString, "billions " & Trim(PluralCurrency), CompareMethod.Binary) + 15, 100)
                End If

                If InStr(ReturnedString, "billion " & Trim(PluralCurrency), CompareMethod.Binary) > 0 Then
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "billion " & Trim(PluralCurrency), CompareMethod.Binary) - 1) & "billion de " & Trim(PluralCurrency) & Mid(ReturnedString, InStr(ReturnedString, "billion " & Trim(PluralCurrency), CompareMethod.Binary) + 14, 100)
                End If

                If InStr(ReturnedString, "et un " & Trim(PluralCent), CompareMethod.Binary) > 0 Then
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "et un " & Trim(SingularCent), CompareMethod.Binary) + 12)
                End If

                ' Collapses spaces left by the "de" insertions before the hundreds are pluralised.
                Do While InStr(ReturnedString, "  ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "  ", CompareMethod.Binary)) & Mid(ReturnedString, InStr(ReturnedString, "  ", CompareMethod.Binary) + 2, 500)
                Loop

                ' Two leading spaces ensure that a match of "cent <currency>" is never at position
                ' 1, which the "> 1" tests below require. They also ensure that the backward scan
                ' always stops at a space.
                ReturnedString = "  " + ReturnedString

                ' Plural "cents" when the hundreds before the currency are multiplied (deux cents euros)
                If InStr(ReturnedString, "cent " & Trim(PluralCurrency), CompareMethod.Binary) > 1 Then
                    ' "cent" takes an s only when it is multiplied and ends the number. The word
                    ' just before "cent <currency>" is read backwards up to the previous space and
                    ' compared with the words for 2 to 9. Example: "  deux cent euros" becomes "
                    ' deux cents euros".
                    WordWithDot = ""
                    ' The scan starts two characters before "cent" because the character right
                    ' before it is the separating space.
                    inc = 2
                    ' Example for 100: "  cent euros" has "cent" at position 3. Position 1 is a
                    ' space, so the loop never runs, the word stays empty and no s is added.
                    Do While Mid(ReturnedString, InStr(ReturnedString, "cent " & Trim(PluralCurrency), CompareMethod.Binary) - inc, 1) <> " "
                        WordWithDot = Mid(ReturnedString, InStr(ReturnedString, "cent " & Trim(PluralCurrency), CompareMethod.Binary) - inc, 1) + WordWithDot
                        inc = inc + 1
                    Loop
                    WordWithDot = Trim(WordWithDot)
                    WordFound = 0
                    ' PosFound is reused as a counter here. Only table entries 2 to 9 count as
                    ' multipliers, so "cent" after any other word keeps its form.
                    For PosFound = 2 To 9
                        If WordWithDot = BasicWord(PosFound) Then WordFound = 1
                    Next
                    ' The s is inserted by rebuilding the string around the first "cent
                    ' <currency>". Any text after it, such as the cents phrase, is kept up to 500
                    ' characters.
                    If WordFound = 1 Then
                        ReturnedString = Left(ReturnedString, InStr(ReturnedString, "cent " & Trim(PluralCurrency), CompareMethod.Binary) - 1) & "cents " & Trim(PluralCurrency) & Mid(ReturnedString, InStr(ReturnedString, "cent " & Trim(PluralCurrency), CompareMethod.Binary) + Len("cent " & Trim(PluralCurrency)), 500)
                    End If
                ElseIf InStr(ReturnedString, "cent " & Trim(SingularCurrency), CompareMethod.Binary) > 1 Then
                    ' The same pluralisation when the singular currency name follows "cent".
                    WordWithDot = ""
                    inc = 2
                    Do While Mid(ReturnedString, InStr(ReturnedString, "cent " & Trim(SingularCurrency), CompareMethod.Binary) - inc, 1) <> " "
                        WordWithDot = Mid(ReturnedString, InStr(ReturnedString, "cent " & Trim(SingularCurrency), CompareMethod.Binary) - inc, 1) + WordWithDot
                        inc = inc + 1
                    Loop
                    WordWithDot = Trim(WordWithDot)
                    WordFound = 0
                    For PosFound = 2 To 9
                        If WordWithDot = BasicWord(PosFound) Then WordFound = 1
                    Next
                    If WordFound = 1 Then
                        ReturnedString = Left(ReturnedString, InStr(ReturnedString, "cent " & Trim(SingularCurrency), CompareMethod.Binary) - 1) & "cents " & Trim(SingularCurrency) & Mid(ReturnedString, InStr(ReturnedString, "cent " & Trim(SingularCurrency), CompareMethod.Binary) + Len("cent " & Trim(SingularCurrency)), 500)
                    End If
                End If

                ' Drops the two leading spaces added for the scan above.
                ReturnedString = Trim(ReturnedString)

                ' At the end, checking double spacing and remove them
                Do While InStr(ReturnedString, "  ", CompareMethod.Binary) > 0
                    ' Final collapse before the sign word and capitalisation.
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "  ", CompareMethod.Binary)) & Mid(ReturnedString, InStr(ReturnedString, "  ", CompareMethod.Binary) + 2, 500)
                Loop

                ' Manage sign here
                If NumSeparators = 1 Then ReturnedString = "moins " & ReturnedString

                ' Manage the final string by putting first letter in Uppercase
                Mid(ReturnedString, 1, 1) = UCase(Mid(ReturnedString, 1, 1))

                ' Fill out the return string with the final string
                If NewGenderChange = True Then
                    ' In placeholder mode, ManageStandardString strips the "<REMOVE>" tokens and
                    ' lowercases the whole result, so the capital set just above does not survive.
                    ' Otherwise a period ends the sentence.
                    DotWord = " virgule "
                    NumToFormat = ManageStandardString(ReturnedString, DotWord, BasicWord)
                Else
                    NumToFormat = ReturnedString & "."
                End If


            ' German branch. Words within an amount are fused without spaces, so every rewrite
            ' below works on fused strings and depends on exact prefix lengths. A zero amount is
            ' written with "null", which is inserted later rather than taken from the table.
            Case "DE", "DE-DE", "DE-LI", "DE-CH", "DE-LU"

                NumberToTreat = Number

                ' Entry 0 is a marker, not a spoken word. The hundreds rules drop "nuihundert",
                ' and a trailing "nui" from a "00" tens lookup is cut, so this entry never reaches
                ' the output.
                BasicWord(0) = "nui"
                BasicWord(1) = "eins"
                BasicWord(2) = "zwei"
                BasicWord(3) = "drei"
                BasicWord(4) = "vier"
                BasicWord(5) = "fünf"
                BasicWord(6) = "sechs"
                BasicWord(7) = "sieben"
                BasicWord(8) = "acht"
                BasicWord(9) = "neun"
                BasicWord(10) = "zehn"
                BasicWord(11) = "elf"
                BasicWord(12) = "zwölf"
                BasicWord(13) = "dreizehn"
                BasicWord(14) = "vierzehn"
                BasicWord(15) = "fünfzehn"
                BasicWord(16) = "sechzehn"
                BasicWord(17) = "siebzehn"
                BasicWord(18) = "achtzehn"
                BasicWord(19) = "neunzehn"
                BasicWord(20) = "zwanzig"
                BasicWord(21) = "einundzwanzig"
                BasicWord(22) = "zweiundzwanzig"
                BasicWord(23) = "dreiundzwanzig"
                BasicWord(24) = "vierundzwanzig"
                BasicWord(25) = "fünfundzwanzig"
                BasicWord(26) = "sechsundzwanzig"
                BasicWord(27) = "siebenundzwanzig"
                BasicWord(28) = "achtundzwanzig"
                BasicWord(29) = "neunundzwanzig"
                BasicWord(30) = "dreissig"
                BasicWord(31) = "einunddreissig"
                BasicWord(32) = "zweiunddreissig"
                BasicWord(33) = "dreiunddreissig"
                BasicWord(34) = "vierunddreissig"
                BasicWord(35) = "fünfunddreissig"
                BasicWord(36) = "sechsunddreissig"
                BasicWord(37) = "siebenunddreissig"
                BasicWord(38) = "achtunddreissig"
                BasicWord(39) = "neununddreissig"
                BasicWord(40) = "vierzig"
                BasicWord(41) = "einundvierzig"
                BasicWord(42) = "zweiundvierzig"
                BasicWord(43) = "dreiundvierzig"
                BasicWord(44) = "vierundvierzig"
                BasicWord(45) = "fünfundvierzig"
                BasicWord(46) = "sechsundvierzig"
                BasicWord(47) = "siebenundvierzig"
                BasicWord(48) = "achtundvierzig"
                BasicWord(49) = "neunundvierzig"
                BasicWord(50) = "fünfzig"
                BasicWord(51) = "einundfünfzig"
                BasicWord(52) = "zweiundfünfzig"
                BasicWord(53) = "dreiundfünfzig"
                BasicWord(54) = "vierundfünfzig"
                BasicWord(55) = "fünfundfünfzig"
                BasicWord(56) = "sechsundfünfzig"
                BasicWord(57) = "siebenundfünfzig"
                BasicWord(58) = "achtundfünfzig"
                BasicWord(59) = "neunundfünfzig"
                BasicWord(60) = "sechzig"
                BasicWord(61) = "einundsechzig"
                BasicWord(62) = "zweiundsechzig"
                BasicWord(63) = "dreiundsechzig"
                BasicWord(64) = "vierundsechzig"
                BasicWord(65) = "fünfundsechzig"
                BasicWord(66) = "sechsundsechzig"
                BasicWord(67) = "siebenundsechzig"
                BasicWord(68) = "achtundsechzig"
                BasicWord(69) = "neunundsechzig"
                BasicWord(70) = "siebzig"
                BasicWord(71) = "einundsiebzig"
                BasicWord(72) = "zweiundsiebzig"
                BasicWord(73) = "dreiundsiebzig"
                BasicWord(74) = "vierundsiebzig"
                BasicWord(75) = "fünfundsiebzig"
                BasicWord(76) = "sechsundsiebzig"
                BasicWord(77) = "siebenundsiebzig"
                BasicWord(78) = "achtundsiebzig"
                BasicWord(79) = "neunundsiebzig"
                BasicWord(80) = "achtzig"
                BasicWord(81) = "einundachtzig"
                BasicWord(82) = "zweiundachtzig"
                BasicWord(83) = "dreiundachtzig"
                BasicWord(84) = "vierundachtzig"
                BasicWord(85) = "fünfundachtzig"
                BasicWord(86) = "sechsundachtzig"
                BasicWord(87) = "siebenundachtzig"
                BasicWord(88) = "achtundachtzig"
                BasicWord(89) = "neunundachtzig"
                BasicWord(90) = "neunzig"
                BasicWord(91) = "einundneunzig"
                BasicWord(92) = "zweiundneunzig"
                BasicWord(93) = "dreiundneunzig"
                BasicWord(94) = "vierundneunzig"
                BasicWord(95) = "fünfundneunzig"
                BasicWord(96) = "sechsundneunzig"
                BasicWord(97) = "siebenundneunzig"
                BasicWord(98) = "achtundneunzig"
                BasicWord(99) = "neunundneunzig"

                ' Convert number to text here
                ' Step one, taking care of either negative or positive number, we take only positives numbers
                If NumberToTreat < 0 Then
                    ' Same sign handling as the other branches; "unter " is prefixed at the end.
                    NumSeparators = 1
                    NumberToTreat = Math.Abs(NumberToTreat)
                Else
                    NumSeparators = 0
                End If

                ' Step two, put in good format (two digits after the decimal point, with thousand separators)
                FormattedNumber = Trim(Format(NumberToTreat, "#,##0.00"))

                ' First loop: taking off left separator
                Do While Left(FormattedNumber, 1) = CurrentLetter
                    FormattedNumber = Mid(FormattedNumber, 2, Len(FormattedNumber) - 1)
                Loop

                ' Formatting and group split match the French branch. Example: 305.40 gives units
                ' "305" and cents "40"; the steps below turn the units into "dreihundertfünf".
                NumToCheck = FormattedNumber

                ' First count number of 3 step order of digit until separator
                IncByThree = 0
                SearchStart = 1
                Do While InStr(SearchStart, NumToCheck, CurrentLetter, CompareMethod.Binary) > 0
                    IncByThree = IncByThree + 1
                    SearchStart = InStr(SearchStart, NumToCheck, CurrentLetter, CompareMethod.Binary) + 1
                Loop

                ' Init each step data
                NumAfterDecimal = ""
                NumTreated = ""
                FirstPosAfterDecimal = ""
                SecondPosAfterDecimal = ""
                ThirdPosAfterDecimal = ""
                FourthPosAfterDecimal = ""

                ' then, the loop to separate each single step
                Select Case IncByThree

                    Case 0 '  x.xx
                        CharCounter = InStr(NumToCheck, DecimalPoint, CompareMethod.Binary)
                        NumAfterDecimal = Left(NumToCheck, CharCounter - 1)
                        NumAfterDecimal = StrDup(3 - Len(NumAfterDecimal), "0") & NumAfterDecimal

                    Case 1  ' x,xxx.xx
                        Pointer = InStr(NumToCheck, CurrentLetter, CompareMethod.Binary)
                        NumTreated = Left(NumToCheck, Pointer - 1)
                        NumTreated = StrDup(3 - Len(NumTreated), "0") & NumTreated
                        NumAfterDecimal = Mid(NumToCheck, Pointer + 1, 3)

                    Case 2  ' x,xxx,xxx.xx
                        Pointer = InStr(NumToCheck, CurrentLetter, CompareMethod.Binary)
                        FirstPosAfterDecimal = Left(NumToCheck, Pointer - 1)
                        FirstPosAfterDecimal = StrDup(3 - Len(FirstPosAfterDecimal), "0") & FirstPosAfterDecimal
                        NumTreated = Mid(NumToCheck, Pointer + 1, 3)
                        NumAfterDecimal = Mid(NumToCheck, Pointer + 5, 3)

                    Case 3  ' x,xxx,xxx,xxx.xx
                        Pointer = InStr(NumToCheck, CurrentLetter, CompareMethod.Binary)
                        SecondPosAfterDecimal = Left(NumToCheck, Pointer - 1)
                        SecondPosAfterDecimal = StrDup(3 - Len(SecondPosAfterDecimal), "0") & SecondPosAfterDecimal
                        FirstPosAfterDecimal = Mid(NumToCheck, Pointer + 1, 3)
                        NumTreated = Mid(NumToCheck, Pointer + 5, 3)
                        NumAfterDecimal = Mid(NumToCheck, Pointer + 9, 3)

                    Case 4 ' x,xxx,xxx,xxx,xxx.xx
                        Pointer = InStr(NumToCheck, CurrentLetter, CompareMethod.Binary)
                        ThirdPosAfterDecimal = Left(NumToCheck, Pointer - 1)
                        ThirdPosAfterDecimal = StrDup(3 - Len(ThirdPosAfterDecimal), "0") & ThirdPosAfterDecimal
                        SecondPosAfterDecimal = Mid(NumToCheck, Pointer + 1, 3)
                        FirstPosAfterDecimal = Mid(NumToCheck, Pointer + 5, 3)
                        NumTreated = Mid(NumToCheck, Pointer + 9, 3)
                        NumAfterDecimal = Mid(NumToCheck, Pointer + 13, 3)

                End Select

                ' Then, dealing with the number out of the three digit order
                FourthPosAfterDecimal = Right(NumToCheck, 2)
                If FourthPosAfterDecimal = "00" Then FourthPosAfterDecimal = ""

                ' Init the returned string
                ReturnedString = ""

                ' step I : dealing with the first three digit number
                ' This first part is close to English version
                If ThirdPosAfterDecimal <> "" Then
                    ' checking on left
                    NumToTreat = ThirdPosAfterDecimal
                    ' Hundreds are the digit word fused with "hundert": "3" gives "dreihundert".
                    ' For digit 1, "einshundert" loses its first four characters and becomes
                    ' "hundert". For digit 0, "nuihundert" empties the group's hundreds part.
                    TreatedWord = BasicWord(MyVal(" " & Left(NumToTreat, 1), DecimalPoint)) & "hundert"
                    If InStr(TreatedWord, "einshundert", CompareMethod.Binary) > 0 Then TreatedWord = Mid(TreatedWord, 5, 100)
                    If Left(TreatedWord, 10) = "nuihundert" Then TreatedWord = ""
                    ' Second part
                    TreatedWord = TreatedWord & BasicWord(MyVal(" " & Mid(NumToTreat, 2, 2), DecimalPoint))
                    ' The last two digits are fused on without a space. A trailing "nui" from "00"
                    ' is cut, so "300" gives "dreihundert" and "305" gives "dreihundertfünf".
                    If Right(TreatedWord, 3) = "nui" Then TreatedWord = Left(TreatedWord, Len(TreatedWord) - 3)
                    ' The scale word is appended only for a non-empty group. For a group of
                    ' exactly one, the following test replaces the leading "eins" with "eine" and
                    ' keeps seven characters after it, which gives "einebillion".
                    If Trim(TreatedWord) <> "" Then
                        TreatedWord = TreatedWord & "billion"
                    End If
                    ' Replace leading "eins" by "eine"
                    If Left(TreatedWord, 4) = "eins" Then TreatedWord = "eine" & Mid(TreatedWord, 5, 7)

                    ' Groups are appended with no separator, so all scales form one fused word.
                    ReturnedString = ReturnedString & TreatedWord
                End If

                ' step II : dealing with the  second three digit number
                ' This is the same kind of location as the step I
                If SecondPosAfterDecimal <> "" Then
                    ' checking on left
                    NumToTreat = SecondPosAfterDecimal
                    ' Billions group, spelled like the group above and suffixed with "milliarden".
                    TreatedWord = BasicWord(MyVal(" " & Left(NumToTreat, 1), DecimalPoint)) & "hundert"
                    If InStr(TreatedWord, "einshundert", CompareMethod.Binary) > 0 Then TreatedWord = Mid(TreatedWord, 5, 100)
                    If Left(TreatedWord, 10) = "nuihundert" Then TreatedWord = ""
                    ' Second part
                    TreatedWord = TreatedWord + BasicWord(MyVal(" " & Mid(NumToTreat, 2, 2), DecimalPoint))
                    If Right(TreatedWord, 3) = "nui" Then TreatedWord = Left(TreatedWord, Len(TreatedWord) - 3)
                    If Trim(TreatedWord) <> "" Then
                        TreatedWord = TreatedWord & "milliarden"
                    End If
                    ' For a group of exactly one, "einsmilliarden" becomes "eine" plus the next
                    ' nine characters, "milliarde". The length cut drops the plural ending and
                    ' gives the singular "einemilliarde".
                    If Left(TreatedWord, 4) = "eins" Then TreatedWord = "eine" & Mid(TreatedWord, 5, 9)

                    ReturnedString = ReturnedString + TreatedWord
                End If


                ' step III : dealing with the third three digit number
                ' Same as before
                If FirstPosAfterDecimal <> "" Then
                    ' checking on left
                    NumToTreat = FirstPosAfterDecimal
                    ' Millions group, suffixed with "millionen".
                    TreatedWord = BasicWord(MyVal(" " & Left(NumToTreat, 1), DecimalPoint)) & "hundert"
                    If InStr(TreatedWord, "einshundert", CompareMethod.Binary) > 0 Then TreatedWord = Mid(TreatedWord, 5, 100)
                    If Left(TreatedWord, 10) = "nuihundert" Then TreatedWord = ""
                    ' Second part
                    TreatedWord = TreatedWord + BasicWord(MyVal(" " & Mid(NumToTreat, 2, 2), DecimalPoint))
                    If Right(TreatedWord, 3) = "nui" Then TreatedWord = Left(TreatedWord, Len(TreatedWord) - 3)
                    If Trim(TreatedWord) <> "" Then
                        TreatedWord = TreatedWord & "millionen"
                    End If
                    ' For a group of exactly one, "einsmillionen" becomes "eine" plus seven
                    ' characters, giving "einemillion". The seven-character cut drops the plural
                    ' ending.
                    If Left(TreatedWord, 4) = "eins" Then TreatedWord = "eine" & Mid(TreatedWord, 5, 7)

                    ReturnedString = ReturnedString + TreatedWord
                End If

                'step IV : dealing with the fourth three digit number
                ' Same as before, but with thousand letter.
                If NumTreated <> "" Then
                    ' checking on left
                    NumToTreat = NumTreated
                    TreatedWord = BasicWord(MyVal(" " & Left(NumToTreat, 1), DecimalPoint)) & "hundert"
                    If InStr(TreatedWord, "einshundert", CompareMethod.Binary) > 0 Then TreatedWord = Mid(TreatedWord, 5, 100)
                    ' Thousands group. Here a leading "nuihundert" is cut to what follows it, so a
                    ' zero hundreds digit leaves only the tens.
                    If Left(TreatedWord, 10) = "nuihundert" Then TreatedWord = Mid(TreatedWord, 11, 100)
                    ' Second part
                    TreatedWord = TreatedWord + BasicWord(MyVal(" " & Mid(NumToTreat, 2, 2), DecimalPoint))
                    If Right(TreatedWord, 3) = "nui" Then TreatedWord = Left(TreatedWord, Len(TreatedWord) - 3)
                    If Trim(TreatedWord) <> "" Then
                        TreatedWord = TreatedWord & "tausend"
                    End If
                    ' For a thousands group of exactly one, "einstausend" becomes "ein" plus the
                    ' rest, giving "eintausend". A group of 1xx already lost its "eins" to the
                    ' hundreds rule, so only the value one reaches this test.
                    If Left(TreatedWord, 4) = "eins" Then TreatedWord = "ein" & Mid(TreatedWord, 5, 100)

                    ReturnedString = ReturnedString & TreatedWord
                End If

                ' step V: Manage number below 1000
                ' Same first part as before, followed by the currency
                If NumAfterDecimal <> "" Then
                    ' checking on left
                    NumToTreat = NumAfterDecimal

                    TreatedWord = BasicWord(MyVal(" " & Left(NumToTreat, 1), DecimalPoint)) & "hundert"
                    ' In the units group, digit 1 becomes "einhundert" rather than a bare
                    ' "hundert" as in the higher groups.
                    If InStr(TreatedWord, "einshundert", CompareMethod.Binary) > 0 Then TreatedWord = "einhundert"
                    If Left(TreatedWord, 10) = "nuieinhundert" Then TreatedWord = Mid(TreatedWord, 5, 100)
                    ' The last two digits are fused on and followed by a space that separates them
                    ' from the currency.
                    TreatedWord = TreatedWord + BasicWord(MyVal(" " & Mid(NumToTreat, 2, 2), DecimalPoint)) & " "
                    ' A trailing "nui " from "00" is replaced by a space. Example: "300" gives
                    ' "dreihundert " and the currency follows.
                    If Right(TreatedWord, 4) = "nui " Then TreatedWord = Left(TreatedWord, Len(TreatedWord) - 4) & " "
                    ' A leading "nuihundert" from a zero hundreds digit is dropped. Example: "005"
                    ' gives "nuihundertfünf " and then "fünf  ". For "000" only spaces remain, so
                    ' the string starts with the currency name.
                    If Left(TreatedWord, 10) = "nuihundert" Then TreatedWord = Mid(TreatedWord, 11, Len(TreatedWord)) & " "

                    ' The currency is appended even for "000", and the zero handling below looks
                    ' for the currency at the start.
                    ReturnedString = ReturnedString & TreatedWord & Trim(PluralCurrency) & " "
                End If

                If FourthPosAfterDecimal <> "" Then ' treatment of coma and cent
                    ' step VI: Manage number after comma and calculate cents value if any
                    ' The "und" expression is put immediately after the currency name
                    NumToTreat = FourthPosAfterDecimal

                    ' Both branches of the joiner give "und ", and the plural cent name is always
                    ' used. ReturnedString already ends in a space here. Example: 3.25 gives "drei
                    ' Euro und fünfundzwanzig Cent".
                    ReturnedString = ReturnedString + IIf(NewGenderChange = False, "und ", "und ") + BasicWord(MyVal(" " & NumToTreat, DecimalPoint)) + " " & Trim(PluralCent)

                End If

                ' German doesn't need the gender of the currency here
                ' But, some treatments are necessary
                ' First managing the single euro type in euro and not uno euro.

                If Left(Trim(ReturnedString), Len(Trim(PluralCurrency))) = Trim(PluralCurrency) Then ReturnedString = "null " & Trim(SingularCurrency) & Mid(Trim(ReturnedString), Len(Trim(PluralCurrency)) + 1)
                ' The preceding test handles an amount below one unit: the leading currency is
                ' replaced by "null <singular>" and the rest, such as the cents, is kept. This
                ' test handles a leading "eins", which is exactly one unit. It writes "eins
                ' <singular>" and keeps whatever followed the plural currency.
                If Left(ReturnedString, 4) = "eins" Then ReturnedString = "eins " & Trim(SingularCurrency) & Mid(ReturnedString, InStr(ReturnedString, Trim(PluralCurrency), CompareMethod.Binary) + Len(Trim(PluralCurrency)))

                ' Collapses runs of spaces, one per pass, as in the French branch.
                Do While InStr(ReturnedString, "  ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "  ", CompareMethod.Binary)) & Mid(ReturnedString, InStr(ReturnedString, "  ", CompareMethod.Binary) + 2, 500)
                Loop
                ReturnedString = "  " + ReturnedString

                ' Trims the ends before the sign word is prefixed.
                ReturnedString = Trim(ReturnedString)

                ' At the end, checking double spacing and remove them
                Do While InStr(ReturnedString, "  ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "  ", CompareMethod.Binary)) & Mid(ReturnedString, InStr(ReturnedString, "  ", CompareMethod.Binary) + 2, 500)
                Loop

                ' Manage sign here
                If NumSeparators = 1 Then ReturnedString = "unter " & ReturnedString

                ' Put the first letter in uppercase
                ReturnedString = CheckNumTooLong(ReturnedString)

                ' Fill out the return string with the final string
                If NewGenderChange = True Then
                    ' The German point word has no leading space. ManageStandardString looks up
                    ' the word right after it to shorten a round ten in the decimals.
                    DotWord = "und "
                    NumToFormat = ManageStandardString(ReturnedString, DotWord, BasicWord)
                Else
                    NumToFormat = ReturnedString & "."
                End If


            ' Italian branch. Like German, words within a group are fused, and "zero" from the
            ' table is stripped out of the fused groups. Gender arguments choose "una" over "uno"
            ' before the currency and the cent name.
            Case "IT", "IT-IT", "IT-CH"

                NumberToTreat = Number

                BasicWord(0) = "zero"
                BasicWord(1) = "uno"
                BasicWord(2) = "due"
                BasicWord(3) = "tre"
                BasicWord(4) = "quattro"
                BasicWord(5) = "cinque"
                BasicWord(6) = "sei"
                BasicWord(7) = "sette"
                BasicWord(8) = "otto"
                BasicWord(9) = "nove"
                BasicWord(10) = "dieci"
                BasicWord(11) = "undici"
                BasicWord(12) = "dodici"
                BasicWord(13) = "tredici"
                BasicWord(14) = "quattordici"
                BasicWord(15) = "quindici"
                BasicWord(16) = "sedici"
                BasicWord(17) = "diciassette"
                BasicWord(18) = "diciotto"
                BasicWord(19) = "diciannove"
                BasicWord(20) = "venti"
                BasicWord(21) = "ventuno"
                BasicWord(22) = "ventidue"
                BasicWord(23) = "ventitre"
                BasicWord(24) = "ventiquattro"
                BasicWord(25) = "venticinque"
                BasicWord(26) = "ventisei"
                BasicWord(27) = "ventisette"
                BasicWord(28) = "ventiotto"
                BasicWord(29) = "ventinove"
                BasicWord(30) = "trenta"
                BasicWord(31) = "trentuno"
                BasicWord(32) = "trentadue"
                BasicWord(33) = "trentatre"
                BasicWord(34) = "trentaquattro"
                BasicWord(35) = "trentacinque"
                BasicWord(36) = "trentasei"
                BasicWord(37) = "trentasette"
                BasicWord(38) = "trentaotto"
                BasicWord(39) = "trentanove"
                BasicWord(40) = "quaranta"
                BasicWord(41) = "quarantuno"
                BasicWord(42) = "quarantadue"
                BasicWord(43) = "quarantatre"
                BasicWord(44) = "quarantaquattro"
                BasicWord(45) = "quarantacinque"
                BasicWord(46) = "quarantasei"
                BasicWord(47) = "quarantasette"
                BasicWord(48) = "quarantaotto"
                BasicWord(49) = "quarantanove"
                BasicWord(50) = "cinquanta"
                BasicWord(51) = "cinquantuno"
                BasicWord(52) = "cinquantadue"
                BasicWord(53) = "cinquantatre"
                BasicWord(54) = "cinquantaquattro"
                BasicWord(55) = "cinquantacinque"
                BasicWord(56) = "cinquantasei"
                BasicWord(57) = "cinquantasette"
                BasicWord(58) = "cinquantaotto"
                BasicWord(59) = "cinquantanove"
                BasicWord(60) = "sessanta"
                BasicWord(61) = "sessantuno"
                BasicWord(62) = "sessantadue"
                BasicWord(63) = "sessantatre"
                BasicWord(64) = "sessantaquattro"
                BasicWord(65) = "sessantacinque"
                BasicWord(66) = "sessantasei"
                BasicWord(67) = "sessantasette"
                BasicWord(68) = "sessantaotto"
                BasicWord(69) = "sessantanove"
                BasicWord(70) = "settanta"
                BasicWord(71) = "settantuno"
                BasicWord(72) = "settantadue"
                BasicWord(73) = "settantatre"
                BasicWord(74) = "settantaquattro"
                BasicWord(75) = "settantacinque"
                BasicWord(76) = "settantasei"
                BasicWord(77) = "settantasette"
                BasicWord(78) = "settantaotto"
                BasicWord(79) = "settantanove"
                BasicWord(80) = "ottanta"
                BasicWord(81) = "ottantuno"
                BasicWord(82) = "ottantadue"
                BasicWord(83) = "ottantatre"
                BasicWord(84) = "ottantaquattro"
                BasicWord(85) = "ottantacinque"
                BasicWord(86) = "ottantasei"
                BasicWord(87) = "ottantasette"
                BasicWord(88) = "ottantaotto"
                BasicWord(89) = "ottantanove"
                BasicWord(90) = "novanta"
                BasicWord(91) = "novantuno"
                BasicWord(92) = "novantadue"
                BasicWord(93) = "novantatre"
                BasicWord(94) = "novantaquattro"
                BasicWord(95) = "novantacinque"
                BasicWord(96) = "novantasei"
                BasicWord(97) = "novantasette"
                BasicWord(98) = "novantaotto"
                BasicWord(99) = "novantanove"

                ' Convert number to text here
                ' Step one, taking care of either negative or positive number, we take only positives numbers
                If NumberToTreat < 0 Then
                    ' Same sign handling as the other branches; "meno " is prefixed at the end.
                    NumSeparators = 1
                    NumberToTreat = Math.Abs(NumberToTreat)
                Else
                    NumSeparators = 0
                End If

                ' Step two, put in good format (two digits after the decimal point, with thousand separators)
                FormattedNumber = Trim(Format(NumberToTreat, "#,##0.00"))

                ' First loop: taking off left separator
                Do While Left(FormattedNumber, 1) = CurrentLetter
                    FormattedNumber = Mid(FormattedNumber, 2, Len(FormattedNumber) - 1)
                Loop

                ' Formatting and group split match the French branch. Example: 2,500.00 gives
                ' thousands "002" and units "500".
                NumToCheck = FormattedNumber

                ' First count number of 3 step order of digit until separator
                IncByThree = 0
                SearchStart = 1
                Do While InStr(SearchStart, NumToCheck, CurrentLetter, CompareMethod.Binary) > 0
                    IncByThree = IncByThree + 1
                    SearchStart = InStr(SearchStart, NumToCheck, CurrentLetter, CompareMethod.Binary) + 1
                Loop

                ' Init each step data
                NumAfterDecimal = ""
                NumTreated = ""
                FirstPosAfterDecimal = ""
                SecondPosAfterDecimal = ""
                ThirdPosAfterDecimal = ""
                FourthPosAfterDecimal = ""

                ' then, the loop to separate each single step
                Select Case IncByThree

                    Case 0 '  x.xx
                        CharCounter = InStr(NumToCheck, DecimalPoint, CompareMethod.Binary)
                        NumAfterDecimal = Left(NumToCheck, CharCounter - 1)
                        NumAfterDecimal = StrDup(3 - Len(NumAfterDecimal), "0") & NumAfterDecimal

                    Case 1  ' x,xxx.xx
                        Pointer = InStr(NumToCheck, CurrentLetter, CompareMethod.Binary)
                        NumTreated = Left(NumToCheck, Pointer - 1)
                        NumTreated = StrDup(3 - Len(NumTreated), "0") & NumTreated
                        NumAfterDecimal = Mid(NumToCheck, Pointer + 1, 3)

                    Case 2  ' x,xxx,xxx.xx
                        Pointer = InStr(NumToCheck, CurrentLetter, CompareMethod.Binary)
                        FirstPosAfterDecimal = Left(NumToCheck, Pointer - 1)
                        FirstPosAfterDecimal = StrDup(3 - Len(FirstPosAfterDecimal), "0") & FirstPosAfterDecimal
                        NumTreated = Mid(NumToCheck, Pointer + 1, 3)
                        NumAfterDecimal = Mid(NumToCheck, Pointer + 5, 3)

                    Case 3  ' x,xxx,xxx,xxx.xx
                        Pointer = InStr(NumToCheck, CurrentLetter, CompareMethod.Binary)
                        SecondPosAfterDecimal = Left(NumToCheck, Pointer - 1)
                        SecondPosAfterDecimal = StrDup(3 - Len(SecondPosAfterDecimal), "0") & SecondPosAfterDecimal
                        FirstPosAfterDecimal = Mid(NumToCheck, Pointer + 1, 3)
                        NumTreated = Mid(NumToCheck, Pointer + 5, 3)
                        NumAfterDecimal = Mid(NumToCheck, Pointer + 9, 3)

                    Case 4 ' x,xxx,xxx,xxx,xxx.xx
                        Pointer = InStr(NumToCheck, CurrentLetter, CompareMethod.Binary)
                        ThirdPosAfterDecimal = Left(NumToCheck, Pointer - 1)
                        ThirdPosAfterDecimal = StrDup(3 - Len(ThirdPosAfterDecimal), "0") & ThirdPosAfterDecimal
                        SecondPosAfterDecimal = Mid(NumToCheck, Pointer + 1, 3)
                        FirstPosAfterDecimal = Mid(NumToCheck, Pointer + 5, 3)
                        NumTreated = Mid(NumToCheck, Pointer + 9, 3)
                        NumAfterDecimal = Mid(NumToCheck, Pointer + 13, 3)

                End Select

                ' Then, dealing with the number out of the three digit order
                FourthPosAfterDecimal = Right(NumToCheck, 2)
                If FourthPosAfterDecimal = "00" Then FourthPosAfterDecimal = ""

                ' Init the returned string
                ReturnedString = ""

                ' step I : dealing with the first three digit number ("biliardo")
                ' Same logic applies for next steps with adapted names.
                If ThirdPosAfterDecimal <> "" Then
                    ' checking on left
                    NumToTreat = ThirdPosAfterDecimal
                    ' Hundreds are the digit word fused with "cento": "3" gives "trecento". A zero
                    ' hundreds digit gives "zerocento", and its nine characters are removed,
                    ' leaving nothing.
                    TreatedWord = TreatedWord + BasicWord(MyVal(" " & Left(NumToTreat, 1), DecimalPoint)) & "cento"
                    If Left(TreatedWord, 9) = "zerocento" Then TreatedWord = Mid(TreatedWord, 10, 100)
                    ' Second part
                    TreatedWord = TreatedWord & BasicWord(MyVal(" " & Mid(NumToTreat, 2, 2), DecimalPoint))
                    ' A trailing "zero" from a "00" lookup is cut, so "300" gives "trecento" and
                    ' "305" gives "trecentocinque".
                    If Right(TreatedWord, 4) = "zero" Then TreatedWord = Left(TreatedWord, Len(TreatedWord) - 4)
                    If Trim(TreatedWord) <> "" Then
                        ' The scale word is added only for a non-empty group. Unlike the lower
                        ' scales, "biliardo " ends in a space.
                        TreatedWord = TreatedWord & "biliardo "
                    End If
                    ' "unocento" has its first three characters blanked, because Italian writes
                    ' "cento" rather than "unocento". Example: "101" gives "   centouno". The
                    ' spaces are collapsed later.
                    If InStr(TreatedWord, "unocento", CompareMethod.Binary) > 0 Then
                        Mid(TreatedWord, InStr(TreatedWord, "unocento", CompareMethod.Binary), 3) = "   "
                    End If

                    ReturnedString = ReturnedString & TreatedWord
                End If

                ' step II : dealing with the billions
                If SecondPosAfterDecimal <> "" Then
                    ' checking on left
                    NumToTreat = SecondPosAfterDecimal
                    ' Billions group with the same rules, suffixed with "miliardi" and no space,
                    ' so the next group's words fuse directly onto it.
                    TreatedWord = BasicWord(MyVal(" " & Left(NumToTreat, 1), DecimalPoint)) & "cento"
                    If Left(TreatedWord, 9) = "zerocento" Then TreatedWord = Mid(TreatedWord, 10, 100)
                    ' Second part
                    TreatedWord = TreatedWord + BasicWord(MyVal(" " & Mid(NumToTreat, 2, 2), DecimalPoint))
                    If Right(TreatedWord, 4) = "zero" Then TreatedWord = Left(TreatedWord, Len(TreatedWord) - 4)
                    If Trim(TreatedWord) <> "" Then
                        TreatedWord = TreatedWord & "miliardi"
                    End If
                    If InStr(TreatedWord, "unocento", CompareMethod.Binary) > 0 Then
                        Mid(TreatedWord, InStr(TreatedWord, "unocento", CompareMethod.Binary), 3) = "   "
                    End If

                    ReturnedString = ReturnedString + TreatedWord
                End If

                ' step III : dealing with the millions
                If FirstPosAfterDecimal <> "" Then
                    ' checking on left
                    NumToTreat = FirstPosAfterDecimal
                    ' Millions group, suffixed with "milioni".
                    TreatedWord = BasicWord(MyVal(" " & Left(NumToTreat, 1), DecimalPoint)) & "cento"
                    If Left(TreatedWord, 9) = "zerocento" Then TreatedWord = Mid(TreatedWord, 10, 100)
                    ' Second part
                    TreatedWord = TreatedWord + BasicWord(MyVal(" " & Mid(NumToTreat, 2, 2), DecimalPoint))
                    If Right(TreatedWord, 4) = "zero" Then TreatedWord = Left(TreatedWord, Len(TreatedWord) - 4)
                    If Trim(TreatedWord) <> "" Then
                        TreatedWord = TreatedWord & "milioni"
                    End If
                    ' Only a group that is exactly one becomes the singular "unmilione".
                    ' "unomilioni" must be the whole group for this to match, so 101 millions keep
                    ' "milioni".
                    If TreatedWord = "unomilioni" Then TreatedWord = "unmilione"
                    If InStr(TreatedWord, "unocento", CompareMethod.Binary) > 0 Then
                        Mid(TreatedWord, InStr(TreatedWord, "unocento", CompareMethod.Binary), 3) = "   "
                    End If

                    ReturnedString = ReturnedString + TreatedWord
                End If

                ' step IV : dealing with the thousands
                If NumTreated <> "" Then
                    ' checking on left
                    NumToTreat = NumTreated
                    ' Thousands group, suffixed with "mila".
                    TreatedWord = BasicWord(MyVal(" " & Left(NumToTreat, 1), DecimalPoint)) & "cento"
                    If Left(TreatedWord, 9) = "zerocento" Then TreatedWord = Mid(TreatedWord, 10, 100)
                    ' Second part
                    TreatedWord = TreatedWord & BasicWord(MyVal(" " & Mid(NumToTreat, 2, 2), DecimalPoint))
                    If Right(TreatedWord, 4) = "zero" Then TreatedWord = Left(TreatedWord, Len(TreatedWord) - 4)
                    If Trim(TreatedWord) <> "" Then
                        TreatedWord = TreatedWord & "mila"
                    End If
                    ' A thousands group of exactly one becomes "mille". Example: 1,000 gives
                    ' "mille" and 2,000 gives "duemila".
                    If TreatedWord = "unomila" Then TreatedWord = "mille"
                    If InStr(TreatedWord, "unocento", CompareMethod.Binary) > 0 Then
                        Mid(TreatedWord, InStr(TreatedWord, "unocento", CompareMethod.Binary), 3) = "   "
                    End If

                    ReturnedString = ReturnedString & TreatedWord
                End If

                ' step V: Manage number below 1000
                ' here, this is the same as before, followed by the plural currency word.
                If NumAfterDecimal <> "" Then
                    ' checking on left
                    NumToTreat = NumAfterDecimal
                    ' Units group with the same hundreds and tens rules.
                    TreatedWord = BasicWord(MyVal(" " & Left(NumToTreat, 1), DecimalPoint)) & "cento"
                    If Left(TreatedWord, 9) = "zerocento" Then TreatedWord = Mid(TreatedWord, 10, 100)
                    ' Second part
                    TreatedWord = TreatedWord + BasicWord(MyVal(" " & Mid(NumToTreat, 2, 2), DecimalPoint))
                    If Right(TreatedWord, 4) = "zero" Then TreatedWord = Left(TreatedWord, Len(TreatedWord) - 4)
                    If InStr(TreatedWord, "unocento", CompareMethod.Binary) > 0 Then
                        Mid(TreatedWord, InStr(TreatedWord, "unocento", CompareMethod.Binary), 3) = "   "
                    End If

                    ' The currency is separated by a space and appended even for "000", so an
                    ' amount below one unit starts with the currency name.
                    ReturnedString = ReturnedString + TreatedWord & " " & Trim(PluralCurrency) & " "
                End If

                ' Feminine form of one before the currency if needed
                If InStr(Trim(ReturnedString), "uno " & Trim(PluralCurrency), CompareMethod.Binary) > 0 Then
                    ' With a feminine currency, the first "uno <currency>" becomes "una
                    ' <currency>". Because the match is on a substring, "ventuno " also changes,
                    ' to "ventuna".
                    If GenderOfCurrency = Gender.Feminine Then
                        PosFound = InStr(ReturnedString, "uno " & PluralCurrency, CompareMethod.Binary)
                        ReturnedString = Left(ReturnedString, PosFound - 1) & "una " & Mid(ReturnedString, PosFound + 3, Len(ReturnedString))
                    End If
                End If

                ' Use the singular currency when the amount is exactly one
                If InStr(Trim(ReturnedString), "uno " & Trim(PluralCurrency), CompareMethod.Binary) = 1 Then
                    ' When the trimmed string starts with "uno <plural>", the amount is exactly
                    ' one, and the whole string becomes "uno <singular>". The next test does the
                    ' same for "una". Cents are not appended yet, so nothing is lost.
                    ReturnedString = "uno " & Trim(SingularCurrency)
                End If
                If InStr(Trim(ReturnedString), "una " & Trim(PluralCurrency), CompareMethod.Binary) = 1 Then
                    ReturnedString = "una " & Trim(SingularCurrency)
                End If

                ' Cents step. The two cent digits are read as one index, so "05" gives "cinque".
                If FourthPosAfterDecimal <> "" Then ' treatment of coma and cent
                    ' step VI: Manage number after comma and calculate cents value if any
                    ' The gender management is here, so we use "una" or "uno" in connection with the cent word
                    NumToTreat = FourthPosAfterDecimal

                    ' Italian joins the cents with a space, or with "virgola" when placeholders
                    ' stand in for the names. The singular cent name is used
                    ' when the cents value reads "uno".
                    If BasicWord(MyVal(" " & NumToTreat, DecimalPoint)) <> "uno" And BasicWord(MyVal(" " & NumToTreat, DecimalPoint)) <> "una" Then
                        ' Example: 3.01 gives "tre euro uno centesimo", using the singular cent
                        ' name because the cents word is "uno". The joiner is a plain space, or "
                        ' virgola " in placeholder mode.
                        ReturnedString = ReturnedString & IIf(NewGenderChange = False, " ", " virgola ") & BasicWord(MyVal(" " & NumToTreat, DecimalPoint)) & " " & Trim(PluralCent)
                    Else
                        ReturnedString = ReturnedString & IIf(NewGenderChange = False, " ", " virgola ") & BasicWord(MyVal(" " & NumToTreat, DecimalPoint)) & " " & Trim(SingularCent)
                    End If

                    ' At the end, to check if there are any number "uno" and correct if yes
                    If InStr(Trim(ReturnedString), "uno " & Trim(PluralCent), CompareMethod.Binary) > 0 Then
                        ' With a feminine cent name, the first "uno <plural cent>" becomes "una".
                        ' The next test does the same for the singular cent name.
                        If GenderOfCent = Gender.Feminine Then
                            PosFound = InStr(ReturnedString, "uno " & PluralCent, CompareMethod.Binary)
                            ReturnedString = Left(ReturnedString, PosFound - 1) & "una " & Mid(ReturnedString, PosFound + 3, Len(ReturnedString))
                        End If
                    End If

                    If InStr(Trim(ReturnedString), "uno " & Trim(SingularCent), CompareMethod.Binary) > 0 Then
                        If GenderOfCent = Gender.Feminine Then
                            PosFound = InStr(ReturnedString, "uno " & SingularCent, CompareMethod.Binary)
                            ReturnedString = Left(ReturnedString, PosFound - 1) & "una " & Mid(ReturnedString, PosFound + 3, Len(ReturnedString))
                        End If
                    End If

                End If

                ReturnedString = Space(10) + ReturnedString
                ReturnedString = Trim(ReturnedString)
                ' Collapses the spaces left by blanked "uno" parts and by the space-separated
                ' currency.
                Do While InStr(ReturnedString, "  ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "  ", CompareMethod.Binary)) & Mid(ReturnedString, InStr(ReturnedString, "  ", CompareMethod.Binary) + 2, 500)
                Loop

                Do While InStr(ReturnedString, "  ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "  ", CompareMethod.Binary)) & Mid(ReturnedString, InStr(ReturnedString, "  ", CompareMethod.Binary) + 2, 500)
                Loop

                ' Zero amount before the currency
                If Left(ReturnedString, Len(Trim(PluralCurrency))) = Trim(PluralCurrency) Then ReturnedString = "zero " & Trim(SingularCurrency) & Right(ReturnedString, Len(ReturnedString) - Len(PluralCurrency))

                ' The preceding test handles an amount below one unit. It replaces the leading
                ' currency name with "zero <singular>" and keeps the rest, such as the cents. The
                ' string is then trimmed and collapsed again.
                ReturnedString = Trim(ReturnedString)
                Do While InStr(ReturnedString, "  ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "  ", CompareMethod.Binary)) & Mid(ReturnedString, InStr(ReturnedString, "  ", CompareMethod.Binary) + 2, 500)
                Loop

                ' Manage sign here
                If NumSeparators = 1 Then ReturnedString = "meno " & ReturnedString

                ' Manage the first letter to be Uppercase
                Mid(ReturnedString, 1, 1) = UCase(Mid(ReturnedString, 1, 1))

                ' Fill out the return string with the final string
                If NewGenderChange = True Then
                    ' Italian point word used to find the decimals in placeholder mode.
                    DotWord = " virgola "
                    NumToFormat = ManageStandardString(ReturnedString, DotWord, BasicWord)
                Else
                    NumToFormat = ReturnedString & "."
                End If

            ' Dutch branch. Each group is first spelled with spaces and then fused by
            ' RemoveSpaces. "een" in front of honderd and duizend is dropped afterwards. "en" is
            ' inserted after honderd and after the scale words when a number from 1 to 12 follows.
            Case "NL", "NL-BE", "NL-NL"

                NumberToTreat = Number

                BasicWord(0) = "nul"
                BasicWord(1) = "een"
                BasicWord(2) = "twee"
                BasicWord(3) = "drie"
                BasicWord(4) = "vier"
                BasicWord(5) = "vijf"
                BasicWord(6) = "zes"
                BasicWord(7) = "zeven"
                BasicWord(8) = "acht"
                BasicWord(9) = "negen"
                BasicWord(10) = "tien"
                BasicWord(11) = "elf"
                BasicWord(12) = "twaalf"
                BasicWord(13) = "dertien"
                BasicWord(14) = "veertien"
                BasicWord(15) = "vijftien"
                BasicWord(16) = "zestien"
                BasicWord(17) = "zeventien"
                BasicWord(18) = "achttien"
                BasicWord(19) = "negentien"
                BasicWord(20) = "twintig"
                BasicWord(21) = "eenentwintig"
                BasicWord(22) = "tweeëntwintig"
                BasicWord(23) = "drieëntwintig "
                BasicWord(24) = "vierentwintig"
                BasicWord(25) = "vijfentwintig"
                BasicWord(26) = "zesentwintig"
                BasicWord(27) = "zevenentwintig"
                BasicWord(28) = "achtentwintig"
                BasicWord(29) = "negenentwintig"
                BasicWord(30) = "dertig"
                BasicWord(31) = "eenendertig"
                BasicWord(32) = "tweeëndertig"
                BasicWord(33) = "drieëndertig"
                BasicWord(34) = "vierendertig"
                BasicWord(35) = "vijfendertig"
                BasicWord(36) = "zesendertig"
                BasicWord(37) = "zevenendertig"
                BasicWord(38) = "achtendertig"
                BasicWord(39) = "negenendertig"
                BasicWord(40) = "veertig"
                BasicWord(41) = "eenenveertig"
                BasicWord(42) = "tweeënveertig"
                BasicWord(43) = "drieënveertig"
                BasicWord(44) = "vierenveertig"
                BasicWord(45) = "vijfenveertig"
                BasicWord(46) = "zesenveertig"
                BasicWord(47) = "zevenenveertig"
                BasicWord(48) = "achtenveertig"
                BasicWord(49) = "negenenveertig"
                BasicWord(50) = "vijftig"
                BasicWord(51) = "eenenvijftig"
                BasicWord(52) = "tweeënvijftig"
                BasicWord(53) = "drieënvijftig"
                BasicWord(54) = "vierenvijftig"
                BasicWord(55) = "vijfenvijftig"
                BasicWord(56) = "zesenvijftig"
                BasicWord(57) = "zevenenvijftig"
                BasicWord(58) = "achtenvijftig"
                BasicWord(59) = "negenenvijftig"
                BasicWord(60) = "zestig"
                BasicWord(61) = "eenenzestig"
                BasicWord(62) = "tweeënzestig"
                BasicWord(63) = "drieënzestig"
                BasicWord(64) = "vierenzestig"
                BasicWord(65) = "vijfenzestig"
                BasicWord(66) = "zesenzestig"
                BasicWord(67) = "zevenenzestig"
                BasicWord(68) = "achtenzestig"
                BasicWord(69) = "negenenzestig"
                BasicWord(70) = "zeventig"
                BasicWord(71) = "eenenzeventig"
                BasicWord(72) = "tweeënzeventig"
                BasicWord(73) = "drieënzeventig"
                BasicWord(74) = "vierenzeventig"
                BasicWord(75) = "vijfenzeventig"
                BasicWord(76) = "zesenzeventig"
                BasicWord(77) = "zevenenzeventig"
                BasicWord(78) = "achtenzeventig"
                BasicWord(79) = "negenenzeventig"
                BasicWord(80) = "tachtig"
                BasicWord(81) = "eenentachtig"
                BasicWord(82) = "tweeëntachtig"
                BasicWord(83) = "drieëntachtig"
                BasicWord(84) = "vierentachtig"
                BasicWord(85) = "vijfentachtig"
                BasicWord(86) = "zesentachtig"
                BasicWord(87) = "zevenentachtig"
                BasicWord(88) = "achtentachtig"
                BasicWord(89) = "negenentachtig"
                BasicWord(90) = "negentig"
                BasicWord(91) = "eenennegentig"
                BasicWord(92) = "tweeënnegentig"
                BasicWord(93) = "drieënnegentig"
                BasicWord(94) = "vierennegentig"
                BasicWord(95) = "vijfennegentig"
                BasicWord(96) = "zesennegentig"
                BasicWord(97) = "zevenennegentig"
                BasicWord(98) = "achtennegentig"
                BasicWord(99) = "negenennegentig"

                ' Convert number to text here
                ' Step one, taking care of either negative or positive number, we take only positives numbers
                If NumberToTreat < 0 Then
                    ' Same sign handling as the other branches; "min " is prefixed at the end.
                    NumSeparators = 1
                    NumberToTreat = Math.Abs(NumberToTreat)
                Else
                    NumSeparators = 0
                End If

                ' Step two, put in good format (two digits after the decimal point, with thousand separators)
                FormattedNumber = Trim(Format(NumberToTreat, "#,##0.00"))

                ' First loop: taking off left separator
                Do While Left(FormattedNumber, 1) = CurrentLetter
                    FormattedNumber = Mid(FormattedNumber, 2, Len(FormattedNumber) - 1)
                Loop

                ' Formatting and group split match the French branch. Example: 1,000,005.00 gives
                ' millions "001", thousands "000" and units "005".
                NumToCheck = FormattedNumber

                ' First count number of 3 step order of digit until separator
                IncByThree = 0
                SearchStart = 1
                Do While InStr(SearchStart, NumToCheck, CurrentLetter, CompareMethod.Binary) > 0
                    IncByThree = IncByThree + 1
                    SearchStart = InStr(SearchStart, NumToCheck, CurrentLetter, CompareMethod.Binary) + 1
                Loop

                ' Init each step data
                NumAfterDecimal = ""
                NumTreated = ""
                FirstPosAfterDecimal = ""
                SecondPosAfterDecimal = ""
                ThirdPosAfterDecimal = ""
                FourthPosAfterDecimal = ""

                ' then, the loop to separate each single step
                Select Case IncByThree

                    Case 0 '  x.xx
                        CharCounter = InStr(NumToCheck, DecimalPoint, CompareMethod.Binary)
                        NumAfterDecimal = Left(NumToCheck, CharCounter - 1)
                        NumAfterDecimal = StrDup(3 - Len(NumAfterDecimal), "0") & NumAfterDecimal

                    Case 1  ' x,xxx.xx
                        Pointer = InStr(NumToCheck, CurrentLetter, CompareMethod.Binary)
                        NumTreated = Left(NumToCheck, Pointer - 1)
                        NumTreated = StrDup(3 - Len(NumTreated), "0") & NumTreated
                        NumAfterDecimal = Mid(NumToCheck, Pointer + 1, 3)

                    Case 2  ' x,xxx,xxx.xx
                        Pointer = InStr(NumToCheck, CurrentLetter, CompareMethod.Binary)
                        FirstPosAfterDecimal = Left(NumToCheck, Pointer - 1)
                        FirstPosAfterDecimal = StrDup(3 - Len(FirstPosAfterDecimal), "0") & FirstPosAfterDecimal
                        NumTreated = Mid(NumToCheck, Pointer + 1, 3)
                        NumAfterDecimal = Mid(NumToCheck, Pointer + 5, 3)

                    Case 3  ' x,xxx,xxx,xxx.xx
                        Pointer = InStr(NumToCheck, CurrentLetter, CompareMethod.Binary)
                        SecondPosAfterDecimal = Left(NumToCheck, Pointer - 1)
                        SecondPosAfterDecimal = StrDup(3 - Len(SecondPosAfterDecimal), "0") & SecondPosAfterDecimal
                        FirstPosAfterDecimal = Mid(NumToCheck, Pointer + 1, 3)
                        NumTreated = Mid(NumToCheck, Pointer + 5, 3)
                        NumAfterDecimal = Mid(NumToCheck, Pointer + 9, 3)

                    Case 4 ' x,xxx,xxx,xxx,xxx.xx
                        Pointer = InStr(NumToCheck, CurrentLetter, CompareMethod.Binary)
                        ThirdPosAfterDecimal = Left(NumToCheck, Pointer - 1)
                        ThirdPosAfterDecimal = StrDup(3 - Len(ThirdPosAfterDecimal), "0") & ThirdPosAfterDecimal
                        SecondPosAfterDecimal = Mid(NumToCheck, Pointer + 1, 3)
                        FirstPosAfterDecimal = Mid(NumToCheck, Pointer + 5, 3)
                        NumTreated = Mid(NumToCheck, Pointer + 9, 3)
                        NumAfterDecimal = Mid(NumToCheck, Pointer + 13, 3)

                End Select

                ' Then, dealing with the number out of the three digit order
                FourthPosAfterDecimal = Right(NumToCheck, 2)
                If FourthPosAfterDecimal = "00" Then FourthPosAfterDecimal = ""

                ' Init the returned string
                ReturnedString = ""

                ' step I : dealing with the trillions (biljoen in dutch)
                If ThirdPosAfterDecimal <> "" Then
                    ' checking on left
                    NumToTreat = ThirdPosAfterDecimal
                    ' Hundreds are the digit word plus " honderd": "3" gives "drie honderd". A
                    ' zero hundreds digit gives "nul honderd", cut to a bare "honderd" that a
                    ' later test removes.
                    TreatedWord = BasicWord(MyVal(" " & Left(NumToTreat, 1), DecimalPoint)) & " honderd"
                    If Left(TreatedWord, 11) = "nul honderd" Then TreatedWord = Mid(TreatedWord, 5, 100)
                    ' Second part
                    TreatedWord = TreatedWord & " " & BasicWord(MyVal(" " & Mid(NumToTreat, 2, 2), DecimalPoint)) & " "
                    ' The last two digits are added with spaces around them. A trailing "nul "
                    ' from "00" becomes a single space, so "300" gives "drie honderd  ".
                    If Right(TreatedWord, 4) = "nul " Then TreatedWord = Left(TreatedWord, Len(TreatedWord) - 4) & " "
                    ' A bare "honderd" left by a zero hundreds digit is removed with its first
                    ' seven characters. Example: "005" gives "honderd vijf " and then " vijf ".
                    If Left(TreatedWord, 7) = "honderd" Then TreatedWord = Mid(TreatedWord, 8, Len(TreatedWord))
                    ' Fuses the group by deleting every space. Example: "drie honderd vijf "
                    ' becomes "driehonderdvijf". The scale word then follows with spaces on both
                    ' sides.
                    TreatedWord = RemoveSpaces(TreatedWord)
                    If Trim(TreatedWord) <> "" Then
                        TreatedWord = TreatedWord & " biljoen "
                    End If
                    ' A group that fused to nothing adds nothing, because the scale word was
                    ' skipped.
                    ReturnedString = ReturnedString & TreatedWord

                End If

                ' step II : dealing with the billions (miljard in dutch)
                If SecondPosAfterDecimal <> "" Then
                    ' checking on left
                    NumToTreat = SecondPosAfterDecimal
                    ' Billions group with the same rules, suffixed with " miljard ".
                    TreatedWord = BasicWord(MyVal(" " & Left(NumToTreat, 1), DecimalPoint)) & " honderd"
                    If Left(TreatedWord, 11) = "nul honderd" Then TreatedWord = Mid(TreatedWord, 5, 100)
                    ' Second part
                    TreatedWord = TreatedWord & " " & BasicWord(MyVal(" " & Mid(NumToTreat, 2, 2), DecimalPoint)) & " "
                    If Right(TreatedWord, 4) = "nul " Then TreatedWord = Left(TreatedWord, Len(TreatedWord) - 4) & " "
                    If Left(TreatedWord, 7) = "honderd" Then TreatedWord = Mid(TreatedWord, 8, Len(TreatedWord))
                    TreatedWord = RemoveSpaces(TreatedWord)
                    If Trim(TreatedWord) <> "" Then
                        TreatedWord = TreatedWord & " miljard "
                    End If

                    ReturnedString = ReturnedString & TreatedWord
                End If

                ' step III : dealing with the millions (miljoen in dutch)
                If FirstPosAfterDecimal <> "" Then
                    ' checking on left
                    NumToTreat = FirstPosAfterDecimal
                    ' Millions group, suffixed with " miljoen ". Example: "001" gives "een miljoen
                    ' ".
                    TreatedWord = BasicWord(MyVal(" " & Left(NumToTreat, 1), DecimalPoint)) & " honderd"
                    If Left(TreatedWord, 11) = "nul honderd" Then TreatedWord = Mid(TreatedWord, 5, 100)
                    ' Second part
                    TreatedWord = TreatedWord & " " & BasicWord(MyVal(" " & Mid(NumToTreat, 2, 2), DecimalPoint)) & " "
                    If Right(TreatedWord, 4) = "nul " Then TreatedWord = Left(TreatedWord, Len(TreatedWord) - 4) & " "
                    If Left(TreatedWord, 7) = "honderd" Then TreatedWord = Mid(TreatedWord, 8, Len(TreatedWord))
                    TreatedWord = RemoveSpaces(TreatedWord)
                    If Trim(TreatedWord) <> "" Then
                        TreatedWord = TreatedWord & " miljoen "
                    End If

                    ReturnedString = ReturnedString & TreatedWord
                End If

                ' step IV : dealing with the thousands (duizend in Dutch)
                If NumTreated <> "" Then
                    ' checking on left
                    NumToTreat = NumTreated
                    ' Thousands group with the same hundreds and tens rules.
                    TreatedWord = BasicWord(MyVal(" " & Left(NumToTreat, 1), DecimalPoint)) & " honderd"
                    If Left(TreatedWord, 11) = "nul honderd" Then TreatedWord = Mid(TreatedWord, 5, 100)
                    ' Second part
                    TreatedWord = TreatedWord & " " & BasicWord(MyVal(" " & Mid(NumToTreat, 2, 2), DecimalPoint)) & " "
                    If Right(TreatedWord, 4) = "nul " Then TreatedWord = Left(TreatedWord, Len(TreatedWord) - 4) & " "
                    If Left(TreatedWord, 7) = "honderd" Then TreatedWord = Mid(TreatedWord, 8, Len(TreatedWord))
                    If Trim(TreatedWord) <> "" Then
                        ' Here "duizend" is added before the spaces are removed, so it fuses with
                        ' the number. Example: "005" gives " vijf  duizend ", fused to
                        ' "vijfduizend".
                        TreatedWord = TreatedWord & " duizend "
                    End If
                    ' One space is added back after the fused thousands, so a following units
                    ' number stays a separate word for the "duizend en" rule.
                    TreatedWord = RemoveSpaces(TreatedWord) & " "

                    ReturnedString = ReturnedString & TreatedWord
                End If

                ' Proceed to the last and lowest number below 1000 (honderd in dutch, hundred in English)
                ' followed by the currency
                If NumAfterDecimal <> "" Then
                    ' checking on left
                    NumToTreat = NumAfterDecimal

                    TreatedWord = BasicWord(MyVal(" " & Left(NumToTreat, 1), DecimalPoint)) & " honderd"
                    If Left(TreatedWord, 11) = "nul honderd" Then TreatedWord = Mid(TreatedWord, 5, 100)
                    ' Second part
                    TreatedWord = TreatedWord & " " & BasicWord(MyVal(" " & Mid(NumToTreat, 2, 2), DecimalPoint)) & " "
                    If Right(TreatedWord, 4) = "nul " Then TreatedWord = Left(TreatedWord, Len(TreatedWord) - 4) & " "
                    ' In the units group the spaces are removed before the bare honderd is tested,
                    ' so "honderd vijf " is fused to "honderdvijf" first.
                    TreatedWord = RemoveSpaces(TreatedWord)
                    ' A bare leading "honderd" is then cut with its seven characters, and a space
                    ' is added. Example: "honderdvijf" becomes "vijf ".
                    If Left(TreatedWord, 7) = "honderd" Then TreatedWord = Mid(TreatedWord, 8, Len(TreatedWord)) & " "

                    ' The currency is appended even for "000", so an amount below one unit starts
                    ' with the currency name.
                    ReturnedString = ReturnedString & TreatedWord & " " & Trim(PluralCurrency) & " "
                End If

                ' in Dutch language, "eenhonderd" and "eenduizend" are written "honderd" and "duizend"
                Do While InStr(ReturnedString, "eenhonderd", CompareMethod.Binary) > 0
                    ' Every "eenhonderd" loses its first three characters, because Dutch writes
                    ' "honderd" rather than "eenhonderd". Example: 100 gives "honderd". The
                    ' following loop does the same for "eenduizend".
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "eenhonderd", CompareMethod.Binary) - 1) & Mid(ReturnedString, InStr(ReturnedString, "eenhonderd", CompareMethod.Binary) + 3, 500)
                Loop

                Do While InStr(ReturnedString, "eenduizend", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "eenduizend", CompareMethod.Binary) - 1) & Mid(ReturnedString, InStr(ReturnedString, "eenduizend", CompareMethod.Binary) + 3, 500)
                Loop

                ' Then, we add "en" between hundred and a following small number
                ReturnedString = RemoveTwoSpaces(ReturnedString)
                ' First collapses double spaces. Then "honderd" directly followed by a small
                ' number and a space gets "en" inserted. The trailing space in the pattern limits
                ' the rule to numbers that end the fused group. Example: "honderdvijf euro"
                ' becomes "honderdenvijf euro", while "honderdvijfentwintig" is untouched.
                Do While InStr(ReturnedString, "honderdeen ", CompareMethod.Binary) > 0
                    ' The tail resumes one character before the end of the pattern, so the space
                    ' after the small number is kept.
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "honderdeen ", CompareMethod.Binary) - 1) & "honderdeneen" & Mid(ReturnedString, InStr(ReturnedString, "honderdeen ", CompareMethod.Binary) + 10, 500)
                Loop

                Do While InStr(ReturnedString, "honderdtwee ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "honderdtwee ", CompareMethod.Binary) - 1) & "honderdentwee" & Mid(ReturnedString, InStr(ReturnedString, "honderdtwee ", CompareMethod.Binary) + 11, 500)
                Loop

                Do While InStr(ReturnedString, "honderddrie ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "honderddrie ", CompareMethod.Binary) - 1) & "honderdendrie" & Mid(ReturnedString, InStr(ReturnedString, "honderddrie ", CompareMethod.Binary) + 11, 500)
                Loop

                Do While InStr(ReturnedString, "honderdvier ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "honderdvier ", CompareMethod.Binary) - 1) & "honderdenvier" & Mid(ReturnedString, InStr(ReturnedString, "honderdvier ", CompareMethod.Binary) + 11, 500)
                Loop

                Do While InStr(ReturnedString, "honderdvijf ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "honderdvijf ", CompareMethod.Binary) - 1) & "honderdenvijf" & Mid(ReturnedString, InStr(ReturnedString, "honderdvijf ", CompareMethod.Binary) + 11, 500)
                Loop

                Do While InStr(ReturnedString, "honderdzes ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "honderdzes ", CompareMethod.Binary) - 1) & "honderdenzes" & Mid(ReturnedString, InStr(ReturnedString, "honderdzes ", CompareMethod.Binary) + 10, 500)
                Loop

                Do While InStr(ReturnedString, "honderdzeven ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "honderdzeven ", CompareMethod.Binary) - 1) & "honderdenzeven" & Mid(ReturnedString, InStr(ReturnedString, "honderdzeven ", CompareMethod.Binary) + 12, 500)
                Loop

                Do While InStr(ReturnedString, "honderdacht ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "honderdacht ", CompareMethod.Binary) - 1) & "honderdenacht" & Mid(ReturnedString, InStr(ReturnedString, "honderdacht ", CompareMethod.Binary) + 11, 500)
                Loop

                Do While InStr(ReturnedString, "honderdnegen ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "honderdnegen ", CompareMethod.Binary) - 1) & "honderdennegen" & Mid(ReturnedString, InStr(ReturnedString, "honderdnegen ", CompareMethod.Binary) + 12, 500)
                Loop

                Do While InStr(ReturnedString, "honderdtien ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "honderdtien ", CompareMethod.Binary) - 1) & "honderdentien" & Mid(ReturnedString, InStr(ReturnedString, "honderdtien ", CompareMethod.Binary) + 11, 500)
                Loop

                Do While InStr(ReturnedString, "honderdelf ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "honderdelf ", CompareMethod.Binary) - 1) & "honderdenelf" & Mid(ReturnedString, InStr(ReturnedString, "honderdelf ", CompareMethod.Binary) + 10, 500)
                Loop

                Do While InStr(ReturnedString, "honderdtwaalf ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "honderdtwaalf ", CompareMethod.Binary) - 1) & "honderdentwaalf" & Mid(ReturnedString, InStr(ReturnedString, "honderdtwaalf ", CompareMethod.Binary) + 13, 500)
                Loop

                Do While InStr(ReturnedString, "honderdtwee ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "honderdeen ", CompareMethod.Binary) - 1) & "honderdeneen" & Mid(ReturnedString, InStr(ReturnedString, "honderdeen ", CompareMethod.Binary) + 10, 500)
                Loop

                Do While InStr(ReturnedString, "honderdeen ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "honderdeen ", CompareMethod.Binary) - 1) & "honderdeneen" & Mid(ReturnedString, InStr(ReturnedString, "honderdeen ", CompareMethod.Binary) + 10, 500)
                Loop

                Do While InStr(ReturnedString, "honderdvijf ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "honderdvijf ", CompareMethod.Binary) - 1) & "honderdenvijf" & Mid(ReturnedString, InStr(ReturnedString, "honderdvijf ", CompareMethod.Binary) + 11, 500)
                Loop

                ' Collapses double spaces before the scale-word rules, whose patterns expect a
                ' single space.
                ReturnedString = RemoveTwoSpaces(ReturnedString)

                ' after, the same for million  (which is miljoen in Dutch)
                Do While InStr(ReturnedString, "miljoen een ", CompareMethod.Binary) > 0
                    ' A scale word followed by a separate small number from 1 to 12 gets "en"
                    ' inserted. Example: 1,000,005 builds "een miljoen vijf euro", which becomes
                    ' "een miljoen en vijf euro".
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "miljoen een ", CompareMethod.Binary) - 1) & "miljoen en een" & Mid(ReturnedString, InStr(ReturnedString, "miljoen een ", CompareMethod.Binary) + 11, 500)
                Loop

                Do While InStr(ReturnedString, "miljoen twee ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "miljoen twee ", CompareMethod.Binary) - 1) & "miljoen en twee" & Mid(ReturnedString, InStr(ReturnedString, "miljoen twee ", CompareMethod.Binary) + 12, 500)
                Loop

                Do While InStr(ReturnedString, "miljoen drie ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "miljoen drie ", CompareMethod.Binary) - 1) & "miljoen en drie" & Mid(ReturnedString, InStr(ReturnedString, "miljoen drie ", CompareMethod.Binary) + 12, 500)
                Loop

                Do While InStr(ReturnedString, "miljoen vier ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "miljoen vier ", CompareMethod.Binary) - 1) & "miljoen en vier" & Mid(ReturnedString, InStr(ReturnedString, "miljoen vier ", CompareMethod.Binary) + 12, 500)
                Loop

                Do While InStr(ReturnedString, "miljoen vijf ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "miljoen vijf ", CompareMethod.Binary) - 1) & "miljoen en vijf" & Mid(ReturnedString, InStr(ReturnedString, "miljoen vijf ", CompareMethod.Binary) + 12, 500)
                Loop

                Do While InStr(ReturnedString, "miljoen zes ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "miljoen zes ", CompareMethod.Binary) - 1) & "miljoen en zes" & Mid(ReturnedString, InStr(ReturnedString, "miljoen zes ", CompareMethod.Binary) + 11, 500)
                Loop

                Do While InStr(ReturnedString, "miljoen zeven ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "miljoen zeven ", CompareMethod.Binary) - 1) & "miljoen en zeven" & Mid(ReturnedString, InStr(ReturnedString, "miljoen zeven ", CompareMethod.Binary) + 13, 500)
                Loop

                Do While InStr(ReturnedString, "miljoen acht ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "miljoen acht ", CompareMethod.Binary) - 1) & "miljoen en acht" & Mid(ReturnedString, InStr(ReturnedString, "miljoen acht ", CompareMethod.Binary) + 12, 500)
                Loop

                Do While InStr(ReturnedString, "miljoen negen ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "miljoen negen ", CompareMethod.Binary) - 1) & "miljoen en negen" & Mid(ReturnedString, InStr(ReturnedString, "miljoen negen ", CompareMethod.Binary) + 13, 500)
                Loop

                Do While InStr(ReturnedString, "miljoen tien ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "miljoen tien ", CompareMethod.Binary) - 1) & "miljoen en tien" & Mid(ReturnedString, InStr(ReturnedString, "miljoen tien ", CompareMethod.Binary) + 12, 500)
                Loop

                Do While InStr(ReturnedString, "miljoen elf ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "miljoen elf ", CompareMethod.Binary) - 1) & "miljoen en elf" & Mid(ReturnedString, InStr(ReturnedString, "miljoen elf ", CompareMethod.Binary) + 11, 500)
                Loop

                Do While InStr(ReturnedString, "miljoen twaalf ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "miljoen twaalf ", CompareMethod.Binary) - 1) & "miljoen en twaalf" & Mid(ReturnedString, InStr(ReturnedString, "miljoen twaalf ", CompareMethod.Binary) + 14, 500)
                Loop

                ReturnedString = RemoveTwoSpaces(ReturnedString)

                ' after, the same for thousands
                Do While InStr(ReturnedString, "duizend een ", CompareMethod.Binary) > 0
                    ' The same "en" rule after "duizend". Example: 5,003 builds "vijfduizend drie
                    ' euro", which becomes "vijfduizend en drie euro".
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "duizend een ", CompareMethod.Binary) - 1) & "duizend en een" & Mid(ReturnedString, InStr(ReturnedString, "duizend een ", CompareMethod.Binary) + 11, 500)
                Loop

                Do While InStr(ReturnedString, "duizend twee ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "duizend twee ", CompareMethod.Binary) - 1) & "duizend en twee" & Mid(ReturnedString, InStr(ReturnedString, "duizend twee ", CompareMethod.Binary) + 12, 500)
                Loop

                Do While InStr(ReturnedString, "duizend drie ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "duizend drie ", CompareMethod.Binary) - 1) & "duizend en drie" & Mid(ReturnedString, InStr(ReturnedString, "duizend drie ", CompareMethod.Binary) + 12, 500)
                Loop

                Do While InStr(ReturnedString, "duizend vier ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "duizend vier ", CompareMethod.Binary) - 1) & "duizend en vier" & Mid(ReturnedString, InStr(ReturnedString, "duizend vier ", CompareMethod.Binary) + 12, 500)
                Loop

                Do While InStr(ReturnedString, "duizend vijf ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "duizend vijf ", CompareMethod.Binary) - 1) & "duizend en vijf" & Mid(ReturnedString, InStr(ReturnedString, "duizend vijf ", CompareMethod.Binary) + 12, 500)
                Loop

                Do While InStr(ReturnedString, "duizend zes ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "duizend zes ", CompareMethod.Binary) - 1) & "duizend en zes" & Mid(ReturnedString, InStr(ReturnedString, "duizend zes ", CompareMethod.Binary) + 11, 500)
                Loop

                Do While InStr(ReturnedString, "duizend zeven ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "duizend zeven ", CompareMethod.Binary) - 1) & "duizend en zeven" & Mid(ReturnedString, InStr(ReturnedString, "duizend zeven ", CompareMethod.Binary) + 13, 500)
                Loop

                Do While InStr(ReturnedString, "duizend acht ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "duizend acht ", CompareMethod.Binary) - 1) & "duizend en acht" & Mid(ReturnedString, InStr(ReturnedString, "duizend acht ", CompareMethod.Binary) + 12, 500)
                Loop

                Do While InStr(ReturnedString, "duizend negen ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "duizend negen ", CompareMethod.Binary) - 1) & "duizend en negen" & Mid(ReturnedString, InStr(ReturnedString, "duizend negen ", CompareMethod.Binary) + 13, 500)
                Loop

                Do While InStr(ReturnedString, "duizend tien ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "duizend tien ", CompareMethod.Binary) - 1) & "duizend en tien" & Mid(ReturnedString, InStr(ReturnedString, "duizend tien ", CompareMethod.Binary) + 12, 500)
                Loop

                Do While InStr(ReturnedString, "duizend elf ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "duizend elf ", CompareMethod.Binary) - 1) & "duizend en elf" & Mid(ReturnedString, InStr(ReturnedString, "duizend elf ", CompareMethod.Binary) + 11, 500)
                Loop

                Do While InStr(ReturnedString, "duizend twaalf ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "duizend twaalf ", CompareMethod.Binary) - 1) & "duizend en twaalf" & Mid(ReturnedString, InStr(ReturnedString, "duizend twaalf ", CompareMethod.Binary) + 14, 500)
                Loop

                ReturnedString = RemoveTwoSpaces(ReturnedString)

                ' Then same for millions
                Do While InStr(ReturnedString, "miljoen een ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "miljoen een ", CompareMethod.Binary) - 1) & "miljoen en een" & Mid(ReturnedString, InStr(ReturnedString, "miljoen een ", CompareMethod.Binary) + 11, 500)
                Loop

                Do While InStr(ReturnedString, "miljoen twee ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "miljoen twee ", CompareMethod.Binary) - 1) & "miljoen en twee" & Mid(ReturnedString, InStr(ReturnedString, "miljoen twee ", CompareMethod.Binary) + 12, 500)
                Loop

                Do While InStr(ReturnedString, "miljoen drie ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "miljoen drie ", CompareMethod.Binary) - 1) & "miljoen en drie" & Mid(ReturnedString, InStr(ReturnedString, "miljoen drie ", CompareMethod.Binary) + 12, 500)
                Loop

                Do While InStr(ReturnedString, "miljoen vier ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "miljoen vier ", CompareMethod.Binary) - 1) & "miljoen en vier" & Mid(ReturnedString, InStr(ReturnedString, "miljoen vier ", CompareMethod.Binary) + 12, 500)
                Loop

                Do While InStr(ReturnedString, "miljoen vijf ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "miljoen vijf ", CompareMethod.Binary) - 1) & "miljoen en vijf" & Mid(ReturnedString, InStr(ReturnedString, "miljoen vijf ", CompareMethod.Binary) + 12, 500)
                Loop

                Do While InStr(ReturnedString, "miljoen zes ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "miljoen zes ", CompareMethod.Binary) - 1) & "miljoen en zes" & Mid(ReturnedString, InStr(ReturnedString, "miljoen zes ", CompareMethod.Binary) + 11, 500)
                Loop

                Do While InStr(ReturnedString, "miljoen zeven ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "miljoen zeven ", CompareMethod.Binary) - 1) & "miljoen en zeven" & Mid(ReturnedString, InStr(ReturnedString, "miljoen zeven ", CompareMethod.Binary) + 13, 500)
                Loop

                Do While InStr(ReturnedString, "miljoen acht ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "miljoen acht ", CompareMethod.Binary) - 1) & "miljoen en acht" & Mid(ReturnedString, InStr(ReturnedString, "miljoen acht ", CompareMethod.Binary) + 12, 500)
                Loop

                Do While InStr(ReturnedString, "miljoen negen ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "miljoen negen ", CompareMethod.Binary) - 1) & "miljoen en negen" & Mid(ReturnedString, InStr(ReturnedString, "miljoen negen ", CompareMethod.Binary) + 13, 500)
                Loop

                Do While InStr(ReturnedString, "miljoen tien ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "miljoen tien ", CompareMethod.Binary) - 1) & "miljoen en tien" & Mid(ReturnedString, InStr(ReturnedString, "miljoen tien ", CompareMethod.Binary) + 12, 500)
                Loop

                Do While InStr(ReturnedString, "miljoen elf ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "miljoen elf ", CompareMethod.Binary) - 1) & "miljoen en elf" & Mid(ReturnedString, InStr(ReturnedString, "miljoen elf ", CompareMethod.Binary) + 11, 500)
                Loop

                Do While InStr(ReturnedString, "miljoen twaalf ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "miljoen twaalf ", CompareMethod.Binary) - 1) & "miljoen en twaalf" & Mid(ReturnedString, InStr(ReturnedString, "miljoen twaalf ", CompareMethod.Binary) + 14, 500)
                Loop

                ReturnedString = RemoveTwoSpaces(ReturnedString)

                ' Same for billions (miljard in Dutch)
                Do While InStr(ReturnedString, "miljard een ", CompareMethod.Binary) > 0
                    ' The same "en" rule after "miljard". The block after this one applies it
                    ' after "biljoen".
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "miljard een ", CompareMethod.Binary) - 1) & "miljard en een" & Mid(ReturnedString, InStr(ReturnedString, "miljard een ", CompareMethod.Binary) + 11, 500)
                Loop

                Do While InStr(ReturnedString, "miljard twee ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "miljard twee ", CompareMethod.Binary) - 1) & "miljard en twee" & Mid(ReturnedString, InStr(ReturnedString, "miljard twee ", CompareMethod.Binary) + 12, 500)
                Loop

                Do While InStr(ReturnedString, "miljard drie ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "miljard drie ", CompareMethod.Binary) - 1) & "miljard en drie" & Mid(ReturnedString, InStr(ReturnedString, "miljard drie ", CompareMethod.Binary) + 12, 500)
                Loop

                Do While InStr(ReturnedString, "miljard vier ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "miljard vier ", CompareMethod.Binary) - 1) & "miljard en vier" & Mid(ReturnedString, InStr(ReturnedString, "miljard vier ", CompareMethod.Binary) + 12, 500)
                Loop

                Do While InStr(ReturnedString, "miljard vijf ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "miljard vijf ", CompareMethod.Binary) - 1) & "miljard en vijf" & Mid(ReturnedString, InStr(ReturnedString, "miljard vijf ", CompareMethod.Binary) + 12, 500)
                Loop

                Do While InStr(ReturnedString, "miljard zes ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "miljard zes ", CompareMethod.Binary) - 1) & "miljard en zes" & Mid(ReturnedString, InStr(ReturnedString, "miljard zes ", CompareMethod.Binary) + 11, 500)
                Loop

                Do While InStr(ReturnedString, "miljard zeven ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "miljard zeven ", CompareMethod.Binary) - 1) & "miljard en zeven" & Mid(ReturnedString, InStr(ReturnedString, "miljard zeven ", CompareMethod.Binary) + 13, 500)
                Loop

                Do While InStr(ReturnedString, "miljard acht ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "miljard acht ", CompareMethod.Binary) - 1) & "miljard en acht" & Mid(ReturnedString, InStr(ReturnedString, "miljard acht ", CompareMethod.Binary) + 12, 500)
                Loop

                Do While InStr(ReturnedString, "miljard negen ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "miljard negen ", CompareMethod.Binary) - 1) & "miljard en negen" & Mid(ReturnedString, InStr(ReturnedString, "miljard negen ", CompareMethod.Binary) + 13, 500)
                Loop

                Do While InStr(ReturnedString, "miljard tien ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "miljard tien ", CompareMethod.Binary) - 1) & "miljard en tien" & Mid(ReturnedString, InStr(ReturnedString, "miljard tien ", CompareMethod.Binary) + 12, 500)
                Loop

                Do While InStr(ReturnedString, "miljard elf ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "miljard elf ", CompareMethod.Binary) - 1) & "miljard en elf" & Mid(ReturnedString, InStr(ReturnedString, "miljard elf ", CompareMethod.Binary) + 11, 500)
                Loop

                Do While InStr(ReturnedString, "miljard twaalf ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "miljard twaalf ", CompareMethod.Binary) - 1) & "miljard en twaalf" & Mid(ReturnedString, InStr(ReturnedString, "miljard twaalf ", CompareMethod.Binary) + 14, 500)
                Loop

                ReturnedString = RemoveTwoSpaces(ReturnedString)

                ' and finally for trillions
                Do While InStr(ReturnedString, "biljoen een ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "biljoen een ", CompareMethod.Binary) - 1) & "biljoen en een" & Mid(ReturnedString, InStr(ReturnedString, "biljoen een ", CompareMethod.Binary) + 11, 500)
                Loop

                Do While InStr(ReturnedString, "biljoen twee ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "biljoen twee ", CompareMethod.Binary) - 1) & "biljoen en twee" & Mid(ReturnedString, InStr(ReturnedString, "biljoen twee ", CompareMethod.Binary) + 12, 500)
                Loop

                Do While InStr(ReturnedString, "biljoen drie ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "biljoen drie ", CompareMethod.Binary) - 1) & "biljoen en drie" & Mid(ReturnedString, InStr(ReturnedString, "biljoen drie ", CompareMethod.Binary) + 12, 500)
                Loop

                Do While InStr(ReturnedString, "biljoen vier ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "biljoen vier ", CompareMethod.Binary) - 1) & "biljoen en vier" & Mid(ReturnedString, InStr(ReturnedString, "biljoen vier ", CompareMethod.Binary) + 12, 500)
                Loop

                Do While InStr(ReturnedString, "biljoen vijf ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "biljoen vijf ", CompareMethod.Binary) - 1) & "biljoen en vijf" & Mid(ReturnedString, InStr(ReturnedString, "biljoen vijf ", CompareMethod.Binary) + 12, 500)
                Loop

                Do While InStr(ReturnedString, "biljoen zes ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "biljoen zes ", CompareMethod.Binary) - 1) & "biljoen en zes" & Mid(ReturnedString, InStr(ReturnedString, "biljoen zes ", CompareMethod.Binary) + 11, 500)
                Loop

                Do While InStr(ReturnedString, "biljoen zeven ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "biljoen zeven ", CompareMethod.Binary) - 1) & "biljoen en zeven" & Mid(ReturnedString, InStr(ReturnedString, "biljoen zeven ", CompareMethod.Binary) + 13, 500)
                Loop

                Do While InStr(ReturnedString, "biljoen acht ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "biljoen acht ", CompareMethod.Binary) - 1) & "biljoen en acht" & Mid(ReturnedString, InStr(ReturnedString, "biljoen acht ", CompareMethod.Binary) + 12, 500)
                Loop

                Do While InStr(ReturnedString, "biljoen negen ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "biljoen negen ", CompareMethod.Binary) - 1) & "biljoen en negen" & Mid(ReturnedString, InStr(ReturnedString, "biljoen negen ", CompareMethod.Binary) + 13, 500)
                Loop

                Do While InStr(ReturnedString, "biljoen tien ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "biljoen tien ", CompareMethod.Binary) - 1) & "biljoen en tien" & Mid(ReturnedString, InStr(ReturnedString, "biljoen tien ", CompareMethod.Binary) + 12, 500)
                Loop

                Do While InStr(ReturnedString, "biljoen elf ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "biljoen elf ", CompareMethod.Binary) - 1) & "biljoen en elf" & Mid(ReturnedString, InStr(ReturnedString, "biljoen elf ", CompareMethod.Binary) + 11, 500)
                Loop

                Do While InStr(ReturnedString, "biljoen twaalf ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "biljoen twaalf ", CompareMethod.Binary) - 1) & "biljoen en twaalf" & Mid(ReturnedString, InStr(ReturnedString, "biljoen twaalf ", CompareMethod.Binary) + 14, 500)
                Loop

                ' Final space cleanup of the number part before the zero and one checks.
                ReturnedString = RemoveTwoSpaces(ReturnedString)

                Do While InStr(ReturnedString, "  ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "  ", CompareMethod.Binary)) & Mid(ReturnedString, InStr(ReturnedString, "  ", CompareMethod.Binary) + 2, 500)
                Loop

                ReturnedString = Trim(ReturnedString)

                ' then checking for a zero or a single one amount
                If InStr(Trim(ReturnedString), Trim(PluralCurrency), CompareMethod.Binary) = 1 Then ReturnedString = "nul " & Trim(SingularCurrency)
                ' The preceding test turns an amount below one unit into "nul <singular>". This
                ' one turns exactly one into "een <singular>". Both replace the whole string
                ' before the cents are added, so nothing is lost.
                If InStr(Trim(ReturnedString), "een " & Trim(PluralCurrency), CompareMethod.Binary) = 1 Then ReturnedString = "een " & Trim(SingularCurrency)

                ' Single "een" followed by a big unit (miljoen/miljard/biljoen)

                If InStr(ReturnedString, "een miljoen", CompareMethod.Binary) > 0 Then Mid(ReturnedString, InStr(ReturnedString, "een miljoen", CompareMethod.Binary), 12) = "een miljoen "
                ' Writing "een miljard " over 12 characters keeps the words and sets the character
                ' after them to a space. The lines before and after do the same for "miljoen" and
                ' "biljoen".
                If InStr(ReturnedString, "een miljard", CompareMethod.Binary) > 0 Then Mid(ReturnedString, InStr(ReturnedString, "een miljard", CompareMethod.Binary), 12) = "een miljard "
                If InStr(ReturnedString, "een biljoen", CompareMethod.Binary) > 0 Then Mid(ReturnedString, InStr(ReturnedString, "een biljoen", CompareMethod.Binary), 13) = "een biljoen "

                ' Treatment of adding coma and cent if any at the end of the string in generic form.
                If FourthPosAfterDecimal <> "" Then ' treatment of coma and cent
                    ' step VI: Manage number after comma and calculate cents value if any
                    NumToTreat = FourthPosAfterDecimal
                    ' Cents step. The singular cent name is used only when the cents word is
                    ' "een". The joiner is " en ", or " komma " in placeholder mode. Example: 2.01
                    ' gives "twee euro en een cent".
                    If BasicWord(MyVal(" " & NumToTreat, DecimalPoint)) <> "een" Then
                        ReturnedString = ReturnedString + IIf(NewGenderChange = False, " en ", " komma ") + BasicWord(MyVal(" " & NumToTreat, DecimalPoint)) + " " & Trim(PluralCent)
                    Else
                        ReturnedString = ReturnedString + IIf(NewGenderChange = False, " en ", " komma ") + BasicWord(MyVal(" " & NumToTreat, DecimalPoint)) + " " & Trim(SingularCent)
                    End If
                End If

                ' Collapses spaces before the sign word and capitalisation.
                Do While InStr(ReturnedString, "  ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "  ", CompareMethod.Binary)) & Mid(ReturnedString, InStr(ReturnedString, "  ", CompareMethod.Binary) + 2, 500)
                Loop

                ReturnedString = Trim(ReturnedString)
                ' Manage sign here
                If NumSeparators = 1 Then ReturnedString = "min " & ReturnedString

                ' Put the first letter in uppercase
                ReturnedString = CheckNumTooLong(ReturnedString)


                ' Fill out the return string with the final string
                If NewGenderChange = True Then
                    ' Dutch point word used to find the decimals in placeholder mode.
                    DotWord = " komma "
                    NumToFormat = ManageStandardString(ReturnedString, DotWord, BasicWord)
                Else
                    NumToFormat = ReturnedString & "."
                End If

            ' English branch, also used for every unlisted language code. Words stay
            ' space-separated. Scale words go in as plurals and are made singular only after a
            ' "one".
            Case Else

                NumberToTreat = Number

                BasicWord(0) = "zero"
                BasicWord(1) = "one"
                BasicWord(2) = "two"
                BasicWord(3) = "three"
                BasicWord(4) = "four"
                BasicWord(5) = "five"
                BasicWord(6) = "six"
                BasicWord(7) = "seven"
                BasicWord(8) = "eight"
                BasicWord(9) = "nine"
                BasicWord(10) = "ten"
                BasicWord(11) = "eleven"
                BasicWord(12) = "twelve"
                BasicWord(13) = "thirteen"
                BasicWord(14) = "fourteen"
                BasicWord(15) = "fifteen"
                BasicWord(16) = "sixteen"
                BasicWord(17) = "seventeen"
                BasicWord(18) = "eighteen"
                BasicWord(19) = "nineteen"
                BasicWord(20) = "twenty"
                BasicWord(21) = "twenty-one"
                BasicWord(22) = "twenty-two"
                BasicWord(23) = "twenty-three"
                BasicWord(24) = "twenty-four"
                BasicWord(25) = "twenty-five"
                BasicWord(26) = "twenty-six"
                BasicWord(27) = "twenty-seven"
                BasicWord(28) = "twenty-eight"
                BasicWord(29) = "twenty-nine"
                BasicWord(30) = "thirty"
                BasicWord(31) = "thirty-one"
                BasicWord(32) = "thirty-two"
                BasicWord(33) = "thirty-three"
                BasicWord(34) = "thirty-four"
                BasicWord(35) = "thirty-five"
                BasicWord(36) = "thirty-six"
                BasicWord(37) = "thirty-seven"
                BasicWord(38) = "thirty-eight"
                BasicWord(39) = "thirty-nine"
                BasicWord(40) = "forty"
                BasicWord(41) = "forty-one"
                BasicWord(42) = "forty-two"
                BasicWord(43) = "forty-three"
                BasicWord(44) = "forty-four"
                BasicWord(45) = "forty-five"
                BasicWord(46) = "forty-six"
                BasicWord(47) = "forty-seven"
                BasicWord(48) = "forty-eight"
                BasicWord(49) = "forty-nine"
                BasicWord(50) = "fifty"
                BasicWord(51) = "fifty-one"
                BasicWord(52) = "fifty-two"
                BasicWord(53) = "fifty-three"
                BasicWord(54) = "fifty-four"
                BasicWord(55) = "fifty-five"
                BasicWord(56) = "fifty-six"
                BasicWord(57) = "fifty-seven"
                BasicWord(58) = "fifty-eight"
                BasicWord(59) = "fifty-nine"
                BasicWord(60) = "sixty"
                BasicWord(61) = "sixty-one"
                BasicWord(62) = "sixty-two"
                BasicWord(63) = "sixty-three"
                BasicWord(64) = "sixty-four"
                BasicWord(65) = "sixty-five"
                BasicWord(66) = "sixty-six"
                BasicWord(67) = "sixty-seven"
                BasicWord(68) = "sixty-eight"
                BasicWord(69) = "sixty-nine"
                BasicWord(70) = "seventy"
                BasicWord(71) = "seventy-one"
                BasicWord(72) = "seventy-two"
                BasicWord(73) = "seventy-three"
                BasicWord(74) = "seventy-four"
                BasicWord(75) = "seventy-five"
                BasicWord(76) = "seventy-six"
                BasicWord(77) = "seventy-seven"
                BasicWord(78) = "seventy-eight"
                BasicWord(79) = "seventy-nine"
                BasicWord(80) = "eighty"
                BasicWord(81) = "eighty-one"
                BasicWord(82) = "eighty-two"
                BasicWord(83) = "eighty-three"
                BasicWord(84) = "eighty-four"
                BasicWord(85) = "eighty-five"
                BasicWord(86) = "eighty-six"
                BasicWord(87) = "eighty-seven"
                BasicWord(88) = "eighty-eight"
                BasicWord(89) = "eighty-nine"
                BasicWord(90) = "ninety"
                BasicWord(91) = "ninety-one"
                BasicWord(92) = "ninety-two"
                BasicWord(93) = "ninety-three"
                BasicWord(94) = "ninety-four"
                BasicWord(95) = "ninety-five"
                BasicWord(96) = "ninety-six"
                BasicWord(97) = "ninety-seven"
                BasicWord(98) = "ninety-eight"
                BasicWord(99) = "ninety-nine"

                ' Convert number to text here
                ' Step one, taking care of either negative or positive number, we take only positives numbers
                If NumberToTreat < 0 Then
                    ' Same sign handling as the other branches; "minus " is prefixed at the end.
                    NumSeparators = 1
                    NumberToTreat = Math.Abs(NumberToTreat)
                Else
                    NumSeparators = 0
                End If

                ' Step two, put in good format (two digits after the decimal point, with thousand separators)
                FormattedNumber = Trim(Format(NumberToTreat, "#,##0.00"))

                ' First loop: taking off left separator
                Do While Left(FormattedNumber, 1) = CurrentLetter
                    FormattedNumber = Mid(FormattedNumber, 2, Len(FormattedNumber) - 1)
                Loop

                ' Formatting and group split match the French branch. Example: 42.07 gives units
                ' "042" and cents "07".
                NumToCheck = FormattedNumber

                ' First count number of 3 step order of digit until separator
                IncByThree = 0
                SearchStart = 1
                Do While InStr(SearchStart, NumToCheck, CurrentLetter, CompareMethod.Binary) > 0
                    IncByThree = IncByThree + 1
                    SearchStart = InStr(SearchStart, NumToCheck, CurrentLetter, CompareMethod.Binary) + 1
                Loop

                ' Init each step data
                NumAfterDecimal = ""
                NumTreated = ""
                FirstPosAfterDecimal = ""
                SecondPosAfterDecimal = ""
                ThirdPosAfterDecimal = ""
                FourthPosAfterDecimal = ""

                ' then, the loop to separate each single step
                Select Case IncByThree

                    Case 0 '  x.xx
                        CharCounter = InStr(NumToCheck, DecimalPoint, CompareMethod.Binary)
                        NumAfterDecimal = Left(NumToCheck, CharCounter - 1)
                        NumAfterDecimal = StrDup(3 - Len(NumAfterDecimal), "0") & NumAfterDecimal

                    Case 1  ' x,xxx.xx
                        Pointer = InStr(NumToCheck, CurrentLetter, CompareMethod.Binary)
                        NumTreated = Left(NumToCheck, Pointer - 1)
                        NumTreated = StrDup(3 - Len(NumTreated), "0") & NumTreated
                        NumAfterDecimal = Mid(NumToCheck, Pointer + 1, 3)

                    Case 2  ' x,xxx,xxx.xx
                        Pointer = InStr(NumToCheck, CurrentLetter, CompareMethod.Binary)
                        FirstPosAfterDecimal = Left(NumToCheck, Pointer - 1)
                        FirstPosAfterDecimal = StrDup(3 - Len(FirstPosAfterDecimal), "0") & FirstPosAfterDecimal
                        NumTreated = Mid(NumToCheck, Pointer + 1, 3)
                        NumAfterDecimal = Mid(NumToCheck, Pointer + 5, 3)

                    Case 3  ' x,xxx,xxx,xxx.xx
                        Pointer = InStr(NumToCheck, CurrentLetter, CompareMethod.Binary)
                        SecondPosAfterDecimal = Left(NumToCheck, Pointer - 1)
                        SecondPosAfterDecimal = StrDup(3 - Len(SecondPosAfterDecimal), "0") & SecondPosAfterDecimal
                        FirstPosAfterDecimal = Mid(NumToCheck, Pointer + 1, 3)
                        NumTreated = Mid(NumToCheck, Pointer + 5, 3)
                        NumAfterDecimal = Mid(NumToCheck, Pointer + 9, 3)

                    Case 4 ' x,xxx,xxx,xxx,xxx.xx
                        Pointer = InStr(NumToCheck, CurrentLetter, CompareMethod.Binary)
                        ThirdPosAfterDecimal = Left(NumToCheck, Pointer - 1)
                        ThirdPosAfterDecimal = StrDup(3 - Len(ThirdPosAfterDecimal), "0") & ThirdPosAfterDecimal
                        SecondPosAfterDecimal = Mid(NumToCheck, Pointer + 1, 3)
                        FirstPosAfterDecimal = Mid(NumToCheck, Pointer + 5, 3)
                        NumTreated = Mid(NumToCheck, Pointer + 9, 3)
                        NumAfterDecimal = Mid(NumToCheck, Pointer + 13, 3)

                End Select

                ' Then, dealing with the number out of the three digit order
                FourthPosAfterDecimal = Right(NumToCheck, 2)
                If FourthPosAfterDecimal = "00" Then FourthPosAfterDecimal = ""

                ' Init the returned string
                ReturnedString = ""

                ' step I : dealing with the trillions

                If ThirdPosAfterDecimal <> "" Then
                    ' checking on left
                    NumToTreat = ThirdPosAfterDecimal
                    ' Hundreds are the digit word plus " hundred". A zero hundreds digit gives
                    ' "zero hundred", cut to a bare "hundred" that the test two lines below
                    ' removes. Example: "042" leads to " forty-two ".
                    TreatedWord = BasicWord(MyVal(" " & Left(NumToTreat, 1), DecimalPoint)) & " hundred"
                    If Left(TreatedWord, 12) = "zero hundred" Then TreatedWord = Mid(TreatedWord, 6, 100)
                    ' Second part
                    TreatedWord = TreatedWord & " " & BasicWord(MyVal(" " & Mid(NumToTreat, 2, 2), DecimalPoint)) & " "
                    ' A trailing "zero " from "00" becomes a space, so "300" gives "three hundred
                    ' " and exact hundreds carry no "zero".
                    If Right(TreatedWord, 5) = "zero " Then TreatedWord = Left(TreatedWord, Len(TreatedWord) - 5) & " "
                    If Left(TreatedWord, 7) = "hundred" Then TreatedWord = Mid(TreatedWord, 8, Len(TreatedWord))
                    ' The scale word is added only for a non-empty group, so a "000" group adds
                    ' only spaces.
                    If Trim(TreatedWord) <> "" Then
                        TreatedWord = TreatedWord & "trillions "
                    End If
                    ReturnedString = ReturnedString & TreatedWord
                End If

                ' step II : dealing with the billions
                If SecondPosAfterDecimal <> "" Then
                    ' checking on left
                    NumToTreat = SecondPosAfterDecimal
                    ' Billions group with the same rules, suffixed with "billions ".
                    TreatedWord = BasicWord(MyVal(" " & Left(NumToTreat, 1), DecimalPoint)) & " hundred"
                    If Left(TreatedWord, 12) = "zero hundred" Then TreatedWord = Mid(TreatedWord, 6, 100)
                    ' Second part
                    TreatedWord = TreatedWord & " " & BasicWord(MyVal(" " & Mid(NumToTreat, 2, 2), DecimalPoint)) & " "
                    If Right(TreatedWord, 5) = "zero " Then TreatedWord = Left(TreatedWord, Len(TreatedWord) - 5) & " "
                    If Left(TreatedWord, 7) = "hundred" Then TreatedWord = Mid(TreatedWord, 8, Len(TreatedWord))
                    If Trim(TreatedWord) <> "" Then
                        TreatedWord = TreatedWord & "billions "
                    End If

                    ReturnedString = ReturnedString & TreatedWord
                End If

                ' step III : dealing with the millions
                If FirstPosAfterDecimal <> "" Then
                    ' checking on left
                    NumToTreat = FirstPosAfterDecimal
                    ' Millions group, suffixed with "millions ".
                    TreatedWord = BasicWord(MyVal(" " & Left(NumToTreat, 1), DecimalPoint)) & " hundred"
                    If Left(TreatedWord, 12) = "zero hundred" Then TreatedWord = Mid(TreatedWord, 6, 100)
                    ' Second part
                    TreatedWord = TreatedWord & " " & BasicWord(MyVal(" " & Mid(NumToTreat, 2, 2), DecimalPoint)) & " "
                    If Right(TreatedWord, 5) = "zero " Then TreatedWord = Left(TreatedWord, Len(TreatedWord) - 5) & " "
                    If Left(TreatedWord, 7) = "hundred" Then TreatedWord = Mid(TreatedWord, 8, Len(TreatedWord))
                    If Trim(TreatedWord) <> "" Then
                        TreatedWord = TreatedWord & "millions "
                    End If

                    ReturnedString = ReturnedString & TreatedWord
                End If

                'step IV : dealing with the thousands
                If NumTreated <> "" Then
                    ' checking on left
                    NumToTreat = NumTreated
                    ' Thousands group, suffixed with "thousand ", which has no plural form here.
                    TreatedWord = BasicWord(MyVal(" " & Left(NumToTreat, 1), DecimalPoint)) & " hundred"
                    If Left(TreatedWord, 12) = "zero hundred" Then TreatedWord = Mid(TreatedWord, 6, 100)
                    ' Second part
                    TreatedWord = TreatedWord & " " & BasicWord(MyVal(" " & Mid(NumToTreat, 2, 2), DecimalPoint)) & " "
                    If Right(TreatedWord, 5) = "zero " Then TreatedWord = Left(TreatedWord, Len(TreatedWord) - 5) & " "
                    If Left(TreatedWord, 7) = "hundred" Then TreatedWord = Mid(TreatedWord, 8, Len(TreatedWord))
                    If Trim(TreatedWord) <> "" Then
                        TreatedWord = TreatedWord & "thousand "
                    End If

                    ReturnedString = ReturnedString & TreatedWord
                End If

                ' Then we proceed to the last step with the last three digit number
                ' So we don't need to put "thousand" word after this number.
                If NumAfterDecimal <> "" Then
                    ' checking on left
                    NumToTreat = NumAfterDecimal

                    TreatedWord = BasicWord(MyVal(" " & Left(NumToTreat, 1), DecimalPoint)) & " hundred"
                    If Left(TreatedWord, 12) = "zero hundred" Then TreatedWord = Mid(TreatedWord, 6, 100)
                    ' Second part
                    TreatedWord = TreatedWord & " " & BasicWord(MyVal(" " & Mid(NumToTreat, 2, 2), DecimalPoint)) & " "
                    If Right(TreatedWord, 5) = "zero " Then TreatedWord = Left(TreatedWord, Len(TreatedWord) - 5) & " "
                    ' In the units group, a bare "hundred" is cut and a space added, so "005"
                    ' gives " five  " and the currency follows.
                    If Left(TreatedWord, 7) = "hundred" Then TreatedWord = Mid(TreatedWord, 8, Len(TreatedWord)) & " "

                    ' The currency is appended even for "000", so an amount below one unit starts
                    ' with the currency name.
                    ReturnedString = ReturnedString & TreatedWord & Trim(PluralCurrency) & " "
                End If

                ' Collapses spaces, then trims, so the start-of-string tests below see the first
                ' word directly.
                Do While InStr(ReturnedString, "  ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "  ", CompareMethod.Binary)) & Mid(ReturnedString, InStr(ReturnedString, "  ", CompareMethod.Binary) + 2, 500)
                Loop
                ReturnedString = Trim(ReturnedString)

                ' In English, gender is not treated here

                ' Zero amount, and singular currency for a single one
                If InStr(Trim(ReturnedString), Trim(PluralCurrency), CompareMethod.Binary) = 1 Then ReturnedString = "zero " & Trim(SingularCurrency)
                ' The preceding test turns an amount below one unit into "zero <singular>". This
                ' one turns exactly one into "one <singular>". Cents are not appended yet, so
                ' replacing the whole string loses nothing.
                If InStr(Trim(ReturnedString), "one " & Trim(PluralCurrency), CompareMethod.Binary) = 1 Then ReturnedString = "one " & Trim(SingularCurrency)

                ' Singular unit for one million, one billion and one trillion

                If InStr(ReturnedString, "one millions", CompareMethod.Binary) > 0 Then Mid(ReturnedString, InStr(ReturnedString, "one millions", CompareMethod.Binary), 12) = "one million "
                ' "one billions" is overwritten with "one billion " of the same length; only the
                ' first match changes. The lines before and after do the same for millions and
                ' trillions. Because the match is on a substring, "twenty-one millions" also
                ' becomes "twenty-one million".
                If InStr(ReturnedString, "one billions", CompareMethod.Binary) > 0 Then Mid(ReturnedString, InStr(ReturnedString, "one billions", CompareMethod.Binary), 12) = "one billion "
                If InStr(ReturnedString, "one trillions", CompareMethod.Binary) > 0 Then Mid(ReturnedString, InStr(ReturnedString, "one trillions", CompareMethod.Binary), 13) = "one trillion "

                ' Treatment of adding coma and cent if any at the end of the string in generic form.
                If FourthPosAfterDecimal <> "" Then ' treatment of coma and cent
                    ' step VI: Manage number after comma and calculate cents value if any
                    NumToTreat = FourthPosAfterDecimal
                    ' The singular cent name is used only when the cents word is "one". The joiner
                    ' is " and ", or " point " in placeholder mode. Example: 2.01 gives "two
                    ' dollars and one cent".
                    If BasicWord(MyVal(" " & NumToTreat, DecimalPoint)) <> "one" Then
                        ReturnedString = ReturnedString + IIf(NewGenderChange = False, " and ", " point ") + BasicWord(MyVal(" " & NumToTreat, DecimalPoint)) + " " & Trim(PluralCent)
                    Else
                        ReturnedString = ReturnedString + IIf(NewGenderChange = False, " and ", " point ") + BasicWord(MyVal(" " & NumToTreat, DecimalPoint)) + " " & Trim(SingularCent)
                    End If
                End If

                ' Final collapse and trim before the sign word and capitalisation.
                Do While InStr(ReturnedString, "  ", CompareMethod.Binary) > 0
                    ReturnedString = Left(ReturnedString, InStr(ReturnedString, "  ", CompareMethod.Binary)) & Mid(ReturnedString, InStr(ReturnedString, "  ", CompareMethod.Binary) + 2, 500)
                Loop
                ReturnedString = Trim(ReturnedString)

                ' Manage sign here
                If NumSeparators = 1 Then ReturnedString = "minus " & ReturnedString

                ' Put the first letter in uppercase
                ReturnedString = CheckNumTooLong(ReturnedString)

                ' Fill out the return string with the final string
                If NewGenderChange = True Then
                    ' English point word used to find the decimals in placeholder mode.
                    DotWord = " point "
                    NumToFormat = ManageStandardString(ReturnedString, DotWord, BasicWord)
                Else
                    NumToFormat = ReturnedString & "."
                End If

        End Select

        Return NumToFormat

    End Function

    '*****   Remove the placeholder words  ****************************************

    Private Function ManageStandardString(ByVal FinalString As String, ByVal DotWord As String, BasicWord As String()) As String


        ' Remove the "REMOVE" word with spaces
        Do While InStr(FinalString, "<REMOVE>", CompareMethod.Binary) > 0
            ' Deletes each "<REMOVE>" token together with the character after it (nine characters
            ' from its start), then trims the whole string. Example: "Twelve <REMOVE> point fifty
            ' <REMOVE>" becomes "Twelve point fifty <REMOVE>" and then "Twelve point fifty". At
            ' most 255 characters after each token are kept.
            FinalString = Trim(Left(FinalString, InStr(FinalString, "<REMOVE>", CompareMethod.Binary) - 1) & Mid(FinalString, InStr(FinalString, "<REMOVE>", CompareMethod.Binary) + 9, 255))
        Loop

        ' Then replace a round ten after the dot word by its single digit
        If InStr(FinalString, DotWord, CompareMethod.Binary) > 0 Then
            Dim TestString As String
            ' Takes the text after the point word. In placeholder mode the cents were spelled as
            ' one two-digit number, so a round ten is read back below as a single decimal digit.
            TestString = Trim(Mid(FinalString, InStr(FinalString, DotWord, CompareMethod.Binary) + Len(DotWord), 255))
            ' The cases compare with the caller's table, so the words are those of the calling
            ' language, including French entry 80 after it became "quatre-vingts". Only an exact
            ' match of the whole decimal text triggers a replacement.
            Select Case TestString
                Case BasicWord(10)
                    ' Keeps everything up to the end of the point word and replaces the decimals
                    ' with the digit word. Example: "twelve point fifty" from 12.50 becomes
                    ' "twelve point five". "five" from 12.05 matches no case and is left as it is.
                    FinalString = Left(FinalString, InStr(FinalString, DotWord, CompareMethod.Binary) + Len(DotWord) - 1) & BasicWord(1)
                Case BasicWord(20)
                    FinalString = Left(FinalString, InStr(FinalString, DotWord, CompareMethod.Binary) + Len(DotWord) - 1) & BasicWord(2)
                Case BasicWord(30)
                    FinalString = Left(FinalString, InStr(FinalString, DotWord, CompareMethod.Binary) + Len(DotWord) - 1) & BasicWord(3)
                Case BasicWord(40)
                    FinalString = Left(FinalString, InStr(FinalString, DotWord, CompareMethod.Binary) + Len(DotWord) - 1) & BasicWord(4)
                Case BasicWord(50)
                    FinalString = Left(FinalString, InStr(FinalString, DotWord, CompareMethod.Binary) + Len(DotWord) - 1) & BasicWord(5)
                Case BasicWord(60)
                    FinalString = Left(FinalString, InStr(FinalString, DotWord, CompareMethod.Binary) + Len(DotWord) - 1) & BasicWord(6)
                Case BasicWord(70)
                    FinalString = Left(FinalString, InStr(FinalString, DotWord, CompareMethod.Binary) + Len(DotWord) - 1) & BasicWord(7)
                Case BasicWord(80)
                    FinalString = Left(FinalString, InStr(FinalString, DotWord, CompareMethod.Binary) + Len(DotWord) - 1) & BasicWord(8)
                Case BasicWord(90)
                    FinalString = Left(FinalString, InStr(FinalString, DotWord, CompareMethod.Binary) + Len(DotWord) - 1) & BasicWord(9)
            End Select
        End If

        ' Lowercases the whole result, which also undoes the capital applied before the call.
        Return LCase(FinalString)

    End Function

    ''' <summary>
    ''' Upper-cases the first character of the sentence. If the assignment throws, the whole result
    ''' becomes "Error".
    ''' </summary>
    Private Function CheckNumTooLong(ByVal StringToCheck As String) As String

        Try ' if it is a sentence then put the first letter in uppercase
            Mid(StringToCheck, 1, 1) = UCase(Mid(StringToCheck, 1, 1))
        Catch
            StringToCheck = "Error"
        End Try

        Return StringToCheck

    End Function

    ''' <summary>
    ''' Returns the numeric value of a digit string, used as a word-table index through implicit
    ''' conversion. Every occurrence of the culture's decimal separator is replaced with a period,
    ''' because Val recognises only a period. Val skips spaces and stops at the first character it
    ''' cannot parse. Example: " 05" gives 5, and text with no digits gives 0.
    ''' </summary>
    Private Function MyVal(ByVal PassedText As String, ByVal ComaUsed As String) As Double

        ' When the separator already is a period, the text is passed to Val unchanged.
        If ComaUsed <> "." Then
            Do While InStr(PassedText, ComaUsed, CompareMethod.Binary) <> 0
                Mid(PassedText, InStr(PassedText, ComaUsed, CompareMethod.Binary), 1) = "."
            Loop
        End If

        MyVal = Val(PassedText)

    End Function

    ''' <summary>
    ''' Deletes every space and returns the fused text. Example: "drie honderd vijf " becomes
    ''' "driehonderdvijf".
    ''' </summary>
    Private Function RemoveSpaces(ByVal TheString As String) As String

        Dim IncSpace As Integer = 0
        Dim FinalString As String

        FinalString = TheString
        Do While InStr(FinalString, " ", CompareMethod.Binary) > 0
            ' A space in the last position is removed by cutting the final character. Any other
            ' space is cut out, and up to 255 following characters are kept.
            If Len(FinalString) > InStr(FinalString, " ", CompareMethod.Binary) Then
                FinalString = Left(FinalString, InStr(FinalString, " ", CompareMethod.Binary) - 1) & Mid(FinalString, InStr(FinalString, " ", CompareMethod.Binary) + 1, 255)
            Else
                FinalString = Left(FinalString, Len(FinalString) - 1)
            End If
            IncSpace = IncSpace + 1
            ' Stops after 500 deletions, which bounds the loop on very long input.
            If IncSpace > 500 Then Exit Do
        Loop

        RemoveSpaces = FinalString

    End Function

    ''' <summary>
    ''' Shrinks each run of spaces to a single space by deleting one space of the first remaining
    ''' pair per pass. Example: "a   b" becomes "a  b" and then "a b".
    ''' </summary>
    Private Function RemoveTwoSpaces(ByVal PassedString As String) As String

        Dim FinalString As String
        Dim IncNumber As Integer = 0

        FinalString = PassedString
        Do While InStr(FinalString, "  ", CompareMethod.Binary) > 0
            ' A pair at the very end loses its last character. Otherwise the first space of the
            ' pair is cut, and up to 255 following characters are kept.
            If Len(FinalString) > InStr(FinalString, "  ", CompareMethod.Binary) Then
                FinalString = Left(FinalString, InStr(FinalString, "  ", CompareMethod.Binary) - 1) & Mid(FinalString, InStr(FinalString, "  ", CompareMethod.Binary) + 1, 255)
            Else
                FinalString = Left(FinalString, Len(FinalString) - 1)
            End If
            IncNumber = IncNumber + 1
            ' Stops after 500 deletions, which bounds the loop the same way as RemoveSpaces.
            If IncNumber > 500 Then Exit Do
        Loop

        RemoveTwoSpaces = FinalString

    End Function

End Class
End Namespace
