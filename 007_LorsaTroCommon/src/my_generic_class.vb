''' <summary>
''' Generic name/value holder whose ToString shows only the name, suitable for list display.
''' StringIntegerPair fixes the types to String and Integer.
''' </summary>
Public Class NameValuePair(Of type1, type2)
    Private _Name As type1
    Public Property Name() As type1
        Get
            Return _Name
        End Get
        Set(ByVal value As type1)
            _Name = value
        End Set
    End Property

    Private _Value As type2
    Public Property Value() As type2
        Get
            Return _Value
        End Get
        Set(ByVal value As type2)
            _Value = value
        End Set
    End Property

    Public Sub New()


    End Sub

    Public Sub New(ByVal name As type1, ByVal value As type2)
        MyBase.New()

        _Name = name
        _Value = value
    End Sub

    Public Overrides Function ToString() As String
        ' Throws when a reference-type name is Nothing.
        Return _Name.ToString
    End Function
End Class

Public Class StringIntegerPair
    Inherits NameValuePair(Of String, Integer)
    Public Sub New(ByVal name As String, ByVal value As Integer)

        Me.Name = name
        Me.Value = value
    End Sub
End Class
