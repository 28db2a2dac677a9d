''' <summary>
''' Holds fixed string keys in three classes that have no behaviour and are visible only inside the
''' assembly. RulesCols and ProjectCols hold bare names, while ProjectColumnIDs holds names
''' qualified with a "projects." prefix.
''' </summary>
Friend Class RulesCols
    Friend Const prefix As String = "prefix"
    Friend Const firstnext As String = "firstnext"
    Friend Const suffix As String = "suffix"
    Friend Const secondnext As String = "secondnext"
    Friend Const number As String = "number"

    ''' <summary>
    ''' Each of the five keys above has a counterpart here that puts "long" in front of the same
    ''' string.
    ''' </summary>
    Friend Const longprefix As String = "longprefix"
    Friend Const longfirstnext As String = "longfirstnext"
    Friend Const longsuffix As String = "longsuffix"
    Friend Const longsecondnext As String = "longsecondnext"
    Friend Const longnumber As String = "longnumber"

    Friend Const fixedtext As String = "fixedtext"
End Class
Friend Class ProjectCols
    Friend Const Version As String = "projectver"
    Friend Const VersionLetter As String = "projectver_letter"
    Friend Const HasDocument As String = "HasDocument"
    Friend Const NumberOfDocuments As String = "NumberOfDocuments"
    ''' <summary>
    ''' These three are Shared fields rather than Const, so code can reassign them at run time,
    ''' unlike the other entries.
    ''' </summary>
    Friend Shared creationdate As String = "creationdate"
    Friend Shared lastchgdate As String = "lastchgdate"
    Friend Shared lastchguser As String = "lastchguser"
    Friend Const LastQdvPath As String = "lastqdvpath"
End Class
Friend Class ProjectColumnIDs
    ''' <summary>
    ''' Several values repeat a ProjectCols string behind "projects.", and creationdate and
    ''' project_creationdate are kept as separate keys.
    ''' </summary>
    Friend Const number As String = "projects.number"
    Friend Const creationdate As String = "projects.creationdate"
    Friend Const project_creationdate As String = "projects.project_creationdate"
    Friend Const lastqdvpath As String = "projects.lastqdvpath"
    Friend Const lastchguser As String = "projects.lastchguser"
    Friend Const lastchgdate As String = "projects.lastchgdate"
    Friend Const projectver_letter As String = "projects.projectver_letter"
    Friend Const projectver As String = "projects.projectver"
End Class
