' Stores a PMFilter (named controls, each with parallel lists of codes and values) as an XML file
' and reads it back. Serialize overwrites the file. Deserialize logs entry and exit, and returns
' an empty PMFilter when the file is absent or reading fails, so callers never receive Nothing.
Imports System.IO
Imports System.Xml.Serialization

<Serializable()>
Public Class PMFilterLoader

    Public Shared Sub Serialize(ByVal us As PMFilter, ByVal fileName As String)
        Dim x As New XmlSerializer(GetType(PMFilter))
        ' FileMode.Create replaces any existing file, so earlier filters are lost rather than
        ' merged.
        Using fs As New FileStream(fileName, FileMode.Create)
            Using writer As New StreamWriter(fs)
                x.Serialize(writer, us)
                writer.Close()
            End Using
        End Using
    End Sub

    Public Shared Function Deserialize(ByVal fileName As String) As PMFilter
        Utility.WriteToLog("->Load PM filter")
        Dim us As PMFilter = Nothing
        If System.IO.File.Exists(fileName) Then

            Dim reader As StreamReader = Nothing
            Try
                Dim x = New XmlSerializer(GetType(PMFilter))
                Dim fs = New FileStream(fileName, FileMode.Open)
                reader = New StreamReader(fs)
                us = x.Deserialize(reader)
                reader.Close()
            Catch ex As Exception
                Try
                    reader.Close()
                Catch
                End Try

            End Try


        End If
        Utility.WriteToLog("<-Load PM filter")
        Return If(us, New PMFilter)
    End Function
End Class

<Serializable()>
Public Class PMFilter

    Public FilterControls As New List(Of FilterControl)

End Class

<Serializable()>
Public Class FilterControl
    Public ControlName As String
    Public Codes As New List(Of Object)
    Public Values As New List(Of Object)

    ''' <summary>
    ''' XmlSerializer needs this public parameterless constructor to rebuild instances.
    ''' </summary>
    Public Sub New()

    End Sub
    Public Sub New(ByVal name As String, ByVal code As Object, ByVal value As Object)
        ControlName = name
        Codes.Add(code)
        Values.Add(value)
    End Sub

    Public Sub New(ByVal name As String, ByVal codes As List(Of Object), ByVal values As List(Of Object))
        ControlName = name
        Me.Codes.Clear()
        ' Keeps the caller's list instances, so later changes made through those references show
        ' up here too.
        Me.Codes = codes
        Me.Values.Clear()
        Me.Values = values
    End Sub

    Public Overrides Function ToString() As String
        Return ControlName
    End Function

End Class
