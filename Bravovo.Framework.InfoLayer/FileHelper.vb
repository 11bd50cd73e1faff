Imports System.IO

Public Class FileHelper

    Private Sub New()
        MyBase.New()
    End Sub

    'read in file as a full string
    Public Shared Function ReadTextFile(path_ As String) As String
        Dim reader As New StreamReader(path_)
        Dim res As String = reader.ReadToEnd()

        reader.Close()
        reader.Dispose()
        reader = Nothing

        Return res
    End Function

    'read in file as a byte array
    Public Shared Function ReadFile(path_ As String) As Byte()
        Dim fStream As New FileStream(path_, FileMode.Open, FileAccess.Read)
        ' VB array bounds are inclusive, so Length - 1 gives exactly Length bytes: a 10-byte file
        ' gives out(0 To 9), and an empty file gives an upper bound of -1, which is an empty
        ' array.
        Dim out(CInt(fStream.Length) - 1) As Byte

        fStream.Read(out, 0, fStream.Length)
        fStream.Close()
        fStream.Dispose()
        fStream = Nothing

        Return out
    End Function

    ''' <summary>
    ''' Returns the same path it was given. When no encoding is passed, UTF-8 is used, and
    ''' Encoding.GetBytes never adds a byte-order mark, so the file holds only the encoded text.
    ''' </summary>
    Public Shared Function SaveTextFile(path_ As String, data_ As String, Optional enc_ As System.Text.Encoding = Nothing) As String
        If enc_ Is Nothing Then
            enc_ = System.Text.Encoding.UTF8
        End If

        Dim buffer As Byte() = enc_.GetBytes(data_)
        Dim target As New FileInfo(path_)

        ' Deleting any existing file first means the OpenOrCreate below always starts from an
        ' empty file. Without it, shorter new text would leave the old file's trailing bytes in
        ' place.
        If target.Exists Then
            target.Delete()
        End If

        Dim stream As New FileStream(path_, FileMode.OpenOrCreate, FileAccess.ReadWrite)

        stream.Write(buffer, 0, buffer.Length)
        stream.Close()

        Return path_
    End Function

End Class
