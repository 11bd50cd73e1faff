' Holds application-wide language texts, settings and culture, and turns message IDs into text.
' ThrowError looks up a message template, fills in up to four arguments and throws the result.
Imports System
Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Web

Public Module Globals
  Public Language As New Collection 'of string
  Public Settings As New Collection
  Public AppCulture As System.Globalization.CultureInfo

  Public ReadOnly Property GlobalLanguage(ByVal id_ As String) As String
    Get
      ' A missing ID returns a readable placeholder naming that ID rather than throwing. A found
      ' entry must be a TextConstant, or DirectCast fails.
      If Language Is Nothing Then Return "Language has not been loaded. Please check config file."
      If Language.Contains(id_) Then
        Return DirectCast(Language.Item(id_), TextConstant).Text
      End If
      Return "Language value missing. ID: " & id_
    End Get
  End Property

  Public Function ThrowError(ByVal err_ As String, Optional ByVal arg1_ As String = "", Optional ByVal arg2_ As String = "", Optional ByVal arg3_ As String = "", Optional ByVal arg4_ As String = "")
    Throw New Exception(String.Format(GlobalLanguage(err_), arg1_, arg2_, arg3_, arg4_))
  End Function

End Module
