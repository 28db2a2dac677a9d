' Builds, for one task index, the variable values that formula calculation needs, and caches the
' result in currentWBSVariablesList so that later calls reuse it. Any other case returns Nothing.
Imports LorsaTro.Common
Imports Qdv.CommonApi


Namespace QDAPI
Partial Public Class Estimate




#Region "Fields"


#End Region


#Region "Functions"


    Public Function GetWBSVariablesForFormulasCalculation(theTaskIndex As String) As fastComputationVariablesBuffer

        ' Only the mluAggregate2Quantity version with formula-on-quantity handling enabled and a
        ' 24-character task index gets a buffer.
        If Not (MyAPI.Mainform.Version = LicenseVersion.QDV7Versions.mluAggregate2Quantity AndAlso mustHandleFormulaOnQuantity AndAlso theTaskIndex.Length = 24) Then Return Nothing

        Dim wbsVarInfoList As Dictionary(Of String, WBSVarInfo) = Nothing

        'Selon la présence du buffer des variables de calcul du devis en cours
        If currentWBSVariablesList.ContainsKey(theTaskIndex) Then

            ' A cache hit returns the same buffer object that an earlier call built.
            Return currentWBSVariablesList(theTaskIndex)

        Else

            wbsVarInfoList = GetWBSVariablesForBranchOrTask(theTaskIndex, False, -1, False)

        End If

        Dim variables As New Dictionary(Of String, String)

        'Récupération de la valeur de la variable QEVAL (qui contiendra le coefficient appliqué au calcul du DPGF)
        Dim coefQEVALValue As Double = 1

        'Renseignement de la DCT avec les variables locales
        For Each v As WBSVarInfo In wbsVarInfoList.Values

            ' Keys drop the first four characters and are upper-cased and trimmed, so two names
            ' that normalize alike make Add throw.
            Dim varName As String = v.VarName.Substring(4).ToUpper.Trim()

            Select Case v.VarType

                Case EGlobalVarType.TypeString

                    variables.Add(varName, Chr(34) & v.Value & Chr(34))

                Case EGlobalVarType.TypeNumeric

                    ' Numeric values always use "." as the decimal separator.
                    Dim theNumericValueStr As String = v.Value.ToString().Replace(Common.DecimalSeparator, ".")
                    variables.Add(varName, theNumericValueStr)

                Case EGlobalVarType.TypeDate

                    ' Dates become their OLE Automation number in invariant culture.
                    variables.Add(varName, CDate(v.Value).ToOADate().ToString(System.Globalization.CultureInfo.InvariantCulture))

            End Select

            If varName = "QEVAL" Then

                ' QEVAL stays in the dictionary too, and its coefficient defaults to 1 when
                ' absent.
                coefQEVALValue = CDbl(v.Value)

            End If

        Next

        Dim result As New fastComputationVariablesBuffer()
        result.variables = variables
        result.valueForQEval = coefQEVALValue
        currentWBSVariablesList.Add(theTaskIndex, result)

        Return result

    End Function

#End Region

End Class
End Namespace
