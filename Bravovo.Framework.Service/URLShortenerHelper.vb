' Maps long URLs to short codes kept in the GlobalWebSession URL collections and in files under
' the URLS folder. A new code is a unique ID. Its form encrypted with URL_KEY, with '/' replaced
' by '$' so it can serve as a file name, names the file that stores the long URL.
Imports Bravovo.Framework
Imports Bravovo.Framework.InfoLayer
Imports System.Web


Public Class URLShortenerHelper

    Private Sub New()
    End Sub

    Public Shared Function ShortenURL(ByVal url_ As String) As String
        Dim URL As String
        If GlobalWebSession(S_OBJECTS.G_URLS).Contains(url_)
            ' For a URL already in G_URLS, the stored value has '$' turned back into '/' before
            ' decryption with URL_KEY. The result is appended to the application URL.
            URL = InfoHelper.DecryptString(GlobalWebSession(S_OBJECTS.G_URLS)(url_).Replace("$", "/"),Globals.URL_KEY)
            URL = ApplicationHelper.GetURL() + URL
        Else
            Dim NewCode As String = ApplicationHelper.GetUID()
            Dim NewFile As IO.FileInfo = New IO.FileInfo(HttpContext.Current.Request.PhysicalApplicationPath + "URLS/" + InfoHelper.EncryptString(NewCode,Globals.URL_KEY).Replace("/", "$"))
            ' A fresh ID is drawn while a file for its encrypted name already exists.
            While NewFile.Exists
                NewCode = ApplicationHelper.GetUID()
                NewFile = New IO.FileInfo(HttpContext.Current.Request.PhysicalApplicationPath + "URLS/" + InfoHelper.EncryptString(NewCode,Globals.URL_KEY).Replace("/", "$"))
            End While
            FileHelper.SaveTextFile(NewFile.FullName, url_, System.Text.Encoding.ASCII)
            GlobalWebSession(S_OBJECTS.G_URLS).Add(NewFile.Name, url_)
            GlobalWebSession(S_OBJECTS.G_SHORTENEDURLS).Add(url_, NewFile.Name)
            URL = ApplicationHelper.GetURL() + NewCode
        End If
        Return URL
    End Function

    Public Shared Function ProcessURL(ByVal uid_ As String) As String
        ' The key is rebuilt by encrypting the code the same way ShortenURL names its files. A key
        ' that is not present returns Nothing.
        Dim URLToken As String = InfoHelper.EncryptString(uid_, Globals.URL_KEY).Replace("/", "$")
        If Not GlobalWebSession(S_OBJECTS.G_SHORTENEDURLS).Contains(URLToken)
            Return Nothing
        End If
        Return GlobalWebSession(S_OBJECTS.G_SHORTENEDURLS)(URLToken)
    End Function

    Public Shared Function GetURLFolder() As IO.DirectoryInfo
        Dim URLSFolder As New IO.DirectoryInfo(HttpContext.Current.Request.PhysicalApplicationPath + "URLS")
        If Not URLSFolder.Exists Then
            URLSFolder.Create()
        End If
        Return URLSFolder
    End Function

End Class
