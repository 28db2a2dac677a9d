' Holds the settings of a field that acts as a breakdown master: the name IDs of the field being
' broken down and of the field it is broken down by, plus one child WbsField per discrete value.
' The two name-ID setters call the owning field's RecalculateHiddenAndDisabledProperties, but only
' when the value actually changes. AddDiscreteValue takes a new numeric ID from the repository,
' rejects a value already present, builds the child through
' WbsField.CreateInstanceForBreakdownDiscreteValueField and copies ShowTotals and UseUnit from the
' master's BreakdownInfo. Equals compares the settings and matches children by their discrete
' value.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports QDAPI

Namespace QDAPI
''' <summary>
''' Info about the breakdown option chosen for a <see cref="WbsField"/> object.
''' </summary>
Public Class WbsFieldMasterBreakdownInfo
    Implements Qdv.UserApi.Fields.IWbsFieldMasterBreakdownInfo ' [27715]
    ''' <summary>
    ''' Passed on to every child field that AddDiscreteValue creates; only this argument is
    ''' null-checked in the constructor.
    ''' </summary>
    Private qdvApi As Common
    ''' <summary>
    ''' Supplies new numeric IDs for child fields and is passed to their factory.
    ''' </summary>
    Private repository As WbsFieldsRepository
    Private ReadOnly Property Field() As WbsField

    ''' <summary>
    ''' Name ID of the numeric field that is break down
    ''' </summary>
    Private _BreakdownMainField As String = ""
    Public Property BreakdownMainField() As String Implements Qdv.UserApi.Fields.IWbsFieldMasterBreakdownInfo.BreakdownMainField
        Get
            Return _BreakdownMainField
        End Get
        Set(ByVal Value As String)
            ' The old value is compared before it is overwritten. VB string comparison treats
            ' Nothing and "" as equal, so assigning "" over the initial "" triggers no
            ' recalculation.
            Dim mustRecalculateHiddenProps As Boolean = (_BreakdownMainField <> Value)
            _BreakdownMainField = Value
            ' Re-calculate Hidden props and ASCII Path only if the value has changed
            If mustRecalculateHiddenProps Then
                Field.RecalculateHiddenAndDisabledProperties()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Name ID of the discrete value or date field that break down the main value
    ''' </summary>
    Private _BreakdownByField As String = ""
    Public Property BreakdownByField() As String Implements Qdv.UserApi.Fields.IWbsFieldMasterBreakdownInfo.BreakdownByField
        Get
            Return _BreakdownByField
        End Get
        Set(ByVal Value As String)
            Dim mustRecalculateHiddenProps As Boolean = (_BreakdownByField <> Value)
            _BreakdownByField = Value
            ' Re-calculate Hidden and Disabled props and ASCII Path only if the value has changed
            If mustRecalculateHiddenProps Then
                Field.RecalculateHiddenAndDisabledProperties()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The list of 'fields' related to the assigned Discrete Values used for the breakdown
    ''' </summary>
    Private _BreakdownByDiscreteValues As List(Of WbsField) = New List(Of WbsField)
    ''' <summary>
    ''' The internal list is returned as IEnumerable in insertion order, so callers cannot add to it
    ''' through this property.
    ''' </summary>
    Public ReadOnly Property BreakdownByDiscreteValues() As IEnumerable(Of WbsField)
        Get
            Return _BreakdownByDiscreteValues
        End Get
    End Property
    Private ReadOnly Property IWbsFieldMasterBreakdownInfo_BreakdownByDiscreteValues() As IEnumerable(Of Qdv.UserApi.Fields.IWbsField) Implements Qdv.UserApi.Fields.IWbsFieldMasterBreakdownInfo.BreakdownByDiscreteValues
        Get
            Return Me.BreakdownByDiscreteValues
        End Get
    End Property

    ''' <summary>
    ''' True if and only if Breakdown By Discrete Values is set to show three columns
    ''' </summary>
    Private _ShowMultipleFields As Boolean = True
    Public Property ShowMultipleFields() As Boolean Implements Qdv.UserApi.Fields.IWbsFieldMasterBreakdownInfo.ShowMultipleFields
        Get
            ' With no discrete values this always reads False, whatever was stored. The stored
            ' flag is kept, so after setting True on an empty list, adding "A" makes the getter
            ' return True.
            If Me.BreakdownByDiscreteValues.Count = 0 Then
                Return False
            Else
                Return _ShowMultipleFields
            End If
        End Get
        Set(ByVal value As Boolean)
            _ShowMultipleFields = value
        End Set
    End Property

    Public Sub New(api As Common, repository As WbsFieldsRepository, field As WbsField)
        If api Is Nothing Then Throw New ArgumentNullException("api")
        Me.qdvApi = api
        Me.repository = repository
        Me._Field = field
    End Sub

    Public Function AddDiscreteValue(discreteValue As String) As WbsField
        ' The ID is requested before the overload checks for duplicates.
        Dim newFieldNumericID As Integer = repository.GenerateUniqueNumericID()
        Return Me.AddDiscreteValue(discreteValue, newFieldNumericID)
    End Function

    Public Function AddDiscreteValueImpl(discreteValue As String) As Qdv.UserApi.Fields.IWbsField Implements Qdv.UserApi.Fields.IWbsFieldMasterBreakdownInfo.AddDiscreteValue
        Return Me.AddDiscreteValue(discreteValue)
    End Function

    ''' <summary>
    ''' Lets code in the same assembly pass the numeric ID of the new child instead of generating
    ''' one.
    ''' </summary>
    Friend Function AddDiscreteValue(discreteValue As String, newFieldNumericID As Integer) As WbsField
        If Me.GetDiscreteValue(discreteValue) IsNot Nothing Then
            Throw New ArgumentException(String.Format("The discrete value is already added: {0}", discreteValue))
        End If

        Dim fld As WbsField = WbsField.CreateInstanceForBreakdownDiscreteValueField(qdvApi, repository, newFieldNumericID, discreteValue, Me.Field)
        ' The child copies the master's ShowTotals and UseUnit once, at creation; later changes to
        ' the master are not pushed to existing children.
        fld.BreakdownInfo.ShowTotals = Me.Field.BreakdownInfo.ShowTotals
        fld.BreakdownInfo.UseUnit = Me.Field.BreakdownInfo.UseUnit

        _BreakdownByDiscreteValues.Add(fld)

        Return fld
    End Function

    Public Function GetDiscreteValue(discreteValue As String) As WbsField
        ' Uses String.Equals, so the match is case-sensitive and ordinal. Returns the first match,
        ' or Nothing when the value is absent.
        Return _BreakdownByDiscreteValues.FirstOrDefault(Function(fld As WbsField) fld.BreakdownInfo.DiscreteValue.Value.Equals(discreteValue))
    End Function

    Private Function IWbsFieldMasterBreakdownInfo_GetDiscreteValue(discreteValue As String) As Qdv.UserApi.Fields.IWbsField Implements Qdv.UserApi.Fields.IWbsFieldMasterBreakdownInfo.GetDiscreteValue
        Return Me.GetDiscreteValue(discreteValue)
    End Function

    Public Sub RemoveDiscreteValue(discreteValue As String)
        ' Removes at most the first match, and does nothing when the value is not found; Add
        ' already keeps values unique.
        Dim index As Integer = _BreakdownByDiscreteValues.FindIndex(Function(fld As WbsField) fld.BreakdownInfo.DiscreteValue.Value.Equals(discreteValue))
        If index > -1 Then
            _BreakdownByDiscreteValues.RemoveAt(index)
        End If
    End Sub

    ''' <summary>
    ''' Returns the list of the discrete values assigned to the breakdown field as a string enumerated with ','
    ''' </summary>
    Public Function GetDiscreteValuesAsString() As String
        Dim result As String = ""

        Dim values As List(Of String) = New List(Of String)
        For Each wbsfld As WbsField In Me.BreakdownByDiscreteValues()
            values.Add(wbsfld.BreakdownInfo.DiscreteValue.Value)
        Next
        ' Sorting makes the result independent of insertion order: children added as "B" then "A"
        ' give "A,B". An empty list gives "".
        values.Sort()

        For i As Integer = 0 To values.Count - 1
            If result.Length > 0 Then result &= ","
            result &= values(i)
        Next

        Return result
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other As WbsFieldMasterBreakdownInfo = TryCast(obj, WbsFieldMasterBreakdownInfo)
        If other Is Nothing Then Return False
        If Me Is other Then Return True
        If Me.BreakdownByField <> other.BreakdownByField Then Return False
        If Me.BreakdownMainField <> other.BreakdownMainField Then Return False
        ' Goes through the getter, so two instances with no discrete values compare equal even if
        ' their stored flags differ.
        If Me.ShowMultipleFields <> other.ShowMultipleFields Then Return False
        ' Equal counts, each of this side's values looked up on the other side, and unique values
        ' within each list together mean both sides hold the same set of values, whatever their
        ' order.
        If Me.BreakdownByDiscreteValues.Count <> other.BreakdownByDiscreteValues.Count Then Return False

        For Each mf As WbsField In Me.BreakdownByDiscreteValues()
            Dim dv As String = mf.BreakdownInfo.DiscreteValue.Value
            Dim otherMf As WbsField = other.GetDiscreteValue(dv)
            If (Not mf.FieldDefinitionEquals(otherMf)) Then Return False
        Next
        Return True
    End Function

End Class
End Namespace
