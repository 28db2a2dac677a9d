' Models one node of a tree with a key, a description, lists of article and set names, links to
' its parent and children, and a linked Windows Forms TreeNode.
Imports QDBusinessDesign
Imports QDDataAccessLayer
Imports LorsaTro.Common
Imports System.Windows.Forms

Namespace QDAPI
Public Class DbaseNode

    Public Key As String
    Public Description As String
    Public Articles As List(Of String)
    Public Sets As List(Of String)
    Public ChildNodes As List(Of DbaseNode)
    Public ParentNode As DbaseNode
    Public CurrentChildIdx As Integer = 0

    Public TreeNode As TreeNode

    ''' <summary>
    ''' Only Key and Description are set here. The lists, links and TreeNode stay Nothing until a
    ''' caller assigns them.
    ''' </summary>
    Public Sub New(Key As String, Description As String)

        Me.Key = Key
        Me.Description = Description

    End Sub

End Class
End Namespace
