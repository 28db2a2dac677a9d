Imports QDAPI

Namespace QDAPI
''' <summary>
''' A discrete value (master field) used for Breakdown option in a <see cref="WbsField"/> object
''' </summary>
Public Class WbsFieldBreakdownDiscreteValue
    Implements Qdv.UserApi.Fields.IWbsFieldBreakdownDiscreteValue   ' [27715]

    ''' <summary>
    ''' Set only by the constructor. It is the key matched by GetDiscreteValue and
    ''' RemoveDiscreteValue.
    ''' </summary>
    Public ReadOnly Property Value() As String

    Private _MasterBreakdownField As WbsField
    ''' <summary>
    ''' The master (breakdowned) field. This field must be a discrete value field used in the break down by
    ''' </summary>
    Public ReadOnly Property MasterBreakdownField() As WbsField
        Get
            Return Me._MasterBreakdownField
        End Get
    End Property
    Private ReadOnly Property IWbsFieldBreakdownDiscreteValue_MasterBreakdownField() As Qdv.UserApi.Fields.IWbsField Implements Qdv.UserApi.Fields.IWbsFieldBreakdownDiscreteValue.MasterBreakdownField
        Get
            Return Me.MasterBreakdownField()
        End Get
    End Property

    ''' <summary>
    ''' Neither argument is checked, but Equals needs a non-null master field.
    ''' </summary>
    Public Sub New(value As String, masterBreakdownField As WbsField)
        Me._Value = value
        Me._MasterBreakdownField = masterBreakdownField
    End Sub

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other As WbsFieldBreakdownDiscreteValue = TryCast(obj, WbsFieldBreakdownDiscreteValue)
        If other Is Nothing Then Return False
        If Me Is other Then Return True
        ' Masters are compared by NumericID, not by reference, so equal values under separate
        ' master instances with the same ID are equal.
        If Me.MasterBreakdownField.NumericID <> other.MasterBreakdownField.NumericID Then Return False
        If Me.Value <> other.Value Then Return False
        Return True
    End Function

End Class
End Namespace
