''' <summary>
''' Holds one series entry, its series name, item key and native-language text, set by the
''' constructor.
''' </summary>
Public Class SerieItem

    Public Name As String
    Public Item As String
    Public NativeLanguage As String

    Public Sub New(name As String, item As String, natLang As String)
        With Me
            .Name = name
            .Item = item
            .NativeLanguage = natLang
        End With
    End Sub

End Class
