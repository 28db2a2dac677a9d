' Checks a value against the storage rules of a named field and returns a version of it that fits.
' One shared function on the partial Common class picks a rule set by the exact field name. It
' converts the value to text or a number, then truncates over-long text and resets or rejects
' out-of-range numbers. It reports the outcome through two by-reference outputs: a readable
' message, and a MessageInfo carrying a MessageIndex code plus the limits in param1 and param2.
' Callers use the returned value and then inspect those outputs; unlisted field names pass the
' value through untouched.
Imports System.IO
Imports System.Data.OleDb
Imports Dispatcher
Imports Stimulsoft.Report
Imports System.Drawing.Printing
Imports Qdv
Imports Qdv.ProgressHandler.Common
Imports Qdv.UDF.Tools
Imports System.Transactions
Imports Qdv.Enumerators
Imports Qdv.Common
Imports Qdv.Common.FileAndFolderTools
Imports GemBox.Spreadsheet

Namespace QDAPI

    Partial Public Class Common

        ''' <summary>
        ''' Returns the adjusted value, or a fallback when conversion fails: "" for text fields, 0
        ''' for most numeric ones and 1 for the coefficient fields. MessageReturned is written only
        ''' when a problem is found, so on success it keeps whatever the caller passed in; callers
        ''' wanting a clean result should clear it first.
        ''' </summary>
        Public Shared Function FitInField(ValuePassed As Object, ByVal FieldNameToBeTested As String, Optional ByRef MessageReturned As String = "", Optional ByRef MessageInfo As MessageInfo = Nothing) As Object
            Dim A As Object
            Dim MyString As String = ""
            Dim MyNumber As Double = 0
            ' Byte holds the small range-checked integers. Assigning a Double rounds it to a whole
            ' number and throws OverflowException below 0 or above 255, which the Try blocks below
            ' report as not a valid number.
            Dim MyPositive As Byte = 0

            ' Because the parameter is ByRef, this new instance is handed back to the caller, so
            ' codes set below are visible even when no MessageInfo was supplied.
            If MessageInfo Is Nothing Then MessageInfo = New MessageInfo

            Select Case FieldNameToBeTested
                ' Short text fields are capped at 25 characters, and longer input is cut with Left
                ' rather than rejected. For example, a 30-character label keeps its first 25 and
                ' sets StringToLongTruncated with param1 = 25.
                Case "boqlabel", "boqunit", "Unit", "TimeUnit", "LastUserInformation"
                    Try
                        ' CType of Nothing to String gives Nothing and Len(Nothing) is 0, so a
                        ' null value comes back as Nothing with no message.
                        MyString = CType(ValuePassed, String)
                    Catch ex As Exception
                        MessageReturned = FieldNameToBeTested & My.Resources.IsNotAValidString
                        MessageInfo.MessageIdx = MessageIndex.NotAValidString
                        Return ""
                    End Try
                    If Len(MyString) > 25 Then
                        MessageReturned = FieldNameToBeTested & " should not exceed 25 characters!"
                        MessageInfo.MessageIdx = MessageIndex.StringToLongTruncated
                        MessageInfo.param1 = 25
                        MyString = Left(MyString, 25)
                    End If
                    A = MyString
                Case "RebateCode", "fieldbehavior"
                    Try
                        ' Codes are upper-cased and trimmed before the length check, so " ab " is
                        ' stored as "AB" and surrounding blanks do not count toward the
                        ' 25-character limit.
                        MyString = Trim(UCase(CType(ValuePassed, String)))
                    Catch ex As Exception
                        MessageReturned = FieldNameToBeTested & My.Resources.IsNotAValidString
                        MessageInfo.MessageIdx = MessageIndex.NotAValidString
                        Return ""
                    End Try
                    If Len(MyString) > 25 Then
                        MessageReturned = FieldNameToBeTested & " should not exceed 25 characters!"
                        MessageInfo.MessageIdx = MessageIndex.StringToLongTruncated
                        MessageInfo.param1 = 25
                        MyString = Left(MyString, 25)
                    End If
                    A = MyString
                Case "boqquantity", "boqforcedprice", "boqforcedcoeff", "boqforcedsellingpriceperunit", "boqforcedsellingtotalprice", "boqcocvalue", "boqalternateqty", "Quantity", "CostPerUnit", "CostPerUnitMT", "TimePerUnit", "ForcedSellingPricePerUnit", "ForcedSellingPricePerUnitMT", "ForcedSellingPricePerUnitWF",
                     "freeusernumField",
                     "kcurrencyversusdefault",
                     "workforcerate", "unitperhour", "sellingcoefficient", "optionnumber", "numericvalues",
                     "variablevalue"
                    Try
                        ' These numeric fields only need to convert; no range is enforced, so any
                        ' value CType accepts as a Double is returned unchanged, including a
                        ' numeric string.
                        MyNumber = CType(ValuePassed, Double)
                    Catch ex As Exception
                        MessageReturned = FieldNameToBeTested & My.Resources.IsNotAValidValue
                        MessageInfo.MessageIdx = MessageIndex.NotAValidNumber
                        Return 0
                    End Try
                    A = MyNumber
                Case "boqthetaskowner", "boqcoctext", "reference", "databasesource", "displayedfieldname"
                    Try
                        MyString = CType(ValuePassed, String)
                    Catch ex As Exception
                        MessageReturned = FieldNameToBeTested & My.Resources.IsNotAValidString
                        MessageInfo.MessageIdx = MessageIndex.NotAValidString
                        Return ""
                    End Try
                    ' The length test and the Left cut both use NumberOfDatabasePaths, so the cut
                    ' always matches the test; param1 reports 100 to whoever formats the message.
                    If Len(MyString) > NumberOfDatabasePaths Then
                        MessageReturned = FieldNameToBeTested & My.Resources.ShouldNotExceed100
                        MessageInfo.MessageIdx = MessageIndex.StringToLongTruncated
                        MessageInfo.param1 = 100
                        MyString = Left(MyString, NumberOfDatabasePaths)
                    End If
                    A = MyString
                Case "progressstatementitbelongs"
                    Try
                        ' A value such as 3.6 is rounded to 4 when stored in the Byte, while 300
                        ' or -1 throws during conversion and returns 0 through the catch.
                        MyPositive = CType(ValuePassed, Double)
                    Catch ex As Exception
                        MessageReturned = FieldNameToBeTested & My.Resources.IsNotAValidValue
                        MessageInfo.MessageIdx = MessageIndex.NotAValidNumber
                        Return 0
                    End Try

                    ' Values from 128 to 255 survive the Byte conversion and are rejected here.
                    ' The method returns 0 at once with NotInRange and the bounds 0 and 127.
                    If MyPositive < 0 Or MyPositive > 127 Then
                        MessageReturned = FieldNameToBeTested & My.Resources.ShouldRange0127
                        MessageInfo.MessageIdx = MessageIndex.NotInRange
                        MessageInfo.param1 = 0
                        MessageInfo.param2 = 127
                        Return 0
                    End If
                    A = MyPositive
                Case "Description",
                     "textvalue", "variabletext"

                    Try
                        MyString = CType(ValuePassed, String)
                    Catch ex As Exception
                        MessageReturned = FieldNameToBeTested & My.Resources.IsNotAValidString
                        MessageInfo.MessageIdx = MessageIndex.NotAValidString
                        Return ""
                    End Try
                    ' Free texts such as Description get a 1000-character cap and are truncated
                    ' rather than refused.
                    If Len(MyString) > 1000 Then
                        MessageReturned = FieldNameToBeTested & My.Resources.ShouldNotExceeed1000
                        MessageInfo.MessageIdx = MessageIndex.StringToLongTruncated
                        MessageInfo.param1 = 1000
                        MyString = Left(MyString, 1000)
                    End If
                    A = MyString
                Case "CurrencyMT", "CurrencyOfForcedPrice", "CurrencyOfForcedPriceMT", "CurrencyOfForcedPriceWF", "workforcecurrency", "CurrencyPL"
                    Try
                        MyString = CType(ValuePassed, String)
                    Catch ex As Exception
                        MessageReturned = FieldNameToBeTested & My.Resources.IsNotAValidString
                        MessageInfo.MessageIdx = MessageIndex.NotAValidString
                        Return ""
                    End Try
                    ' Currency codes are cut to NumberFavoriteDatabases characters, with the same
                    ' constant driving both the test and the Left call.
                    If Len(MyString) > NumberFavoriteDatabases Then
                        MessageReturned = FieldNameToBeTested & My.Resources.ShouldNotExceed15Chars
                        MessageInfo.MessageIdx = MessageIndex.StringToLongTruncated
                        MessageInfo.param1 = 10
                        MyString = Left(MyString, NumberFavoriteDatabases)
                    End If
                    A = MyString
                Case "MaterialKindID", "TimeKindID", "PlannerKindID"
                    Try
                        MyString = CType(ValuePassed, String)
                    Catch ex As Exception
                        MessageReturned = FieldNameToBeTested & My.Resources.IsNotAValidString
                        MessageInfo.MessageIdx = MessageIndex.NotAValidString
                        Return ""
                    End Try
                    ' Kind identifiers are limited to 15 characters; unlike the code fields above,
                    ' they keep their original case and spacing.
                    If Len(MyString) > 15 Then
                        MessageReturned = FieldNameToBeTested & My.Resources.ShouldNotExceed15Chars
                        MessageInfo.MessageIdx = MessageIndex.StringToLongTruncated
                        MessageInfo.param1 = 15
                        MyString = Left(MyString, 15)
                    End If
                    A = MyString
                Case "Rebate"
                    Try
                        MyNumber = CType(ValuePassed, Double)
                    Catch ex As Exception
                        MessageReturned = FieldNameToBeTested & My.Resources.IsNotAValidValue
                        MessageInfo.MessageIdx = MessageIndex.NotAValidNumber
                        Return 0
                    End Try
                    ' Out-of-range rebates are reset to 0 and still returned, whereas the Byte
                    ' fields return early. For example, 120 becomes 0 with NotInRange and params 0
                    ' and 100.
                    If MyNumber < 0 Or MyNumber > 100 Then
                        MessageReturned = FieldNameToBeTested & My.Resources.MustRange0100
                        MessageInfo.MessageIdx = MessageIndex.NotInRange
                        MessageInfo.param1 = 0
                        MessageInfo.param2 = 100
                        MyNumber = 0
                    End If
                    A = MyNumber

                Case "CoefficientMT", "CoefficientWF", "QUANTITY_FACTOR"
                    Try
                        MyNumber = CType(ValuePassed, Double)
                    Catch ex As Exception
                        MessageReturned = FieldNameToBeTested & My.Resources.IsNotAValidValue
                        MessageInfo.MessageIdx = MessageIndex.NotAValidNumber
                        ' Coefficient fields fall back to 1 on a failed conversion, leaving a
                        ' multiplier that changes nothing, instead of 0.
                        Return 1
                    End Try
                    ' Zero is treated as unset and turned into 1 before the range test, so 0
                    ' passes as 1. Values such as 0.03 or 6 fail the 0.05 to 5 range and are also
                    ' replaced by 1.
                    If MyNumber = 0 Then MyNumber = 1
                    If MyNumber < 0.05 Or MyNumber > 5 Then
                        MessageReturned = FieldNameToBeTested & My.Resources.MustRange0_055
                        MessageInfo.MessageIdx = MessageIndex.NotInRange
                        MessageInfo.param1 = 0.05
                        MessageInfo.param2 = 5
                        MyNumber = 1
                    End If
                    A = MyNumber
                Case "CoefficientMTPct", "CoefficientWFPct"
                    Try
                        MyNumber = CType(ValuePassed, Double)
                    Catch ex As Exception
                        MessageReturned = FieldNameToBeTested & My.Resources.IsNotAValidValue
                        MessageInfo.MessageIdx = MessageIndex.NotAValidNumber
                        Return 1
                    End Try
                    ' Percentage coefficients use the opposite mapping: 1 becomes 0, and valid
                    ' input is a fraction from -4 to 0.95, shown to users as -400 to 95. For
                    ' example, 0.2 is kept, while 1.5 becomes 0 with NotInRange.
                    If MyNumber = 1 Then MyNumber = 0
                    If MyNumber < -4 Or MyNumber > 0.95 Then
                        MessageReturned = FieldNameToBeTested & " must range from -400 to 95!"
                        MessageInfo.MessageIdx = MessageIndex.NotInRange
                        MessageInfo.param1 = -400
                        MessageInfo.param2 = 95
                        MyNumber = 0
                    End If
                    A = MyNumber
                Case "Manufacturer", "Family", "UserDefinedField", "Supplier", "suppliername"
                    Try
                        MyString = CType(ValuePassed, String)
                    Catch ex As Exception
                        MessageReturned = FieldNameToBeTested & My.Resources.IsNotAValidString
                        MessageInfo.MessageIdx = MessageIndex.NotAValidString
                        Return ""
                    End Try
                    ' Names of manufacturers, families, suppliers and the user-defined field are
                    ' capped at 50 characters and truncated if longer.
                    If Len(MyString) > 50 Then
                        MessageReturned = FieldNameToBeTested & My.Resources.ShouldNotExceed50
                        MessageInfo.MessageIdx = MessageIndex.StringToLongTruncated
                        MessageInfo.param1 = 50
                        MyString = Left(MyString, 50)
                    End If
                    A = MyString
                Case "DatabasePath"
                    Try
                        MyPositive = CType(ValuePassed, Double)
                    Catch ex As Exception
                        MessageReturned = FieldNameToBeTested & My.Resources.IsNotAValidValue
                        MessageInfo.MessageIdx = MessageIndex.NotAValidNumber
                        Return 0
                    End Try
                    ' The upper bound is NumberOfDatabasePaths; a value above it returns 0
                    ' immediately, as does one that fails the Byte conversion.
                    If MyPositive < 0 Or MyPositive > NumberOfDatabasePaths Then
                        MessageReturned = FieldNameToBeTested & My.Resources.ShouldRange010
                        MessageInfo.MessageIdx = MessageIndex.NotInRange
                        MessageInfo.param1 = 0
                        MessageInfo.param2 = 100
                        Return 0
                    End If
                    A = MyPositive
                Case "DatabaseSource"

                    ' There is no Try in this branch: the value is turned into text with ToString,
                    ' and Nothing becomes an empty string so the string calls below cannot fail on
                    ' null.
                    Dim fileName As String = If(ValuePassed Is Nothing, "", ValuePassed.ToString())

                    ' A name without any dot gets the .qdb extension, so "prices" becomes
                    ' "prices.qdb". A name that already has a dot, such as "prices.v2", is left
                    ' alone and must then pass the extension test.
                    If Not fileName.Contains(".") Then fileName += ".qdb"

                    ' Nothing, a name rejected by FilenameIsOK, or an extension other than .qdb or
                    ' .grp (ignoring case) only sets the message and NotAValidFileName. The name
                    ' is still returned, so callers must check MessageIdx to know it was refused.
                    If ValuePassed Is Nothing OrElse Not FilenameIsOK(fileName) OrElse
                        (Not fileName.ToLower.EndsWith(".qdb") AndAlso Not fileName.ToLower.EndsWith(".grp")) Then
                        MessageReturned = "Invalid file name"
                        MessageInfo.MessageIdx = MessageIndex.NotAValidFileName
                    End If
                    A = fileName

                Case "longdescription",
                    "workforcedescription",
                    "materialkinddescription"
                    Try
                        MyString = CType(ValuePassed, String)
                    Catch ex As Exception
                        MessageReturned = FieldNameToBeTested & My.Resources.IsNotAValidString
                        MessageInfo.MessageIdx = MessageIndex.NotAValidString
                        Return ""
                    End Try
                    ' Descriptive texts for long descriptions, workforce and material kinds are
                    ' limited to 150 characters.
                    If Len(MyString) > 150 Then
                        MessageReturned = FieldNameToBeTested & My.Resources.ShouldNotExceed150
                        MessageInfo.MessageIdx = MessageIndex.StringToLongTruncated
                        MessageInfo.param1 = 150
                        MyString = Left(MyString, 150)
                    End If
                    A = MyString
                Case "optiontext"
                    Try
                        MyString = CType(ValuePassed, String)
                    Catch ex As Exception
                        MessageReturned = FieldNameToBeTested & My.Resources.IsNotAValidString
                        MessageInfo.MessageIdx = MessageIndex.NotAValidString
                        Return ""
                    End Try
                    ' Option text allows the largest size in this method, 4000 characters, with
                    ' the same truncate-and-report behaviour.
                    If Len(MyString) > 4000 Then
                        MessageReturned = FieldNameToBeTested & My.Resources.ShouldNotExceed4000
                        MessageInfo.MessageIdx = MessageIndex.StringToLongTruncated
                        MessageInfo.param1 = 4000
                        MyString = Left(MyString, 4000)
                    End If
                    A = MyString

                Case "setoffieldsname"
                    Try
                        ' Set-of-fields names are upper-cased and trimmed like the code fields,
                        ' but limited to 15 characters.
                        MyString = Trim(UCase(CType(ValuePassed, String)))
                    Catch ex As Exception
                        MessageReturned = FieldNameToBeTested & My.Resources.IsNotAValidString
                        MessageInfo.MessageIdx = MessageIndex.NotAValidString
                        Return ""
                    End Try
                    If Len(MyString) > 15 Then
                        MessageReturned = FieldNameToBeTested & My.Resources.ShouldNotExceed15Chars
                        MessageInfo.MessageIdx = MessageIndex.StringToLongTruncated
                        MessageInfo.param1 = 15
                        MyString = Left(MyString, 15)
                    End If
                    A = MyString
                Case "usewhat"
                    Try
                        MyPositive = CType(ValuePassed, Double)
                    Catch ex As Exception
                        MessageReturned = FieldNameToBeTested & My.Resources.IsNotAValidValue
                        MessageInfo.MessageIdx = MessageIndex.NotAValidNumber
                        Return 0
                    End Try
                    ' Only 0 to 4 is accepted; anything else returns 0 immediately with the bounds
                    ' in param1 and param2.
                    If MyPositive < 0 Or MyPositive > 4 Then
                        MessageReturned = FieldNameToBeTested & My.Resources.ShouldRange04
                        MessageInfo.MessageIdx = MessageIndex.NotInRange
                        MessageInfo.param1 = 0
                        MessageInfo.param2 = 4
                        Return 0
                    End If
                    A = MyPositive
                Case "ArticleDate",
                     "AlterDate"
                    Try
                        ' Dates arrive as Doubles and must lie between 2415020.5 and 2488020.5
                        ' inclusive.
                        MyNumber = CType(ValuePassed, Double)
                    Catch ex As Exception
                        MessageReturned = FieldNameToBeTested & My.Resources.IsNotAValidValue
                        MessageInfo.MessageIdx = MessageIndex.NotAValidNumber
                        Return 0
                    End Try
                    ' A 0 is first changed to 1, which still falls below the lower bound, so an
                    ' empty date ends as 0 with NotInRange. Unlike the other range checks, no
                    ' bounds are written to param1 or param2 here.
                    If MyNumber = 0 Then MyNumber = 1
                    If MyNumber < 2415020.5 Or MyNumber > 2488020.5 Then
                        MessageReturned = FieldNameToBeTested & My.Resources.MustRange01011900
                        MessageInfo.MessageIdx = MessageIndex.NotInRange
                        MyNumber = 0
                    End If
                    A = MyNumber

                Case "SetDepth"
                    Try
                        ' Conversion to Integer rounds halves to even (2.5 gives 2), and the
                        ' result is then narrowed to Byte inside the same Try. SetDepth accepts 0
                        ' to 9, so 12 returns 0 with NotInRange.
                        MyPositive = CType(ValuePassed, Integer)
                    Catch ex As Exception
                        MessageReturned = FieldNameToBeTested & My.Resources.IsNotAValidValue
                        MessageInfo.MessageIdx = MessageIndex.NotAValidNumber
                        Return 0
                    End Try
                    If MyPositive < 0 Or MyPositive > 9 Then
                        MessageReturned = FieldNameToBeTested & My.Resources.ShouldRange09
                        MessageInfo.MessageIdx = MessageIndex.NotInRange
                        MessageInfo.param1 = 0
                        MessageInfo.param2 = 9
                        Return 0
                    End If
                    A = MyPositive
                Case Else
                    ' Any field name not listed is returned unchanged, and both outputs are left
                    ' as the caller supplied them.
                    A = ValuePassed
            End Select
            Return A
        End Function


    End Class

End Namespace
