' Issues single-use tokens for a username. Each token is a unique ID kept in two places: as a
' TokenInfo in the shared GlobalWebSession token collection, and as a file under the application's
' Tokens folder that holds the encrypted username. ProcessToken consumes a token by returning its
' TokenInfo and deleting both copies. Both CreateToken and ProcessToken purge expired entries
' through ClearOldTokens.
Imports Bravovo.Framework
Imports Bravovo.Framework.InfoLayer
Imports System.Web

Public Class TokenHelper

    Private Sub New()
    End Sub

    Public Shared Function CreateToken(ByVal username_ As String, Optional ByVal expires_ As TimeSpan = Nothing, Optional ByVal security_ As ArrayList = Nothing) As String
        Dim Tokens As Collection = GlobalWebSession(S_OBJECTS.G_TOKENS)
        Dim TokenUid As String = ApplicationHelper.GetUID()
        Dim NewFile As IO.FileInfo = New IO.FileInfo(HttpContext.Current.Request.PhysicalApplicationPath & "Tokens/" & TokenUid)
        ' A new ID is drawn until no file of that name exists, so a new token never overwrites
        ' another token's file.
        While NewFile.Exists
            TokenUid = ApplicationHelper.GetUID()
            NewFile = New IO.FileInfo(HttpContext.Current.Request.PhysicalApplicationPath & "Tokens/" & TokenUid)
        End While
        Dim TempToken As TokenInfo = New TokenInfo(username_, expires_, TokenUid)
        If Not security_ Is Nothing Then
            TempToken.Security = security_
        End If
        Tokens.Add(TempToken, TokenUid)
        FileHelper.SaveTextFile(NewFile.FullName, InfoHelper.EncryptString(username_), System.Text.Encoding.ASCII)
        ClearOldTokens()
        Return TokenUid
    End Function

    Public Shared Function ProcessToken(ByVal token_ As String) As TokenInfo
        ' Expired tokens are purged first, so an expired token is already gone and fails the
        ' lookup below.
        ClearOldTokens()
        Dim Tokens As Collection = GlobalWebSession(S_OBJECTS.G_TOKENS)
        If Not Tokens.Contains(token_) Then
            InfoLayer.Globals.ThrowError("ERR_INVREQ", "","","","")
        End If
        Dim T As TokenInfo = Tokens.Item(token_)
        Dim NewFile As IO.FileInfo = New IO.FileInfo(HttpContext.Current.Request.PhysicalApplicationPath & "Tokens/" & token_)
        If NewFile.Exists
            NewFile.Delete()
        End If
        ' Removing the entry means each token can be processed only once.
        Tokens.Remove(token_)
        Return T
    End Function

    Public Shared Sub ClearOldTokens()
        Dim Tokens As Collection = GlobalWebSession(S_OBJECTS.G_TOKENS)
        Dim i As Integer = 0
        While i < Tokens.Count
            ' Collection indices are 1-based, hence i + 1.
            If Tokens.Item(i + 1).Expires < Now Then
                If Tokens.Item(i+1).Token <> "" Then
                    Dim File As IO.FileInfo = New IO.FileInfo(HttpContext.Current.Request.PhysicalApplicationPath + "Tokens/" + Tokens.Item(i + 1).Token)
                    If File.Exists
                        File.Delete()
                    End If
                End If
                Tokens.Remove(i + 1)
                ' After a removal the later items shift down one place, so this cancels the
                ' increment below and the same position is checked again. For example, with two
                ' items where the first has expired, i goes from 0 to -1 and back to 0, and the
                ' former second item is examined next.
                i -= 1
            End If
            i += 1
        End While
    End Sub

    ''' <summary>
    ''' The Tokens folder is created on first use if it does not exist.
    ''' </summary>
    Public Shared Function GetTokenFolder() As IO.DirectoryInfo
        Dim TokensFolder As New IO.DirectoryInfo(HttpContext.Current.Request.PhysicalApplicationPath + "Tokens")
        If Not TokensFolder.Exists Then
            TokensFolder.Create()
        End If
        Return TokensFolder
    End Function

End Class
