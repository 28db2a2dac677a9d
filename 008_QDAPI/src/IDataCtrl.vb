' Requires implementers to expose only a read-only String Name.
Namespace QDAPI
Public Interface IDataCtrl
    ReadOnly Property Name As String
End Interface
End Namespace
