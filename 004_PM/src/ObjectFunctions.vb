Imports ProMoPlus.Common

Public Module ObjectFunctions

    ''' <summary>
    ''' The operator text is matched case-insensitively and the operands are compared late-bound as
    ''' Object; an unknown operator, or any exception such as incomparable types, gives False.
    ''' </summary>
    Public Function Compare(ByVal obj1 As Object, ByVal value As Object, ByVal valueTo As Object, ByVal oper As String) As Boolean
        Try
            Select Case oper.ToLower()
                Case "="
                    ' Only "=" ignores case for strings; the other operators compare strings as
                    ' they are.
                    If TypeOf obj1 Is String Then
                        Return obj1.ToString().ToLower() = value.ToString().ToLower()
                    End If
                    Return obj1 = value
                Case ">"
                    Return obj1 > value
                Case ">="
                    Return obj1 >= value
                Case "<"
                    Return obj1 < value
                Case "<="
                    Return obj1 <= value
                Case "like"
                    ' "like" is a case-insensitive prefix match: value "ab" becomes the pattern
                    ' "ab*", so "Abc" matches, and any wildcard characters in value still act as
                    ' wildcards.
                    Return obj1.ToString().ToLower() Like value.ToString().ToLower() & "*"
                Case "between"
                    If TypeOf obj1 Is Date Then
                        Dim dateFrom As Object = value
                        Dim dateTo As Object = valueTo
                        ' Double bounds are read as OLE Automation dates, so that dates stored as
                        ' numbers can bound a Date.
                        If TypeOf value Is Double Then
                            dateFrom = Date.FromOADate(CDbl(value))
                        End If
                        If TypeOf valueTo Is Double Then
                            dateTo = Date.FromOADate(CDbl(valueTo))
                        End If
                        ' Both ends are inclusive, in the date branch and in the general one.
                        Return obj1 >= dateFrom AndAlso obj1 <= dateTo
                    End If
                    Return obj1 >= value AndAlso obj1 <= valueTo
                Case Else
                    Return False
            End Select
        Catch ex As Exception
            Utility.HandleGeneralError(ex, False, "")
            Return False
        End Try
    End Function

End Module
