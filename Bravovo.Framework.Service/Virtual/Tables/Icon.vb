' Serves a read-only virtual table of action icons through the string-dispatched HandleRequest.
' TableFetch defines the schema, keyed on Name with Name and Image text fields, and RecordInit
' builds an empty record set from it. RecordSet either forwards the lookup to the table that
' ApplicationHelper.IconTableName names or builds records from the icon names held in
' GlobalWebSession.
Imports Bravovo.Framework.InfoLayer

Imports System.Collections.Generic

Namespace Virtual.Tables
Public Class Icon
    Private m_auth As AuthInfo
    Private m_service As New WebService

    Public Sub New(ByVal auth_ As AuthInfo)
        m_auth = auth_
        m_service.Auth = auth_
    End Sub

    ''' <summary>
    ''' Any method name other than the three listed returns Nothing.
    ''' </summary>
    Public Function HandleRequest(ByVal method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing) As Object
        Select Case method_
            Case "TableFetch"
                Return TableFetch()
            Case "RecordInit"
                Return RecordInit()
            Case "RecordSet"
                Return RecordSet(arg1_)
            Case Else
                Return Nothing
        End Select
    End Function

    'Service Interface Calls
    Private Function TableFetch() As TableInfo
        Dim icon As New TableInfo
        icon.Name = "VT$Icon"
        icon.LicensePart = "00002"
        icon.TableKeys.Add(New TableKeyInfo("Name"))
        AddTextField(icon, "Name", "Name")
        AddTextField(icon, "Image", "Image")
        Return icon
    End Function

    Private Function RecordInit() As RecordSetInfo
        Return BuiltinHelper.RecordInit(TableFetch())
    End Function

    Private Function RecordSet(ByRef arg1_ As Object) As List(Of RecordInfo)
        ' When the configured icon table is not this virtual one, the request is answered by that
        ' table through DataHelper.FindSet, using the service's transaction and license.
        If ApplicationHelper.IconTableName() <> "VT$Icon" Then
            Return DataLayer.DataHelper.FindSet(ApplicationHelper.IconTableName(), arg1_, m_service.GetTransaction(), m_service.GetLicense())
        End If
        Dim viewname As String = arg1_
        Dim records As New List(Of RecordInfo)

        'Get data
        Dim table As TableInfo = TableFetch()
        Dim searchFilter As String = InfoHelper.GetFilter("Name", viewname)
        ' Wildcards are removed so the filter becomes a plain substring, e.g. *arr* becomes arr.
        searchFilter = searchFilter.Replace("*", "")

        Dim imgName As String
        For Each value As String In GlobalWebSession(WebSessionItem.ACTION_ICON_NAMES)
            imgName = value
            ' Filters of two characters or fewer return no records at all.
            If Not imgName.Contains(searchFilter) Or searchFilter.Length <= 2 Then
                Continue For
            End If

            If Not imgName.Contains(searchFilter) And searchFilter <> "" Then
                Continue For
            End If

            ' The check runs before adding, so at most 200 records are returned.
            If records.Count = 200 Then Return records
            imgName = imgName.Replace(".png", "")
            ' A name that was only ".png" is empty after stripping and is skipped.
            If imgName = "" Then
                Continue For
            End If
            Dim record As New RecordInfo("VT$Icon: " + imgName)
            record.NewRecord = False
            AddValue(record, table, "Name", imgName)
            ' The Image value is an HTML img tag pointing at the icon under the application URL.
            AddValue(record, table, "Image", "<img src=""" + ApplicationHelper.GetURL + "Images/ActionIcons/" + imgName + ".png"" />")
            records.Add(record)
        Next
        Return records
    End Function

End Class
End Namespace
