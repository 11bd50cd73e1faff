''' <summary>The endpoint the tests install as EndPoint.Hello.dll: q/?e=Hello&amp;m=...</summary>
Public Class Main

    ''' <summary>
    ''' Shared, so the count is kept across every instance of Main in the process, not per object;
    ''' Ping adds to it and Pings reads it.
    ''' </summary>
    Private Shared s_pings As Integer

    Public Sub New(ByVal session_ As Object(), ByVal settings_ As Object)
    End Sub

    Public Function Greet(ByVal name As String, ByVal times As Integer) As String
        ' Greet("Ann", 2) returns "Hello Ann Hello Ann"; times 0 gives an empty string, and a
        ' negative times makes Enumerable.Repeat throw ArgumentOutOfRangeException.
        Return String.Join(" ", Enumerable.Repeat("Hello " & name, times))
    End Function

    Public Sub Ping()
        s_pings += 1
    End Sub

    Public Function Pings() As Integer
        Return s_pings
    End Function

    Public Function Held(ByVal set_ As Bravovo.Framework.InfoLayer.MultiSetRecordInfo) As Object
        Return set_.Obj
    End Function

    'The calendar URLHandler asks for at CALENDAR_URL: /<instance>/Calendar/Tasks/<id>.ics
    Public Function TasksCalendar(ByVal id As Integer, ByVal instance As String) As String
        ' For id 7 and instance "Main" the middle line reads "X-WR-CALNAME:Main 7"; the three
        ' lines are joined with CRLF.
        Return "BEGIN:VCALENDAR" & vbCrLf & "X-WR-CALNAME:" & instance & " " & id & vbCrLf & "END:VCALENDAR"
    End Function

End Class

''' <summary>A plugin for q/?m=ExecutePlugin: built with the caller's auth.</summary>
Public Class Plugin

    Private ReadOnly m_auth As Object

    Public Sub New(ByVal auth_ As Object, ByVal session_ As Object())
        m_auth = auth_
    End Sub

    Public Function Echo(ByVal text_ As String) As String
        ' m_auth is typed Object, so Username is resolved by late binding only when Echo runs.
        Return m_auth.Username & ": " & text_
    End Function

End Class
