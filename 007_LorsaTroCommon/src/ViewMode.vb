 
''' <summary>
''' Three view modes, marked serializable so values can be persisted.
''' </summary>
<Serializable()> _
Public Enum ViewMode
  Reduced
  Standard
  Edit
End Enum
