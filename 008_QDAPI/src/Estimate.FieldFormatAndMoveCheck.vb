Imports System.Data.SQLite

Imports Qdv.CommonApi

Imports SpreadsheetGear
Imports System.IO
Imports GemBox.Document
Imports Newtonsoft.Json
Imports Qdv.UserApi
Imports LorsaTro.Common
Imports LorsaTro.DataLayer

Namespace QDAPI
''' <summary>
''' A <c>Estimate</c> object represent an estimate opened by the application. An estimate being an "open document", all its components (minutes, bordereau, quoting) are also loaded into memory, as most recent versions of the corresponding
''' <c>Minute</c>, <c>BordereauLine</c> and <c>QuotingLine</c> objects. Methods are thus made available to access, query and modify data
''' in this Estimate, and save changes, using either the database, or the .qdv file on disk.<c>Estimate</c> instance is created with the static function Estimate.Open
''' </summary>
Partial Public Class Estimate
    Implements IDisposable

    ' Keeping the current progress statement of the estimate, to be aware of changes to that status

    ' ==================================== Variables for SQL connexion management 

    ' ===========================================================================================================
    '
    '                       Fields formats utilities
    '
    ' =========================================================================================================

    ''' <summary>
    ''' Transforms a given value to the format corresponding to the field format in argument.
    ''' </summary>
    ''' <param name="Value">The value to convert</param>
    ''' <param name="Fieldformat">The format, as specified in Qdv.CommonApi.FieldFormat enumeration</param>
    ''' <returns>The value as an object, converted to the Fieldformat type.</returns>
    Private Function AdaptValueToFieldFormat(Value As Object, Fieldformat As FieldFormat) As Object
        ' Original Description:
        ' treats a given value to make it comply with the requested format of the entry
        ' Value : the value to be treated 
        ' TheFormat As Integer, corresp. to Enum FieldFormat:
        ' <Flags()> Public Enum FieldFormat Datefmt = 4 Integer_fmt = 1 Numeric = 2 String_fmt = 3 Boolean_fmt = 7 End Enum

        Select Case Fieldformat
            Case Qdv.CommonApi.FieldFormat.Boolean_fmt
                ' Converting any number to a boolean value
                Return CType(Value, Boolean)
            Case Qdv.CommonApi.FieldFormat.Datefmt
                ' Julian Days : min value 2415020.5 (1900, Jan. 1st)
                If Value < 2415020.5 Then Value = 2415020.5
                ' Values below the floor are clamped rather than rejected, so any earlier day
                ' becomes the minimum date. Value must be numeric to be compared here.
                Return DateTimeFromJulianDay(Value, 0)
            Case Qdv.CommonApi.FieldFormat.Numeric
                ' handling of NaN value
                If IsDBNull(Value) Then
                    ' A Double 0.0 is returned here, while the integer branch returns an Integer
                    ' 0, so the boxed types differ.
                    Return 0.0
                Else
                    Return CType(Value, Double)
                End If
            Case Qdv.CommonApi.FieldFormat.Integer_fmt
                If IsDBNull(Value) Then
                    Return 0
                ElseIf Double.IsNaN(Value) Then
                    Return 0
                Else
                    ' CInt rounds halves to even, so 2.5 gives 2 and 3.5 gives 4. Values outside
                    ' the Integer range throw.
                    Return CInt(Value)
                End If
            Case Qdv.CommonApi.FieldFormat.Date_String_fmt
                ' Value is returned unchanged, DBNull included.
                Return Value
            Case Qdv.CommonApi.FieldFormat.Qualification_String_fmt
                Return Value
            Case Qdv.CommonApi.FieldFormat.String_fmt

                If IsDBNull(Value) Then
                    ' DBNull becomes an empty string, so callers never receive DBNull for this
                    ' format.
                    Return ""
                Else
                    Return CType(Value, String)
                End If

            Case Else
                Return Value

        End Select

    End Function

    ''' <summary>
    ''' Ensures (partially) that a given minute in this estimate can be moved to the database
    ''' </summary>
    ''' <param name="taskIndexOfMinuteToBeMoved">The taskIndex of the minute to move</param>
    ''' <returns>-1 if the row can't be moved to the DB of the estimate, the new lineNumber of the row if it can be safely moved</returns>
    ''' 
    Public Function ensureCanMoveToDbOfEstimate(taskIndexOfMinuteToBeMoved As String) As Integer

        Dim aNewLineNumberForMoved As Integer
        Dim anExcelCommand As SQLiteCommand

        anExcelCommand = New SQLiteCommand(EstimateConnection)
        Try
        ' The parameter stays attached while CommandText is reassigned, so every later query using
        ' @TaskIndex reads this same value.
        anExcelCommand.Parameters.AddWithValue("@TaskIndex", taskIndexOfMinuteToBeMoved)
        ' erase non wanted extra minutes, if any
        anExcelCommand.CommandText = String.Format("DELETE FROM Minutes WHERE ProgressStatementItBelongs = {0} AND TaskIndex = @TaskIndex AND LineNumber > 9999",
                                                   Format(TheCurrentProgressStatement, "0"))
        ' Rows above 9999 are deleted first so that the MAX queries below only see rows up to
        ' 9999.
        anExcelCommand.ExecuteNonQuery()
        anExcelCommand.CommandText = String.Format("DELETE FROM Minutes WHERE ProgressStatementItBelongs = {0} AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY' AND LineNumber > 9999",
                                                           Format(TheCurrentProgressStatement, "0"))
        anExcelCommand.ExecuteNonQuery()

        ' find highest lineNumber <9999 for the 2 MTQU tasks
        Dim theCDOResultAsAObject As Object
        Dim theMaxLineNumber As Integer

        ' Calculating the last line of MTQUs in the estimate
        ' First, for the moved MTQUs
        anExcelCommand.CommandText = String.Format("SELECT MAX(LineNumber) FROM Minutes WHERE ProgressStatementItBelongs = {0} AND TaskIndex = @TaskIndex",
                                                   Format(TheCurrentProgressStatement, "0"))
        theCDOResultAsAObject = anExcelCommand.ExecuteScalar
        theMaxLineNumber = 0
        ' MAX over no matching rows yields DBNull, so an empty task starts at 0 and its next line
        ' number is 1.
        If Not IsNothing(theCDOResultAsAObject) AndAlso Not IsDBNull(theCDOResultAsAObject) Then theMaxLineNumber = CInt(theCDOResultAsAObject)
        Dim theNewLastPisteLineNumber As Integer = theMaxLineNumber + 1

        ' Then, for the non moved MTQUs
        anExcelCommand.CommandText = String.Format("SELECT MAX(LineNumber) FROM Minutes WHERE ProgressStatementItBelongs = {0} AND TaskIndex = 'YYYYYYYYYYYYYYYYYYYYYYYY'",
                                                   Format(TheCurrentProgressStatement, "0"))
        theCDOResultAsAObject = anExcelCommand.ExecuteScalar
        theMaxLineNumber = 0
        ' The fixed TaskIndex value is checked the same way, so an empty set again gives a next
        ' line number of 1.
        If Not IsNothing(theCDOResultAsAObject) AndAlso Not IsDBNull(theCDOResultAsAObject) Then theMaxLineNumber = CInt(theCDOResultAsAObject)
        Dim theNewLastMontantLineNumber As Integer = theMaxLineNumber + 1

        ' Maybe there isn't enough space to allow moving the document from the MTQU of the estimate ?
        If theNewLastPisteLineNumber + theNewLastMontantLineNumber + 1 > 9999 Then
            ' The move is refused when both next line numbers plus one exceed 9999. For example,
            ' 5001 + 4998 + 1 = 10000 is refused, while 5001 + 4997 + 1 = 9999 is accepted.
            MsgBox(String.Format(My.Resources.CannotMoveRowsTooManyRows, (theNewLastPisteLineNumber + theNewLastMontantLineNumber + 2).ToString),
                           MsgBoxStyle.Exclamation, My.Resources.TooManyRows)
            ' The command is disposed on every exit path, because each early return skips the
            ' final Dispose.
            anExcelCommand.Dispose()
            Return -1
        End If

        ' Calculate the depth of the moved minute in its destination estimate (maybe the MTQU will be too deep)
        anExcelCommand.CommandText = String.Format("SELECT MAX(SetDepth) FROM Minutes WHERE ProgressStatementItBelongs = {0} AND TaskIndex = @TaskIndex AND LineNumber > 0 AND LineNumber < 9999",
                                Format(TheCurrentProgressStatement, "0"))
        theCDOResultAsAObject = anExcelCommand.ExecuteScalar
        Dim theMaxDepthinNewElement As Integer = 0
        If Not IsNothing(theCDOResultAsAObject) AndAlso Not IsDBNull(theCDOResultAsAObject) Then theMaxDepthinNewElement = CInt(theCDOResultAsAObject)
        If theMaxDepthinNewElement > 8 Then
            MsgBox(String.Format(My.Resources.CannotMoveDepthTooDeep, theMaxDepthinNewElement.ToString),
                           MsgBoxStyle.Exclamation, My.Resources.TooDeep)
            anExcelCommand.Dispose()
            Return -1
        End If

        anExcelCommand.Dispose()
        ' The returned value is the next line after the highest existing line of the fixed
        ' TaskIndex value, not of the moved task. For example, a maximum of 40 returns 41.
        Return theNewLastMontantLineNumber
        Finally
            anExcelCommand.Dispose()
        End Try

    End Function

End Class
End Namespace
