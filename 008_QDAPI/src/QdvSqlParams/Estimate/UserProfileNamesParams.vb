' Lists the columns of a profile table: a ProfileId with its FullName, a Password and an NTGroup,
' all strings, followed by a long run of integer columns, one per feature area. Every integer
' column passes 0 as its fifth argument except ProjectData, TruePlanning, StorePassword and
' Macros, which pass 1. A new feature column added here takes its fifth argument from whichever of
' those two groups it should follow. Each field is shared and read-only, so all callers bind
' through the same instances.
Imports LorsaTro.Data

Namespace QDAPI.QdvSqlParams.Estimate
    Public Class UserProfileNamesParams
        Public Shared ReadOnly RowID As SqlParam = New SqlParam("RowID", DbType.Int64, "integer", 8, Nothing, False)
        Public Shared ReadOnly ProfileId As SqlParam = New SqlParam("ProfileId", DbType.String, "nchar", 80, "", False)
        Public Shared ReadOnly FullName As SqlParam = New SqlParam("FullName", DbType.String, "nvarchar", 150, "", False)
        ''' <summary>
        ''' The brackets only escape the identifier. The column name passed is still "Password", an
        ''' nvarchar column of size 150 like FullName and NTGroup.
        ''' </summary>
        Public Shared ReadOnly [Password] As SqlParam = New SqlParam("Password", DbType.String, "nvarchar", 150, "", False)
        Public Shared ReadOnly NTGroup As SqlParam = New SqlParam("NTGroup", DbType.String, "nvarchar", 150, "", False)
        ''' <summary>
        ''' The integer feature columns start here and run to PageSettings, each declared as
        ''' "integer" with size 8.
        ''' </summary>
        Public Shared ReadOnly Model As SqlParam = New SqlParam("Model", DbType.Int32, "integer", 8, 0, False)
        Public Shared ReadOnly Breakdown As SqlParam = New SqlParam("Breakdown", DbType.Int32, "integer", 8, 0, False)
        Public Shared ReadOnly Links As SqlParam = New SqlParam("Links", DbType.Int32, "integer", 8, 0, False)
        Public Shared ReadOnly Numbering As SqlParam = New SqlParam("Numbering", DbType.Int32, "integer", 8, 0, False)
        Public Shared ReadOnly Prefix As SqlParam = New SqlParam("Prefix", DbType.Int32, "integer", 8, 0, False)
        Public Shared ReadOnly Scenarios As SqlParam = New SqlParam("Scenarios", DbType.Int32, "integer", 8, 0, False)
        Public Shared ReadOnly Sharing As SqlParam = New SqlParam("Sharing", DbType.Int32, "integer", 8, 0, False)
        Public Shared ReadOnly TechDoc As SqlParam = New SqlParam("TechDoc", DbType.Int32, "integer", 8, 0, False)
        Public Shared ReadOnly GlobalVars As SqlParam = New SqlParam("GlobalVars", DbType.Int32, "integer", 8, 0, False)
        Public Shared ReadOnly ForcedSellingWBS As SqlParam = New SqlParam("ForcedSellingWBS", DbType.Int32, "integer", 8, 0, False)
        Public Shared ReadOnly ForcedSellingMinutes As SqlParam = New SqlParam("ForcedSellingMinutes", DbType.Int32, "integer", 8, 0, False)
        Public Shared ReadOnly Permissions As SqlParam = New SqlParam("Permissions", DbType.Int32, "integer", 8, 0, False)
        Public Shared ReadOnly SetAsOption As SqlParam = New SqlParam("SetAsOption", DbType.Int32, "integer", 8, 0, False)
        Public Shared ReadOnly SetByTotal As SqlParam = New SqlParam("SetByTotal", DbType.Int32, "integer", 8, 0, False)
        Public Shared ReadOnly Versions As SqlParam = New SqlParam("Versions", DbType.Int32, "integer", 8, 0, False)
        ''' <summary>
        ''' ProjectData and TruePlanning pass 1 as their fifth argument, unlike the columns above
        ''' them.
        ''' </summary>
        Public Shared ReadOnly ProjectData As SqlParam = New SqlParam("ProjectData", DbType.Int32, "integer", 8, 1, False)
        Public Shared ReadOnly TruePlanning As SqlParam = New SqlParam("TruePlanning", DbType.Int32, "integer", 8, 1, False)
        Public Shared ReadOnly ExportOverhead As SqlParam = New SqlParam("ExportOverhead", DbType.Int32, "integer", 8, 0, False)
        ''' <summary>
        ''' StorePassword and Macros also pass 1. The remaining columns, from ExportOverhead and
        ''' again from Roundings on, pass 0.
        ''' </summary>
        Public Shared ReadOnly StorePassword As SqlParam = New SqlParam("StorePassword", DbType.Int32, "integer", 8, 1, False)
        Public Shared ReadOnly Macros As SqlParam = New SqlParam("Macros", DbType.Int32, "integer", 8, 1, False)
        Public Shared ReadOnly Roundings As SqlParam = New SqlParam("Roundings", DbType.Int32, "integer", 8, 0, False)
        Public Shared ReadOnly DbaseSettings As SqlParam = New SqlParam("DbaseSettings", DbType.Int32, "integer", 8, 0, False)
        Public Shared ReadOnly EditingOptions As SqlParam = New SqlParam("EditingOptions", DbType.Int32, "integer", 8, 0, False)
        Public Shared ReadOnly DisplayOptions As SqlParam = New SqlParam("DisplayOptions", DbType.Int32, "integer", 8, 0, False)
        Public Shared ReadOnly VAT As SqlParam = New SqlParam("VAT", DbType.Int32, "integer", 8, 0, False)
        ''' <summary>
        ''' Curves has the same name and integer shape as the Curves column in SetOfFieldInfoParams,
        ''' but the two fields belong to different tables.
        ''' </summary>
        Public Shared ReadOnly Curves As SqlParam = New SqlParam("Curves", DbType.Int32, "integer", 8, 0, False)
        Public Shared ReadOnly PageSettings As SqlParam = New SqlParam("PageSettings", DbType.Int32, "integer", 8, 0, False)
    End Class
End Namespace
