Imports System.IO
Imports System.Web
Imports Bravovo.Framework.InfoLayer

Public Class FileCache

  Private Sub New()

  End Sub

  ''' <summary>
  ''' Looks up the current request's cache, keyed by the path itself. On a miss the text comes from
  ''' ReadTextFile, so variable processing applies, and it is passed to Add under the same key.
  ''' </summary>
  Public Shared Function GetTextFile(ByVal path_ As String) As String

    If Exists(path_) Then
      Return GetObject(path_).ToString
    Else
      Dim _object As String = ReadTextFile(path_)
      Add(_object, path_)
      Return _object
    End If

  End Function

  ''' <summary>
  ''' A cached entry under path_ is returned as is, whatever parser_ or cache_ say. cache_ only
  ''' decides whether freshly built text goes to Add.
  ''' </summary>
  Public Shared Function GetTextFile(ByVal path_ As String, parser_ As JSMinify.JSMinifyHelper, Optional ByVal cache_ As Boolean = True) As String

    If Exists(path_) Then
      Return GetObject(path_).ToString
    Else

      Dim _textFile As String

      If parser_ Is Nothing Then
        _textFile = ReadTextFile(path_)
      Else
        _textFile = parser_.Minify(ReadTextFile(path_))
      End If

      _textFile = ApplicationHelper.ProcessVaraiables(_textFile)

      If cache_ Then Add(_textFile, path_)
      Return _textFile

    End If

  End Function

  Public Shared Function GetFile(ByVal path_ As String) As Byte()

    If Exists(path_) Then
      Return GetObject(path_)
    Else
      Dim _object As Byte() = FileHelper.ReadFile(path_)
      Add(_object, path_)
      Return _object
    End If

  End Function

  ''' <summary>
  ''' Rebuilds an archive path from the segments of path_ up to the first segment named exactly
  ''' ActionIcons, MobileIcons or Icons, which becomes that name plus ".zip". For example,
  ''' C:\site\Icons\B.png gives archive C:\site\Icons.zip and file name B.png.
  ''' </summary>
  Public Shared Function GetFileFromZip(ByVal path_ As String) As Byte()
    'A.zip/X/B.png

    If Exists(path_) Then
      Return GetObject(path_)
    Else

      Dim _path As String = ""
      Dim _parts As String() = path_.Split("\")
      Dim _fileName As String = _parts(_parts.Length - 1)

      For Each _part As String In _parts

        If _part = "ActionIcons" Then
          _path = _path & "\ActionIcons.zip"
          Exit For
        End If

        If _part = "MobileIcons" Then

          _path = _path & "\MobileIcons.zip"
          Exit For
        End If

        If _part = "Icons" Then
          _path = _path & "\Icons.zip"
          Exit For
        End If

        If _path = "" Then
          _path = _part
        Else
          _path = _path & "\" & _part
        End If

      Next

      Using _zipFile As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(_path)

        For Each _zipEntry As Ionic.Zip.ZipEntry In _zipFile
          ' Takes the first entry whose name ends with "Icons/" plus the file name, so B.png is
          ' found under any folder ending in Icons. Nothing is returned when no entry matches.
          If _zipEntry.FileName.EndsWith("Icons/" & _fileName) Then
            Using memstream As New MemoryStream
              _zipEntry.Extract(memstream)
              memstream.Seek(0, SeekOrigin.Begin)

              ' The buffer is sized from the extracted length, and the stream is rewound first so
              ' Read starts at the entry's first byte.
              Dim Data(CInt(memstream.Length) - 1) As Byte
              memstream.Read(Data, 0, memstream.Length)
              Add2(Data, path_)

              Return Data
            End Using
          End If

        Next

      End Using

      Return Nothing


    End If

  End Function

  Public Shared Function ReadTextFile(ByVal path_ As String) As String

    Dim _textFile As String = FileHelper.ReadTextFile(path_)

    ' The check ignores case and matches ".lang" anywhere in the path, so such files are returned
    ' without variable processing.
    If Not path_.ToLower.Contains(".lang") Then
      _textFile = ApplicationHelper.ProcessVaraiables(_textFile)
    End If

    Return _textFile

  End Function

  Private Shared Sub Add(ByVal object_ As Object, ByVal key_ As String)
  End Sub

  Private Shared Sub Add2(ByVal object_ As Object, ByVal key_ As String)
  End Sub

  ''' <summary>
  ''' Both helpers go through HttpContext.Current, so they need a request context. The Cache indexer
  ''' yields Nothing for an unknown key.
  ''' </summary>
  Private Shared Function Exists(ByVal key_ As String) As Boolean
    Return HttpContext.Current.Cache(key_) IsNot Nothing
  End Function

  Private Shared Function GetObject(ByVal key_ As String) As Object
    Return HttpContext.Current.Cache(key_)
  End Function

End Class
