''' <summary>Issue 7: the object designer pages and the code module designer its Design action opens.</summary>
<Collection("Installed")>
Public Class ObjectDesignerTests

    Private ReadOnly m_f As Installed

    Public Sub New(ByVal f As Installed)
        m_f = f
    End Sub

    ''' <summary>
    ''' Returns the raw JSON of PageFetch for the page id, with cache_ set to false.
    ''' </summary>
    Private Function Fetch(ByVal page As String) As String
        Return m_f.Query("PageFetch", "SA", """id_"":""" & page & """,""cache_"":false")
    End Function

    <Fact>
    Public Sub ObjectDesignerListsObjectsAndOpensTheCodeModuleDesigner()
        Dim designer As String = Fetch("VP$ObjectDesigner")
        Assert.Contains("""SourceID"":""Xpress Object""", designer)
        Assert.Contains("VP$CodeModuleDesigner", designer)
        ' The customizer variant filters the object list to pages that are neither virtual nor
        ' protected.
        Assert.Contains("WHERE(Type=CONST(PAGE),Virtual=CONST(False),Protected=CONST(False))", Fetch("VP$ObjectDesignerCustomizer"))
        Dim code As String = Fetch("VP$CodeModuleDesigner")
        Assert.Contains("""SourceID"":""VT$CodeModule""", code)
        Assert.Contains("""Name"":""Save Code Module""", code)
        ' Listing TABL objects sorted by Type and ID must include the Xpress Hosts table, whose
        ' RecID joins the table name with the values TABL and Xpress Hosts.
        Dim rows As String = m_f.Query("RecordSet", "SA", """table_"":""Xpress Object"",""view_"":""SORTING(Type,ID) WHERE(Type=CONST(TABL))"",""reset_"":false,""calcfields_"":[],""groupFilters_"":[],""lookupCols_"":[],""group_"":false")
        Assert.Contains("""RecID"":""Xpress Object: TABL, Xpress Hosts""", rows)
    End Sub

End Class
