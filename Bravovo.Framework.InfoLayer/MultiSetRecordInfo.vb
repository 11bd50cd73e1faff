''' <summary>
''' Groups a table info, a recordset info and an untyped object into one serializable record, so the
''' contained values must be serializable too. The copy constructor takes all three property values
''' from another instance, the three-argument constructor sets them directly, and the empty
''' constructor leaves them at their defaults.
''' </summary>
<Serializable()> Public Class MultiSetRecordInfo

    Private _TableInfo As TableInfo
    Private _RecordSetInfo As RecordSetInfo
    Private _Obj As Object


    Public Sub New()
    End Sub

    Public Sub New(ByVal obj_ As MultiSetRecordInfo)
        TableInfo = obj_.TableInfo
        RecordSetInfo = obj_.RecordSetInfo
        Obj = obj_.Obj
    End Sub

    Public Sub New(ByVal tableinfo_ As TableInfo, ByVal recsetinfo_ As RecordSetInfo, ByVal obj_ As Object)
        TableInfo = tableinfo_
        RecordSetInfo = recsetinfo_
        Obj = obj_
    End Sub

    Public Property TableInfo() As TableInfo
        Get
            Return _TableInfo
        End Get
        Set(ByVal Value As TableInfo)
            _TableInfo = Value
        End Set
    End Property


    Public Property RecordSetInfo() As RecordSetInfo
        Get
            Return _RecordSetInfo
        End Get
        Set(ByVal Value As RecordSetInfo)
            _RecordSetInfo = Value
        End Set
    End Property

    Public Property Obj() As Object
        Get
            Return _Obj
        End Get
        Set(ByVal Value As Object)
            _Obj = Value
        End Set
    End Property


End Class
