''' <summary>
''' Times a labeled operation: the constructor records the start and Finish records the end, then
''' calls WriteToConsole. WriteToConsole marks the category for runs of at least 100 ms or one
''' second, then indents it one space per level.
''' </summary>
Public Class TraceInfo

    Private m_start As Date
    Private m_end As Date
    Private m_label As String = ""

    Private m_category As String = ""

    Sub New(label_ As String, optional category_ As String = "")
        m_label = label_
        m_start = Now
        m_category = category_

    End Sub

    Sub Finish(indent_ As Integer)
        m_end = Now

        WriteToConsole(indent_)
    End Sub

    Sub WriteToConsole(indent_ As Integer)
        Dim ts_ As TimeSpan = m_end - m_start
        ' Checked before the 100 ms case, so a slow run gets only the one-second marker.
        If ts_.TotalMilliseconds >= 1000 Then
            m_category = "!!! OVER A SECOND !!! " & m_category

        ElseIf ts_.TotalMilliseconds >= 100 Then
            m_category = "### OVER 100 MS ### " & m_category

        End If

        While indent_ > 0
            m_category = " " & m_category
            indent_ = indent_ - 1
        End While

    End Sub

    ''' <summary>
    ''' Formats a duration, up to 500 ms as milliseconds and above that as seconds rounded to two
    ''' places; 1234 ms gives 1.23 secs.
    ''' </summary>
    Private Function GetRunTime(ts_ As TimeSpan) As String
        If ts_.TotalMilliseconds <= 500 Then
            Return String.Format("{0} ms", ts_.TotalMilliseconds)
        Else
            Return String.Format("{0} secs", Math.Round(ts_.TotalMilliseconds / 1000, 2))
        End If

    End Function

End Class
