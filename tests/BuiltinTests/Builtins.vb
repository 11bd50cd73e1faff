''' <summary>The installed fixture plus the [Xpress Object] rows ValidatePage needs for the role centre's parts, and a role centre for CLERK.</summary>
Public Class Builtins
    Inherits Installed

    Public Sub New()
        Dim rows As New List(Of String)
        For Each p As String In {"Hosts Part", "Secret Part"}
            rows.Add("Xpress Object|Type=PAGE|Name=" & p & "|Version=00002|Solution=System")
        Next
        'CLERK's role centre: two parts, of which CLERK may open only Hosts Part.
        rows.Add("Xpress Role|Code=HOME")
        rows.Add("Xpress User Role|Username=CLERK|Role=HOME")
        rows.Add("Xpress Role Home Part|Role=HOME|Part Caption=Secret|Home Part=Secret Part|Sort=1|Overridable=false")
        rows.Add("Xpress Role Home Part|Role=HOME|Part Caption=Hosts|Home Part=Hosts Part|Sort=2|Overridable=false")
        For Each p As String In {"VP$RoleCenterPage", "Hosts Part"}
            rows.Add("Xpress Security Line|Role=READER|ObjectType=PAGE|ObjectName=" & p & "|AllowSelect=true|AllowInsert=false|AllowModify=false|AllowDelete=false")
        Next
        Insert(String.Join(";", rows))
    End Sub

    ''' <summary>RecordSet through QueryHandler.</summary>
    Public Function List(ByVal table As String, ByVal view As String, Optional ByVal user As String = "SA", Optional ByVal sid As String = Nothing) As String
        Return Query("RecordSet", user, """table_"":""" & table & """,""view_"":""" & view & """,""reset_"":false,""calcfields_"":[],""groupFilters_"":[],""lookupCols_"":[],""group_"":false", sid)
    End Function

    ''' <summary>A RecordSetInfo as JSON whose record holds the given text fields.</summary>
    Public Shared Function Rec(ByVal table As String, ByVal ParamArray fields() As String) As String
        Dim f As String = String.Join(",", fields.Select(Function(x) "{""Name"":""" & x.Split("="c)(0) & """,""Type"":""Text"",""Caption"":"""",""Value"":""" & x.Split("="c)(1) & """}"))
        Return """rec_"":{""Table"":""" & table & """,""View"":"""",""Record"":{""Table"":""" & table & """,""NewRecord"":false,""Fields"":[" & f & "]}}"
    End Function

    ''' <summary>PageRunAction through QueryHandler.</summary>
    Public Function RunAction(ByVal page As String, ByVal action As String) As String
        Return Query("PageRunAction", "SA", """rec_"":{""Table"":"""",""NewRecord"":false,""Fields"":[]},""page_"":{""Name"":""" & page & """},""action_"":{""Name"":""" & action & """}")
    End Function

End Class

<CollectionDefinition("Builtins")>
Public Class BuiltinsCollection
    Implements ICollectionFixture(Of Builtins)
End Class
