Imports Bravovo.Framework.InfoLayer

''' <summary>
''' Sorts PageTabInfo objects by their Sort number.
''' </summary>
Public Class PageTabComparer
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Return CType(x, PageTabInfo).Sort.CompareTo(CType(y, PageTabInfo).Sort)
    End Function

End Class
