''' <summary>
''' Keeps a private TraceInfo list; both trace calls do nothing.
''' </summary>
Public Module TraceHelper

  Private m_traces As New List(Of TraceInfo)

  Public Sub StartTrace(ByVal label_ As String, Optional ByVal category_ As String = "")
  End Sub

  Public Sub StopTrace()
  End Sub


End Module
