Imports QDAPI

Namespace QDAPI
''' <summary>
''' Info about the breakdown option chosen for a <see cref="WbsField"/> object.
''' </summary>
Public Class WbsFieldBreakdownInfo
    Implements Qdv.UserApi.Fields.IWbsFieldBreakdownInfo    ' [27715]


    ''' <summary>
    ''' The field this info belongs to. Only the two factory methods set it.
    ''' </summary>
    Private ReadOnly Property Field() As WbsField

    ''' <summary>
    ''' Kind of the breakdown field
    ''' </summary>
    Private _Kind As Qdv.CommonApi.WbsBreakdownFieldKind
    Public ReadOnly Property Kind() As Qdv.CommonApi.WbsBreakdownFieldKind Implements Qdv.UserApi.Fields.IWbsFieldBreakdownInfo.Kind
        Get
            Return _Kind
        End Get
    End Property

    ''' <summary>
    ''' If True, the field is used in the Breakdown option to breakdown another field by unit.
    ''' </summary>
    Public Property UseUnit() As Boolean Implements Qdv.UserApi.Fields.IWbsFieldBreakdownInfo.UseUnit

    ''' <summary>
    ''' If True, the field is summarized in the breakdown table.
    ''' </summary>
    Public Property ShowTotals() As Boolean Implements Qdv.UserApi.Fields.IWbsFieldBreakdownInfo.ShowTotals

    ''' <summary>
    ''' The object that holds the settings of this field as master field for Breakdown option
    ''' </summary>
    Private _MasterBreakdown As WbsFieldMasterBreakdownInfo
    Public ReadOnly Property MasterBreakdown() As WbsFieldMasterBreakdownInfo
        Get
            Return _MasterBreakdown
        End Get
    End Property
    Private ReadOnly Property IWbsFieldBreakdownInfo_MasterBreakdown() As Qdv.UserApi.Fields.IWbsFieldMasterBreakdownInfo Implements Qdv.UserApi.Fields.IWbsFieldBreakdownInfo.MasterBreakdown
        Get
            Return Me.MasterBreakdown()
        End Get
    End Property

    ''' <summary>
    ''' The object that holds the settings of this field as a discrete value field for Breakdown option
    ''' </summary>
    Private _DiscreteValue As WbsFieldBreakdownDiscreteValue
    Public ReadOnly Property DiscreteValue() As WbsFieldBreakdownDiscreteValue
        Get
            Return _DiscreteValue
        End Get
    End Property
    Private ReadOnly Property IWbsFieldBreakdownInfo_DiscreteValue() As Qdv.UserApi.Fields.IWbsFieldBreakdownDiscreteValue Implements Qdv.UserApi.Fields.IWbsFieldBreakdownInfo.DiscreteValue
        Get
            Return Me.DiscreteValue()
        End Get
    End Property


    ''' <summary>
    ''' Private, so instances come only from the factory methods below. That keeps Kind matched to
    ''' which of MasterBreakdown and DiscreteValue is non-null.
    ''' </summary>
    Private Sub New()
        Me.UseUnit = False
        Me.ShowTotals = False
    End Sub

    ''' <summary>
    ''' Master kind: MasterBreakdown is created here and DiscreteValue stays Nothing. Kind, Equals
    ''' and GetMasterField rely on that pairing.
    ''' </summary>
    Friend Shared Function CreateInstanceForMasterField(api As Common, repository As WbsFieldsRepository, field As WbsField) As WbsFieldBreakdownInfo
        Dim obj As WbsFieldBreakdownInfo = New WbsFieldBreakdownInfo
        obj._Kind = Qdv.CommonApi.WbsBreakdownFieldKind.MasterBreakdown
        obj._Field = field
        obj._MasterBreakdown = New WbsFieldMasterBreakdownInfo(api, repository, field)
        obj._DiscreteValue = Nothing
        Return obj
    End Function

    ''' <summary>
    ''' Discrete-value kind: the reverse pairing, with DiscreteValue set and MasterBreakdown left
    ''' Nothing.
    ''' </summary>
    Friend Shared Function CreateInstanceForDiscreteValueField(field As WbsField, discreteValue As String, masterField As WbsField) As WbsFieldBreakdownInfo
        Dim obj As WbsFieldBreakdownInfo = New WbsFieldBreakdownInfo
        obj._Kind = Qdv.CommonApi.WbsBreakdownFieldKind.DiscreteValue
        obj._Field = field
        obj._MasterBreakdown = Nothing
        obj._DiscreteValue = New WbsFieldBreakdownDiscreteValue(discreteValue, masterField)
        Return obj
    End Function

    ''' <summary>
    ''' Returns the field itself for a master field. For a discrete-value field it returns the
    ''' master field that owns the value.
    ''' </summary>
    Public Function GetMasterField() As WbsField
        Dim result As WbsField = Me.Field
        If Me.Kind = Qdv.CommonApi.WbsBreakdownFieldKind.DiscreteValue Then
            result = Me.DiscreteValue.MasterBreakdownField
        End If
        Return result
    End Function

    Private Function IWbsFieldBreakdownInfo_GetMasterField() As Qdv.UserApi.Fields.IWbsField Implements Qdv.UserApi.Fields.IWbsFieldBreakdownInfo.GetMasterField
        Return Me.GetMasterField()
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other As WbsFieldBreakdownInfo = TryCast(obj, WbsFieldBreakdownInfo)
        If other Is Nothing Then Return False
        If Me Is other Then Return True
        ' Kind must match before the Select, so only the sub-object that is non-null for this Kind
        ' is dereferenced.
        If Me.Kind <> other.Kind Then Return False
        Select Case Me.Kind()
            Case Qdv.CommonApi.WbsBreakdownFieldKind.MasterBreakdown
                If Not Me.MasterBreakdown.Equals(other.MasterBreakdown) Then Return False
            Case Qdv.CommonApi.WbsBreakdownFieldKind.DiscreteValue
                If Not Me.DiscreteValue.Equals(other.DiscreteValue) Then Return False
        End Select
        ' The owning Field is not compared, so infos of different fields can be equal.
        If Me.ShowTotals <> other.ShowTotals Then Return False
        If Me.UseUnit <> other.UseUnit Then Return False
        Return True
    End Function

End Class
End Namespace
