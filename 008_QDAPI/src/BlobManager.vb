' Converts BoQ task images to and from a byte blob, and files to and from compressed byte arrays.
' The shared methods write each entry of a BoQTaskImage buffer as text fields joined by "|\~|",
' join the entries with "|^/|", and encode the result as UTF-16. GetBoqTaskImage splits in the
' same order to rebuild the image. The instance methods read or write a whole file through the
' Common object given to the constructor, so only they need an instance.
Option Compare Binary
Option Explicit On
Imports System.Text
Imports System.IO
Imports Qdv.CommonApi.BlobManagement
Namespace QDAPI
Public Class BlobManager
    Dim MyAPI As QDAPI.Common

    ''' <summary>
    ''' Each entry becomes 16 fields in a fixed order, with colours stored as
    ''' ColorTranslator.ToWin32 integers, which keep only red, green and blue. GetBoqTaskImage reads
    ''' by these positions, so the two orders must change together. No text is escaped, so a field
    ''' containing either separator would split wrongly on reading.
    ''' </summary>
    Shared Function GetBytesImage(ByRef ImageOfTask As BoQTaskImage) As Byte()
        Dim anArray(UBound(ImageOfTask.BoQTaskBuffer)) As Object
        Dim aString As String
        Dim FullString As String
        Dim separator As String
        Dim separator2 As String
        Dim Ipos As Integer

        Ipos = 0
        separator = "|\~|"
        separator2 = "|^/|"

        For Ipos = 0 To UBound(ImageOfTask.BoQTaskBuffer)
            aString = ImageOfTask.BoQTaskBuffer(Ipos).Item & separator & ImageOfTask.BoQTaskBuffer(Ipos).Description _
                      & separator & ImageOfTask.BoQTaskBuffer(Ipos).Unit & separator & ImageOfTask.BoQTaskBuffer(Ipos).FontName _
                      & separator & ImageOfTask.BoQTaskBuffer(Ipos).FontSize.ToString _
                      & separator & ImageOfTask.BoQTaskBuffer(Ipos).FontBold.ToString _
                      & separator & ImageOfTask.BoQTaskBuffer(Ipos).FontItalic.ToString _
                      & separator & ImageOfTask.BoQTaskBuffer(Ipos).FontUnderlined.ToString _
                      & separator & ImageOfTask.BoQTaskBuffer(Ipos).FontStrikeThrough.ToString _
                      & separator & System.Drawing.ColorTranslator.ToWin32(ImageOfTask.BoQTaskBuffer(Ipos).BackColor).ToString _
                      & separator & System.Drawing.ColorTranslator.ToWin32(ImageOfTask.BoQTaskBuffer(Ipos).ForeColor).ToString _
                      & separator & ImageOfTask.BoQTaskBuffer(Ipos).WrapText.ToString _
                      & separator & ImageOfTask.BoQTaskBuffer(Ipos).Halign _
                      & separator & ImageOfTask.BoQTaskBuffer(Ipos).Valign _
                      & separator & ImageOfTask.BoQTaskBuffer(Ipos).Orientation _
                      & separator & ImageOfTask.BoQTaskBuffer(Ipos).Quantity
            anArray(Ipos) = aString
        Next Ipos

        FullString = Join(anArray, separator2)

        GetBytesImage = BlobManager.StrToByteArray(FullString)
    End Function

    ''' <summary>
    ''' UnicodeEncoding is UTF-16 little-endian and GetBytes adds no byte-order mark, so each
    ''' character takes two bytes. ByteArrayToStr must decode with the same encoding.
    ''' </summary>
    Shared Function StrToByteArray(ByVal str As String) As Byte()
        Dim encoding As New System.Text.UnicodeEncoding
        Return encoding.GetBytes(str)
    End Function

    Shared Function GetBoqTaskImage(ByRef BlobImage() As Byte) As BoQTaskImage
        Dim BOQtaskImage As BoQTaskImage
        Dim Ipos As Integer
        Dim separator As String
        Dim separator2 As String
        Dim anArray() As String
        Dim SecondArray() As String

        ' A Nothing blob yields Nothing, not an empty image.
        If IsNothing(BlobImage) Then
            GetBoqTaskImage = Nothing
            Exit Function
        End If
        Ipos = 0
        separator = "|\~|"
        separator2 = "|^/|"
        ' An empty byte array decodes to "", which Split turns into one empty record. SetSize then
        ' gets 0 and that record is skipped by the field-count check.
        anArray = Split(ByteArrayToStr(BlobImage), separator2)
        BOQtaskImage.SetSize(UBound(anArray))
        For Ipos = 0 To UBound(anArray)
            SecondArray = Split(anArray(Ipos), separator)
            ' A record needs fields 0 to 13, and a shorter one leaves its slot as SetSize made it.
            ' A 14-field record still loads, with Orientation set to 0 and Quantity to "".
            If SecondArray.Length >= 14 Then
                BOQtaskImage.BoQTaskBuffer(Ipos).Item = SecondArray(0)
                BOQtaskImage.BoQTaskBuffer(Ipos).Description = SecondArray(1)
                BOQtaskImage.BoQTaskBuffer(Ipos).Unit = SecondArray(2)
                BOQtaskImage.BoQTaskBuffer(Ipos).FontName = SecondArray(3)
                BOQtaskImage.BoQTaskBuffer(Ipos).FontSize = SecondArray(4)
                BOQtaskImage.BoQTaskBuffer(Ipos).FontBold = SecondArray(5)
                BOQtaskImage.BoQTaskBuffer(Ipos).FontItalic = SecondArray(6)
                BOQtaskImage.BoQTaskBuffer(Ipos).FontUnderlined = SecondArray(7)
                BOQtaskImage.BoQTaskBuffer(Ipos).FontStrikeThrough = SecondArray(8)
                BOQtaskImage.BoQTaskBuffer(Ipos).BackColor = System.Drawing.ColorTranslator.FromWin32(SecondArray(9))
                BOQtaskImage.BoQTaskBuffer(Ipos).ForeColor = System.Drawing.ColorTranslator.FromWin32(SecondArray(10))
                BOQtaskImage.BoQTaskBuffer(Ipos).WrapText = SecondArray(11)
                BOQtaskImage.BoQTaskBuffer(Ipos).Halign = SecondArray(12)
                BOQtaskImage.BoQTaskBuffer(Ipos).Valign = SecondArray(13)
                BOQtaskImage.BoQTaskBuffer(Ipos).Orientation = If(SecondArray.Length > 14 AndAlso IsNumeric(SecondArray(14)), SecondArray(14), 0)
                BOQtaskImage.BoQTaskBuffer(Ipos).Quantity = If(SecondArray.Length > 15, SecondArray(15), "")
            End If
        Next Ipos
        GetBoqTaskImage = BOQtaskImage
    End Function

    Shared Function ByteArrayToStr(ByVal ByteArray() As Byte) As String
        If IsNothing(ByteArray) Then ByteArrayToStr = "" : Exit Function
        Dim encoding As New System.Text.UnicodeEncoding
        Return encoding.GetString(ByteArray)
    End Function

    Function FileToByteArray(ByVal TheFile As String) As Byte()
        Dim fs As System.IO.FileStream
        Dim br As System.IO.BinaryReader

        'Open file for reading
        Dim fi As System.IO.FileInfo
        Dim lngLen As Long
        Dim sFilter As String

        fi = New System.IO.FileInfo(TheFile)
        lngLen = fi.Length
        fs = New System.IO.FileStream(TheFile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
        br = New System.IO.BinaryReader(fs)
        Dim aByte() As Byte = br.ReadBytes(lngLen)

        ' The compressor filter is "a" plus the extension: "plan.pdf" gives "a.pdf", and a file
        ' with no extension gives "a".
        sFilter = "a" & System.IO.Path.GetExtension(TheFile)

        Dim CompressedByteArray() As Byte = MyAPI.CompressByteArray(aByte, sFilter)

        br.Close()
        fs.Close()

        Return CompressedByteArray
    End Function

    Sub ByteArrayToFile(ByRef SourceArray() As Byte, ByVal FullPathToFile As String)
        ' The file is deleted first because FileMode.CreateNew throws if the file exists.
        If File.Exists(FullPathToFile) Then File.Delete(FullPathToFile)
        'Open file for writing
        Dim fs As New System.IO.FileStream(FullPathToFile, IO.FileMode.CreateNew)
        Dim w As New System.IO.BinaryWriter(fs)

        ' SourceArray must be in the form InflateByteArray reads, such as FileToByteArray's
        ' output.
        Dim UncompressedByteArray() As Byte = MyAPI.InflateByteArray(SourceArray)
        w.Write(UncompressedByteArray)
        w.Close()
        fs.Close()
    End Sub

    Sub New(ByVal MyAPI As QDAPI.Common)
        Me.MyAPI = MyAPI
    End Sub


End Class
End Namespace
