' One method taking the target estimate file version as a Decimal.
Namespace QDAPI
Public Interface IMacroContainerMinimal
    Sub ConvertAllMacrosToEstimateFileVersion(ByVal estimateFileVersion As Decimal)
End Interface
End Namespace
