' Serializable list of Gantt task entries, each holding an id, a key and a percentage.
Namespace QDAPI
<Serializable()>
Public Class GanttImage
    <Serializable()>
    Public Class GanttImg
        Public TaskID As String
        Public Key As String
        Public Percent As Double
    End Class
    Public Tasks As New List(Of GanttImg)

End Class
End Namespace
