' Base node of a control tree: each control owns a ControlList of children and keeps a
' back-reference to its parent. Enabled combines the control's own flag with those of its
' ancestors, and the copy constructor rebuilds the whole child tree recursively.
Imports Newtonsoft
Imports QDAPI


Namespace QDAPI.Elegant.Ui
Public Class Control

   ''' <summary>
   ''' Both serializers skip this field because it points back up the tree and would form a cycle.
   ''' </summary>
   <Xml.Serialization.XmlIgnore>
   <Json.JsonIgnore>
   Public parent As Control

   Public Property Name As String

   <Xml.Serialization.XmlIgnore>
   <Json.JsonIgnore>
   Public Property Text As String

   Public Property Visible As Boolean

   <Xml.Serialization.XmlIgnore>
   <Json.JsonIgnore>
   Public Property IsDisposed As Boolean

   Public Property Enabled As Boolean
      Get
         ' The check is recursive, so a single disabled ancestor makes every descendant read False
         ' while its stored flag stays as it was.
         If parent Is Nothing Then
            Return _enabled
         ElseIf parent.Enabled = False Then
            Return False
         Else
            Return _enabled
         End If
      End Get
      Set(value As Boolean)
         _enabled = value
      End Set
   End Property
   Dim _enabled As Boolean = True

   <Xml.Serialization.XmlIgnore>
   <Json.JsonIgnore>
   Public Property Command As Command

   <Xml.Serialization.XmlIgnore>
   <Json.JsonIgnore>
   Public Property Tag As Object

   Public Property CommandName As String

   <Xml.Serialization.XmlIgnore>
   <Json.JsonIgnore>
   Public Property Id As String

   <Xml.Serialization.XmlIgnore>
   <Json.JsonIgnore>
   Public Overridable Property KeyTip As String

   Public ReadOnly Property Controls As New ControlList

   Public Sub New()
      Me.Controls.parent = Me
   End Sub

   ''' <summary>
   ''' Copies the other control's own _enabled rather than the ancestor-aware value; each child is
   ''' copied as a plain Control.
   ''' </summary>
   Public Sub New(contrOld As Control)
      Me.Controls.parent = Me
      Enabled = contrOld._enabled
      Visible = contrOld.Visible
      CommandName = contrOld.CommandName
      If contrOld.Command IsNot Nothing Then
         Command = New Command(contrOld.Command)
      End If
      For Each c As Control In contrOld.Controls
         Controls.Add(New Control(c))
      Next
   End Sub


End Class
End Namespace
