' Runs a text search configured by records in the "Xpress Global Search Setup" record set, and
' returns one entry for each matching row of each configured table. Each setup record names a
' table, a page, an optional view, the fields to search and up to four merge fields. Search reads
' that table's rows through the view and keeps the rows where any search field contains the search
' text. For each match it fills the caption and click templates with the merge values.
' OfflineRecord is a separate serializable holder for a record id and a list of object arrays.
Imports Bravovo.Framework.InfoLayer

Public Class GlobalSearchHelper

    ''' <summary>
    ''' The class has only shared members, so a private constructor keeps callers from creating
    ''' instances.
    ''' </summary>
    Private Sub New()
        'do not allow
    End Sub

    ''' <summary>
    ''' search_ must not be Nothing, because its Length is read. An empty string returns an empty
    ''' list before any setup records are read.
    ''' </summary>
    Public Shared Function Search(ByVal auth_ As AuthInfo, ByVal search_ As String) As List(Of Object)
        Dim service = ApplicationHelper.LoadExtension(auth_)

        Dim data As New DataLayer.RecordData(service.GetTransaction, service.GetLicense)
        Dim recset As New RecordSetInfo("Xpress Global Search Setup")

        Dim results As New List(Of Object)


        If search_.Length = 0 Then Return results

        ' Setup records come back ordered by Solution and then Sort. Results are appended in that
        ' order, then in the row order that RecordSet returns.
        recset.View = "SORTING(Solution,Sort)"

        Dim recs = data.FindSet(recset)
        For Each rec In recs
            ' A failure inside one setup record is caught silently. Examples are an unknown table
            ' or page, or a Caption of Nothing reaching Replace. The failure skips the rest of
            ' that record's rows, and matches already added are kept.
            Try
                Dim table As TableInfo = service.TableFetch(rec.GetValue("Table Name"), True)
                Dim page As PageInfo = service.PageFetch(rec.GetValue("Page Name"), True)
                Dim strView As String
                Dim parts As String() = Nothing

                strView = rec.GetValue("Table View")
                ' A missing view becomes an empty string before ViewSubstitute is called, so the
                ' substitution always receives a string.
                If strView Is Nothing Then strView = ""
                strView = ApplicationHelper.ViewSubstitute(auth_, strView)


                ' When "Fields to Search" is Nothing, this list stays empty and parts stays
                ' Nothing. Rows are still fetched, but none can match.
                Dim list_fields As New ArrayList

                If rec.GetValue("Fields to Search") IsNot Nothing Then

                    ' parts keeps the raw comma-separated entries, and those raw entries are the
                    ' names read from each row later. list_fields gets copies with "FF$" removed.
                    ' For example, "FF$Name,City" requests Name and City but reads "FF$Name" and
                    ' "City".
                    parts = rec.GetValue("Fields to Search").split(",")

                    For Each f In parts
                        list_fields.Add(f.Replace("FF$", ""))
                    Next

                    If rec.GetValue("Merge Field 1") IsNot Nothing Then list_fields.Add(rec.GetValue("Merge Field 1").Replace("FF$", ""))
                    If rec.GetValue("Merge Field 2") IsNot Nothing Then list_fields.Add(rec.GetValue("Merge Field 2").Replace("FF$", ""))
                    If rec.GetValue("Merge Field 3") IsNot Nothing Then list_fields.Add(rec.GetValue("Merge Field 3").Replace("FF$", ""))
                    If rec.GetValue("Merge Field 4") IsNot Nothing Then list_fields.Add(rec.GetValue("Merge Field 4").Replace("FF$", ""))


                    ' Primary-key columns are added to the requested fields. ArrayList allows
                    ' duplicates, so a key that is also a search or merge field is listed twice.
                    For Each col In table.Columns
                        If col.PrimaryKey Then
                            list_fields.Add(col.Name)
                        End If
                    Next
                End If


                Dim recs2 As List(Of RecordInfo) = service.RecordSet(rec.GetValue("Table Name"), strView, False, New ArrayList, New ArrayList, list_fields, False)

                For Each rec2 In recs2
                    Dim bMatch As Boolean = False
                    ' The matching is case-insensitive because both sides are lowercased. Nothing
                    ' values are skipped, and the loop stops at the first field that contains the
                    ' text. For example, searching "SMI" matches a field holding "John Smith".
                    If parts IsNot Nothing Then
                        For Each p In parts
                            Dim val = rec2.GetValue(p)
                            If val IsNot Nothing Then
                                If val.ToString.ToLower.Contains(search_.ToLower) Then
                                    bMatch = True
                                    Exit For
                                End If
                            End If
                        Next

                    End If

                    If bMatch Then
                        Dim recfilter = data.GetRecFilter(rec2, table)
                        Dim strCaption As String = rec.GetValue("Caption")
                        Dim strClick As String = rec.GetValue("On Click")
                        Dim strMerge1 As String = ""
                        Dim strMerge2 As String = ""
                        Dim strMerge3 As String = ""
                        Dim strMerge4 As String = ""

                        ' A merge value that is a Date is formatted as day/month/year. Any other
                        ' value uses ToString, and a missing value leaves "". The row is read with
                        ' the unstripped merge field name.
                        If rec.GetValue("Merge Field 1") IsNot Nothing Then
                            Dim mergeval = rec2.GetValue(rec.GetValue("Merge Field 1"))
                            If mergeval IsNot Nothing Then
                                If TypeOf (mergeval) Is Date Then
                                    strMerge1 = CDate(mergeval).ToString("dd/MM/yyyy")
                                Else
                                    strMerge1 = mergeval.ToString
                                End If
                            End If
                        End If

                        If rec.GetValue("Merge Field 2") IsNot Nothing Then
                            Dim mergeval = rec2.GetValue(rec.GetValue("Merge Field 2"))
                            If mergeval IsNot Nothing Then
                                If mergeval IsNot Nothing Then
                                    If TypeOf (mergeval) Is Date Then
                                        strMerge2 = CDate(mergeval).ToString("dd/MM/yyyy")
                                    Else
                                        strMerge2 = mergeval.ToString
                                    End If
                                End If
                            End If
                        End If

                        If rec.GetValue("Merge Field 3") IsNot Nothing Then
                            Dim mergeval = rec2.GetValue(rec.GetValue("Merge Field 3"))
                            If mergeval IsNot Nothing Then
                                If mergeval IsNot Nothing Then
                                    If TypeOf (mergeval) Is Date Then
                                        strMerge3 = CDate(mergeval).ToString("dd/MM/yyyy")
                                    Else
                                        strMerge3 = mergeval.ToString
                                    End If
                                End If
                            End If
                        End If

                        If rec.GetValue("Merge Field 4") IsNot Nothing Then
                            Dim mergeval = rec2.GetValue(rec.GetValue("Merge Field 4"))
                            If mergeval IsNot Nothing Then
                                If mergeval IsNot Nothing Then
                                    If TypeOf (mergeval) Is Date Then
                                        strMerge4 = CDate(mergeval).ToString("dd/MM/yyyy")
                                    Else
                                        strMerge4 = mergeval.ToString
                                    End If
                                End If
                            End If
                        End If

                        ' Placeholders {0} to {3} take merge values 1 to 4. A placeholder whose
                        ' merge field is unset becomes an empty string.
                        strCaption = strCaption.Replace("{0}", strMerge1)
                        strCaption = strCaption.Replace("{1}", strMerge2)
                        strCaption = strCaption.Replace("{2}", strMerge3)
                        strCaption = strCaption.Replace("{3}", strMerge4)

                        ' The click text is optional. If it is unset, it stays Nothing in the
                        ' result.
                        If strClick IsNot Nothing Then
                            strClick = strClick.Replace("{0}", strMerge1)
                            strClick = strClick.Replace("{1}", strMerge2)
                            strClick = strClick.Replace("{2}", strMerge3)
                            strClick = strClick.Replace("{3}", strMerge4)
                        End If

                        ' Each result is an object array with five entries. They are the caption,
                        ' the record filter, the setup Icon passed with the page's Icon to
                        ' InfoHelper.DefaultValue, the page name, and the click text.
                        results.Add({strCaption, recfilter, InfoHelper.DefaultValue(rec.GetValue("Icon"), page.Icon), page.Name, strClick})
                    End If
                Next

            Catch
            End Try

        Next

        Return results

    End Function

End Class


''' <summary>
''' A serializable container for a record id plus its field entries.
''' </summary>
<Serializable()>
Public Class OfflineRecord

    Private _RecID As String
    ''' <summary>
    ''' Each element is an Object array. Its layout is decided by whoever fills it.
    ''' </summary>
    Private _Fields As List(Of Object())

    Public Sub New()
        ' New instances start with an empty list rather than Nothing. The setter can still replace
        ' it with any list, including Nothing.
        Fields = New List(Of Object())
    End Sub

    Public Property RecID() As String
        Get
            Return _RecID
        End Get
        Set(ByVal value As String)
            _RecID = value
        End Set
    End Property

    Public Property Fields() As List(Of Object())
        Get
            Return _Fields
        End Get
        Set(ByVal value As List(Of Object()))
            _Fields = value
        End Set
    End Property


End Class
