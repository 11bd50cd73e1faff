''' <summary>
''' One group of the main menu (LoadMainMenu) and its items.
''' </summary>
<Serializable()>
Public Class MenuGroupInfo

    Public Property Name As String = ""
    Public Property Items As New List(Of MenuItemInfo)

    Public Sub New()
    End Sub

    Public Sub AddItem(ByVal item_ As MenuItemInfo)
        Items.Add(item_)
    End Sub

End Class

<Serializable()>
Public Class MenuItemInfo

    Public Property Type As String = ""
    Public Property ID As String = ""
    Public Property Name As String = ""
    Public Property Icon As String = ""
    Public Property Options As String = ""

    Public Sub New()
    End Sub

End Class
