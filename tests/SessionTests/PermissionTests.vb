''' <summary>Issue 6: what a non-owner with security lines and record security may do, and the owner.</summary>
<Collection("Installed")>
Public Class PermissionTests

    Private ReadOnly m_f As Installed

    Public Sub New(ByVal f As Installed)
        m_f = f
    End Sub

    ''' <summary>
    ''' RecordSet parameters for Xpress Hosts with no view and no grouping.
    ''' </summary>
    Private Const Hosts As String = """table_"":""Xpress Hosts"",""view_"":"""",""reset_"":false,""calcfields_"":[],""groupFilters_"":[],""lookupCols_"":[],""group_"":false"
    ''' <summary>
    ''' A new host record with ID 60, which CLERK's role is not allowed to insert.
    ''' </summary>
    Private Const NewHost As String = """rec_"":{""Table"":""Xpress Hosts"",""View"":"""",""Record"":{""Table"":""Xpress Hosts"",""NewRecord"":true,""Fields"":[{""Name"":""ID"",""Type"":""Integer"",""Caption"":"""",""Value"":60},{""Name"":""Host"",""Type"":""Text"",""Caption"":"""",""Value"":""clerk.example""}]}},""ignoreExisting_"":false"

    <Fact>
    Public Sub NonOwnerReadsNarrowedButMayNotInsert()
        Dim r As String = m_f.Query("RecordSet", "CLERK", Hosts)
        ' The record filter leaves only ID 1 visible.
        Assert.Contains("""RecID"":""Xpress Hosts: 1""", r)
        ' Record 2, added by AddClerk, falls outside the filter.
        Assert.DoesNotContain("second.example", r)
        Assert.Equal("true", m_f.Query("CanSelect", "CLERK", """type_"":""TABL"",""name_"":""Xpress Hosts"""))
        ' READER's line on Xpress Hosts allows select only.
        Assert.Equal("false", m_f.Query("CanInsert", "CLERK", """type_"":""TABL"",""name_"":""Xpress Hosts"""))
        Assert.Equal("{""Message"":""You do not have permission to insert into Table Xpress Hosts""}", m_f.Query("RecordInsert", "CLERK", NewHost))
    End Sub

    <Fact>
    Public Sub OwnerIsAllowedEverything()
        ' The owner's read is not narrowed, so record 2 appears.
        Assert.Contains("second.example", m_f.Query("RecordSet", "SA", Hosts))
        ' The owner gets "true" for each of the four checks, on a table that CLERK's role has no
        ' line for.
        For Each m As String In {"CanSelect", "CanInsert", "CanModify", "CanDelete"}
            Assert.Equal("true", m_f.Query(m, "SA", """type_"":""TABL"",""name_"":""Xpress Security Line"""))
        Next
    End Sub

End Class
