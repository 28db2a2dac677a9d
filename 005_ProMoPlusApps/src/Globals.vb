' Collects the string names used to address database columns. These cover bare project column
' names, the same names qualified with the projects table, and the columns of the rules table that
' hold the project-number settings. A worksheet-related enumeration is included as well.
Imports System.Data.SqlClient
Imports System.Security.Principal
Imports ProMoPlus.Common
Imports SpreadsheetGear

#Region "Worksheet enumerations"
Public Enum PMControlCol
    PMProjectMainTableControls
    PMProjectMultiListControls
End Enum
#End Region
#Region "Column enumerations"
Public Class ProjectCols
    Public Const Version = "projectver"
    Public Const VersionLetter = "projectver_letter"
    Public Const HasDocument = "HasDocument"
    Public Const NumberOfDocuments = "NumberOfDocuments"
    Public Const LastQdvPath = "lastqdvpath"
    'Global columns
    Public Shared creationdate As String = "creationdate"
    Public Shared lastchgdate As String = "lastchgdate"
    Public Shared lastchguser As String = "lastchguser"
    Public Shared ProjectCreationDate As String = "project_creationdate"
End Class
''' <summary>
''' Every value carries the "projects." table prefix, for places that need table-qualified column
''' identifiers.
''' </summary>
Public Class ProjectColumnIDs
    Public Const number = "projects.number"
    Public Const creationdate = "projects.creationdate"
    Public Const project_creationdate = "projects.project_creationdate"
    Public Const lastqdvpath = "projects.lastqdvpath"
    Public Const lastchguser = "projects.lastchguser"
    Public Const lastchgdate = "projects.lastchgdate"
    Public Const projectver_letter = "projects.projectver_letter"
    Public Const projectver = "projects.projectver"
    Public Const whoown = "projects.whoown"
    Public Const ltlabel = "projects.ltlabel"
End Class
''' <summary>
''' Each plain column holds a segment's option name and its "long" partner holds that segment's
''' width. fixedtext holds semicolon-separated texts. PMNumber.LoadGLBSettings reads all eleven.
''' </summary>
Public Class RulesCols
    Public Const prefix = "prefix"
    Public Const firstnext = "firstnext"
    Public Const suffix = "suffix"
    Public Const secondnext = "secondnext"
    Public Const number = "number"
    Public Const longprefix = "longprefix"
    Public Const longfirstnext = "longfirstnext"
    Public Const longsuffix = "longsuffix"
    Public Const longsecondnext = "longsecondnext"
    Public Const longnumber = "longnumber"
    Public Const fixedtext = "fixedtext"
End Class
#End Region
