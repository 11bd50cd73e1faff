''' <summary>
''' One step of a batch: a record and what to do with it (INS, MOD or DEL), with the timestamp it was read at.
''' </summary>
<Serializable()>
Public Class RecordProcessInfo

    Public Property Record As RecordInfo
    Public Property Type As String
    Public Property Timestamp As Long

    Public Sub New(ByVal record_ As RecordInfo, ByVal type_ As String, ByVal timestamp_ As Long)
        Record = record_
        Type = type_
        Timestamp = timestamp_
    End Sub

End Class
