Imports System.Web
Imports System.Web.SessionState
Imports System.Web.HttpServerUtility

Imports System.Globalization
Imports System.IO
Imports Bravovo.Framework.InfoLayer
Imports Bravovo.Framework.InfoLayer.InfoHelper
Imports Bravovo.Framework.DataLayer
Imports Bravovo.Framework.DataLayer.DataHelper
Imports Bravovo.Framework.LoggingLayer.LoggingHelper

''' <summary>
''' Fills the shared GlobalWebSession in a fixed order: language and culture, settings, empty
''' caches, action icon names, extensions, then the URL and token maps. Nothing here catches errors,
''' so a failure in any step, such as a missing folder, stops the rest of the start-up.
''' </summary>
Public Class Global_asax
  Inherits System.Web.HttpApplication

  Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)

    LogMessage("Starting application...")

    Dim _globalSession As Object() = GlobalWebSession
    LogMessage("Created global web session.")

    'read from system-resources the displaylanguage
    Language = ApplicationHelper.LoadLanguage
    LogMessage("Loaded the language file.")

    ' The culture is set only when a language file was loaded; otherwise AppCulture keeps the
    ' value it already had.
    If Not Language Is Nothing Then
      AppCulture = New CultureInfo(GlobalLanguage("CULTURE"))
      LogMessage("Loaded culture " & GlobalLanguage("CULTURE") & ".")
    End If

    LogMessage("Loading settings...")
    Settings.Add(My.Settings.MAXCACHEOBJECTS, "MAXCACHEOBJECTS")

    GlobalWebSession(WebSessionItem.ACTION_BLOCK) = New Collection()

    GlobalWebSession(WebSessionItem.ACTION_STACK) = New ArrayList()
    GlobalWebSession(WebSessionItem.QUICKFILTER_CACHE) = New Collection()
    GlobalWebSession(WebSessionItem.STATUSBAR) = New Collection()
    GlobalWebSession(WebSessionItem.CHANGELOG) = New Collection()

    GlobalWebSession(WebSessionItem.FRAME) = New Collection()


    GlobalWebSession(WebSessionItem.SESSIONTYPES_CACHED) = False
    GlobalWebSession(WebSessionItem.HOMESCREEN) = Nothing
    GlobalWebSession(S_OBJECTS.G_FAILEDLOGINS) = New Collection()
    GlobalWebSession(S_OBJECTS.G_FILES) = New Collection()
    GlobalWebSession(S_OBJECTS.G_EXTEND) = New Collection()
    GlobalWebSession(S_OBJECTS.G_PROFILEIMGS) = New ArrayList()
    GlobalWebSession(S_OBJECTS.G_LASTUPDATE) = New Collection()
    GlobalWebSession(S_OBJECTS.G_USERLICENSECACHE) = New Collection()
    GlobalWebSession(S_OBJECTS.G_NOTIFICATIONS) = New ArrayList()

    Dim _directoryInfo As DirectoryInfo
    Dim _fileInfo As FileInfo

    Dim _list As ArrayList = New ArrayList()

    _directoryInfo = New DirectoryInfo(Server.MapPath("~/") & "Images\ActionIcons")
    For Each _fileInfo In _directoryInfo.GetFiles
      _list.Add(_fileInfo.Name)
    Next


    GlobalWebSession(WebSessionItem.ACTION_ICON_NAMES) = _list

    LogMessage("Loading extensions...")

    ApplicationHelper.LoadExtensions(Server.MapPath("~/"))


    LogMessage("Loading URLS...")

    'url shortening
    Dim _urls As Collection = New Collection()
    Dim _reverseUrls As Collection = New Collection()

    ' Each file gives a pair of entries: _urls maps the file name to its text, and _reverseUrls
    ' maps that text back to the name. Collection.Add throws on a duplicate key, so two files with
    ' identical text stop start-up here.
    For Each _fileInfo In URLShortenerHelper.GetURLFolder.GetFiles

      Dim _tokenData As String = FileHelper.ReadTextFile(_fileInfo.FullName)
      _urls.Add(_fileInfo.Name, _tokenData)
      _reverseUrls.Add(_tokenData, _fileInfo.Name)

    Next

    GlobalWebSession(WebSessionItem.URLS) = _urls
    GlobalWebSession(WebSessionItem.REVERSE_URLS) = _reverseUrls

    LogMessage("Loading tokens...")

    Dim _tokens As Collection = New Collection()


    For Each _fileInfo In TokenHelper.GetTokenFolder.GetFiles

      ' Each token file is decrypted and wrapped with a 30-day TimeSpan. It is then stored under
      ' the token's own Token value, not under the file name.
      Dim _tokenData As String = DecryptString(FileHelper.ReadTextFile(_fileInfo.FullName), Nothing, Nothing)
      Dim _token As TokenInfo = New TokenInfo(_tokenData, New TimeSpan(30, 0, 0, 0), _fileInfo.Name)
      _tokens.Add(_token, _token.Token)

    Next

    GlobalWebSession(WebSessionItem.TOKENS) = _tokens


    LogMessage("Finished application start.")

  End Sub


  Sub Application_Disposed(sender As Object, ev As EventArgs)
    ' Keeps the application state of the instance being disposed, so Application_End can walk its
    ' entries.
    APPLICATION_SESSION = sender.Application
  End Sub

  Sub Application_End(ByVal sender As Object, ByVal ev As EventArgs)

    'http://www.codeproject.com/Articles/821073/Session-Management-in-InProc-Mode-in-Session-State

    Try

      'Mono disposes no application instance before Application_End, so Application_Disposed has not run.
      If APPLICATION_SESSION Is Nothing Then APPLICATION_SESSION = Application
      ' Count is read again on each pass because RemoveAt below shortens the list.
      Dim _count As Integer = 0
      Do While _count < APPLICATION_SESSION.Count
        Try
          ' Only entries typed SESSIONTYPE are ended. An entry that cannot be indexed this way
          ' throws, and the Catch at the end of the loop body skips it.
          If APPLICATION_SESSION(_count)(S_OBJECTS.TYPE) = "SESSIONTYPE" Then
            Dim _SESSION_ID As String = APPLICATION_SESSION(_count)(S_OBJECTS.SESSIONID)

            ApplicationHelper.DebugInfo(String.Format(GlobalLanguage("S_KILLINGSESSION"), _SESSION_ID))

            Try

              Dim _service As WebService
              Dim _auth As AuthInfo

              ' A fresh service bound to the stored session ID acts on that session's behalf.
              _service = New WebService
              _auth = New AuthInfo With {.SessionID = _SESSION_ID}
              _service.Auth = _auth
              _service.Application = APPLICATION_SESSION

              Try
                ' No logout event is written for PUBUSER. For other users any leftover transaction
                ' is cleared first, and if the insert or commit fails, the rollback is tried and
                ' its own error is ignored.
                If _service.GetUsername <> "PUBUSER" Then
                  DataHelper.ClearTransaction(_service.MyConnection, _service.MyTransaction)
                  _service.BeginTransaction()
                  DataHelper.InsertSessionEvent(_service.GetTransaction(), _service.GetUsername(), "Logout", "", 0, "Platform Reset", _auth.ScreenType)
                  _service.CommitTransaction()
                End If
              Catch ex As Exception
                Try
                  _service.RollbackTransaction()
                Catch exx As Exception

                End Try
              End Try

              ' Logout runs whether or not the event was written, and an error here still lets the
              ' entry be removed below.
              _service.Logout()

            Catch ex As Exception

            End Try

            ApplicationHelper.DebugInfo(String.Format(GlobalLanguage("S_KILLEDSESSION"), _SESSION_ID))

            ' Stepping back one offsets the increment below, so the next pass reads the index that
            ' now holds the following entry. Removing index 2 of five leaves _count at 2, which
            ' now holds the old index 3.
            APPLICATION_SESSION.RemoveAt(_count)
            _count = _count - 1

          End If

        Catch ex As Exception
        End Try
        _count = _count + 1
      Loop


    Catch ex As Exception
    End Try

    LogMessage("Application End.")

  End Sub

  Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
    ' Only a message is logged; the exception itself is not read.
    LogMessage("Application Error has occurred.")
  End Sub


End Class
