Imports System.Web
Imports Bravovo.Framework.InfoLayer
Imports Bravovo.Framework.InfoLayer.InfoHelper

Namespace Virtual.Tables
''' <summary>
''' Presents sessions kept in application state as the virtual table VT$UserSession. HandleRequest
''' routes a method name to the schema, an empty record set, a filtered list of sessions, or a
''' session kill.
''' </summary>
Public Class UserSession

  Private m_auth As AuthInfo
  Private m_service As WebService = New WebService()

  Public Sub New(ByVal auth_ As AuthInfo)
    Me.m_auth = auth_
    Me.m_service.Auth = auth_
  End Sub

  ''' <summary>
  ''' Unknown method names return Nothing. RecordSet takes arg1_ as filter text, and RecordDelete
  ''' takes arg1_ as the record and arg2_ as a filter.
  ''' </summary>
  Public Function HandleRequest(method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing)
    Select Case method_
      Case "TableFetch"
        Return TableFetch()
      Case "RecordInit"
        Return RecordInit()
      Case "RecordSet"
        Return RecordSet(arg1_)
      Case "RecordDelete"
        Return RecordDelete(arg1_, arg2_)
      Case Else
        Return Nothing
    End Select
  End Function

  ''' <summary>
  ''' Builds a fresh schema on every call. AuthID is both the table key and the primary key field,
  ''' and every column, including the time values, is declared as text.
  ''' </summary>
  Private Function TableFetch() As TableInfo

    Dim _tableInfo As TableInfo

    _tableInfo = New TableInfo
    _tableInfo.Name = "VT$UserSession"
    _tableInfo.LicensePart = "00002"

    _tableInfo.TableKeys.Add(New TableKeyInfo("AuthID"))

    BuiltinHelper.AddTextField(_tableInfo, "AuthID", "Auth ID").PrimaryKey = True
    BuiltinHelper.AddTextField(_tableInfo, "Username", "Username")
    BuiltinHelper.AddTextField(_tableInfo, "Instance", "Instance")
    BuiltinHelper.AddTextField(_tableInfo, "IdleTime", "Idle Time")
    BuiltinHelper.AddTextField(_tableInfo, "RequestTime", "Request Time")
    BuiltinHelper.AddTextField(_tableInfo, "LastRequest", "Last Request")

    Return _tableInfo

  End Function

  Private Function RecordInit() As RecordSetInfo
    Return BuiltinHelper.RecordInit(TableFetch())
  End Function

  Private Function RecordSet(ByVal arg1_) As List(Of RecordInfo)


    Dim _filter As String = arg1_
    If _filter Is Nothing Then _filter = ""
    Dim _results As List(Of RecordInfo) = New List(Of RecordInfo)

    Try

      Dim _userSession As AuthInfo
      Dim _tableInfo As TableInfo
      Dim _record As RecordInfo


      _tableInfo = Me.TableFetch

      ' Walks every application-state item by index. Items that cannot be read by the S_OBJECTS
      ' keys throw and are skipped by the empty Catch below, so only entries whose TYPE is
      ' SESSIONTYPE become records.
      For i As Integer = 0 To HttpContext.Current.Application.Count - 1

        Try

          If HttpContext.Current.Application(i)(S_OBJECTS.TYPE) = "SESSIONTYPE" Then

            ' The filter is matched as plain text: any filter containing <>PUBUSER hides sessions
            ' whose username is PUBUSER.
            If _filter.Contains("<>PUBUSER") Then
              If HttpContext.Current.Application(i)(S_OBJECTS.USERNAME) = "PUBUSER" Then
                Continue For
              End If
            End If

            ' When GetFilter yields an instance, sessions of other instances are skipped,
            ' comparing without regard to case.
            If GetFilter("Instance", _filter) <> "" Then
              If Not GetFilter("Instance", _filter).ToUpper = HttpContext.Current.Application(i)(S_OBJECTS.INSTANCE).ToString.ToUpper Then
                Continue For
              End If
            End If

            _record = New RecordInfo("VT$UserSession: " + HttpContext.Current.Application(i)(S_OBJECTS.SESSIONID).ToString())
            _record.NewRecord = False

            ' Only the session ID is set here, and it is all that GetIdleTime receives to work out
            ' the idle time.
            _userSession = New AuthInfo With {.SessionID = HttpContext.Current.Application(i)(S_OBJECTS.SESSIONID)}

            BuiltinHelper.AddValue(_record, _tableInfo, "AuthID", HttpContext.Current.Application(i)(S_OBJECTS.SESSIONID))
            BuiltinHelper.AddValue(_record, _tableInfo, "Username", HttpContext.Current.Application(i)(S_OBJECTS.USERNAME))
            BuiltinHelper.AddValue(_record, _tableInfo, "Instance", HttpContext.Current.Application(i)(S_OBJECTS.INSTANCE))
            BuiltinHelper.AddValue(_record, _tableInfo, "IdleTime", ApplicationHelper.GetIdleTime(_userSession))
            BuiltinHelper.AddValue(_record, _tableInfo, "LastRequest", HttpContext.Current.Application(i)(S_OBJECTS.LASTREQUEST))

            Try
              ' RequestTime is the milliseconds since the last request, as text: a request 1.5
              ' seconds ago gives "1500". It is 0 when no time is stored, and the exception
              ' message when the stored value cannot be read as a date.
              If HttpContext.Current.Application(i)(S_OBJECTS.LASTREQUEST_TIME) Is Nothing Then
                BuiltinHelper.AddValue(_record, _tableInfo, "RequestTime", 0)
              Else
                Dim myDate As Date = HttpContext.Current.Application(i)(S_OBJECTS.LASTREQUEST_TIME)
                Dim TimeDifference As TimeSpan = Now - myDate
                BuiltinHelper.AddValue(_record, _tableInfo, "RequestTime", TimeDifference.TotalMilliseconds.ToString)
              End If

            Catch _e As Exception
              BuiltinHelper.AddValue(_record, _tableInfo, "RequestTime", _e.Message)
            End Try


            _results.Add(_record)

          End If

        Catch ex As Exception

        End Try

      Next

    Catch ex As Exception

    End Try

    Return _results

  End Function

  ''' <summary>
  ''' Logs the kill, then disconnects the session through a new WebService whose auth carries the
  ''' record's AuthID and Username. Failures are swallowed, and True is returned in every case.
  ''' </summary>
  Private Function RecordDelete(arg1_, arg2_) As Boolean

    Dim _recordSet As RecordSetInfo = arg1_
    Dim _filter As String = arg2_
    Dim _authId As String = _recordSet.GetValue("AuthID")

    ApplicationHelper.DebugInfo(String.Format(GlobalLanguage("S_KILLINGSESSION"), _authId))

    Try

      Dim _service As WebService

      _service = New WebService
      _service.Auth = New AuthInfo With {.SessionID = _authId, .Username = _recordSet.GetValue("Username")}
      _service.MyMessage = "KILLSESSION"
      _service.Disconnect(False)

    Catch ex As Exception

    End Try

    Return True

  End Function

End Class
End Namespace
