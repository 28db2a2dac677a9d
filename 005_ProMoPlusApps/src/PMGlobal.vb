''' <summary>
''' Process-wide shared state: a descriptor plus a master and a slave connection manager, all stored
''' in shared fields with plain get/set. Every caller sees the last value assigned, and nothing here
''' sets an initial value.
''' </summary>
Public Class PMGlobal
    Public Shared PMDesc As PMDescriptor
    Private Shared _MasterConMgr As LorsaTro.Data.ConnectionManager
    Public Shared Property MasterConMgr() As LorsaTro.Data.ConnectionManager
        Get
            Return _MasterConMgr
        End Get
        Set(ByVal value As LorsaTro.Data.ConnectionManager)
            _MasterConMgr = value
        End Set
    End Property
    Private Shared _SlaveConMgr As LorsaTro.Data.ConnectionManager
    Public Shared Property SlaveConMgr() As LorsaTro.Data.ConnectionManager
        Get
            Return _SlaveConMgr
        End Get
        Set(ByVal value As LorsaTro.Data.ConnectionManager)
            _SlaveConMgr = value
        End Set
    End Property

End Class
