''' <summary>
''' One line of a user's security: what may be done with one object (filled from [Xpress Security Line]).
''' </summary>
<Serializable()>
Public Class SecurityInfo

    Public Property Type As String = ""
    Public Property Name As String = ""
    Public Property CanSelect As Boolean = False
    Public Property CanInsert As Boolean = False
    Public Property CanUpdate As Boolean = False
    Public Property CanDelete As Boolean = False

End Class

''' <summary>
''' The kinds of permission InfoHelper checks against a SecurityInfo.
''' </summary>
Public Enum PermissionTypeInfo
    [Select] = 1
    Insert = 2
    Modify = 3
    Delete = 4
End Enum
