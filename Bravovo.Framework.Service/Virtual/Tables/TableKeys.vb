' Lists and edits the key definitions of one table as rows of the virtual table VT$TableKeys.
' Every request names the table through a view string. GetRecord strips that string down to a bare
' table name and resolves it from the table cache or the data layer, using the WebService set up
' with the caller's AuthInfo. RecordSet returns one row per key in list order. Insert, modify and
' delete change the TableKeys list of the resolved TableInfo in place and return True, and this
' class makes no save call of its own.
Imports System.Data.SqlClient
Imports Bravovo.Framework.InfoLayer
Imports Bravovo.Framework.DataLayer
Imports Bravovo.Framework.LoggingLayer
Namespace Virtual.Tables
Public Class TableKeys
    Private m_auth As AuthInfo
    Private m_service As New WebService
    Public Sub New(ByVal auth_ As AuthInfo)
        Me.m_auth = auth_
        Me.m_service.Auth = auth_
    End Sub
    Public Function HandleRequest(ByVal method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing) As Object
        Select Case method_
            Case "TableFetch"
                Return Me.TableFetch()
            Case "RecordInit"
                Return Me.RecordInit()
            Case "RecordSet"
                Return Me.RecordSet(arg1_)
            Case "RecordInsert"
                Return Me.RecordInsert(arg1_)
            Case "RecordModify"
                Return Me.RecordModify(arg1_)
            Case "RecordDelete"
                Return Me.RecordDelete(arg1_)
        End Select
        Return Nothing
    End Function
    Private Function TableFetch() As TableInfo
        Dim ret_ As New TableInfo
        ret_.Name = "VT$TableKeys"
        ret_.LicensePart = "00002"
        ret_.TableKeys.Add(New TableKeyInfo("Columns"))
        ret_.AddTextField("Columns", "Columns")

        ret_.AddTextField("Included", "Included")
        ret_.AddBooleanField("Unique", "Unique")
        ret_.AddTextField("Sorting", "Sorting")
        ret_.AddTextField("FilterDef", "Filter").Options = "SkipSanitze"
        ret_.AddBooleanField("HideSort", "Hide from Sort")

        Return ret_
    End Function
    Private Function RecordInit() As RecordSetInfo
        Return BuiltinHelper.RecordInit(Me.TableFetch)
    End Function
    Private Function RecordSet(ByRef arg1_ As Object) As List(Of RecordInfo)
        Dim filter_ As String = arg1_
        Dim ret_ As New List(Of RecordInfo)
        ' The filter is passed to GetRecord as the view string, so it may still carry the
        ' TableName wrapper.
        Dim record_ As TableInfo = Me.GetRecord(filter_)
        Dim full_ = Me.TableFetch
        ' Rows follow the order of the TableKeys list, which is the same order that RecordModify
        ' and RecordDelete index by Position.
        For Each tkey_ In record_.TableKeys
            Dim r_ As New RecordInfo("VT$TableKeys: " & tkey_.Columns)
            r_.NewRecord = False
            BuiltinHelper.AddValue(r_, full_, "Columns", tkey_.Columns)

            BuiltinHelper.AddValue(r_, full_, "Included", tkey_.Included)
            BuiltinHelper.AddValue(r_, full_, "Unique", tkey_.Unique)
            BuiltinHelper.AddValue(r_, full_, "FilterDef", tkey_.Filter)
            BuiltinHelper.AddValue(r_, full_, "HideSort", tkey_.HideSort)
            BuiltinHelper.AddValue(r_, full_, "Sorting", tkey_.Sorting)
            ret_.Add(r_)
        Next
        Return ret_
    End Function
    Private Function RecordInsert(ByRef arg1_ As Object)
        Dim changes_ As RecordSetInfo = CType(arg1_, RecordSetInfo)
        Dim record_ As TableInfo = Me.GetRecord(changes_.View)
        ' Only Columns is taken from the new row. Included, Unique, the filter, sorting and
        ' HideSort keep whatever TableKeyInfo sets them to until a later modify.
        record_.TableKeys.Add(New TableKeyInfo(changes_.GetValue("Columns")))
        Return True
    End Function
    Private Function RecordModify(ByRef arg1_ As Object)
        Dim changes_ As RecordSetInfo = CType(arg1_, RecordSetInfo)
        Dim record_ As TableInfo = Me.GetRecord(changes_.View)
        ' Position is used as a zero-based index into TableKeys and must lie within the list,
        ' otherwise the indexer throws.
        record_.TableKeys(changes_.Position).Columns = changes_.GetValue("Columns")
        record_.TableKeys(changes_.Position).Included = changes_.GetValue("Included")
        record_.TableKeys(changes_.Position).Unique = changes_.GetValue("Unique")
        record_.TableKeys(changes_.Position).Filter = changes_.GetValue("FilterDef")
        record_.TableKeys(changes_.Position).HideSort = changes_.GetValue("HideSort")
        record_.TableKeys(changes_.Position).Sorting = changes_.GetValue("Sorting")
        Return True
    End Function
    Private Function RecordDelete(ByRef arg1_ As Object) As Boolean
        Dim changes_ As RecordSetInfo = CType(arg1_, RecordSetInfo)
        Dim record_ As TableInfo = Me.GetRecord(changes_.View)
        ' Removing a key shifts every later key down by one, so the positions of later rows
        ' change.
        record_.TableKeys.RemoveAt(changes_.Position)
        Return True
    End Function
    Private Function GetRecord(ByVal view_ As String) As TableInfo
        Dim ret_ As TableInfo
        ' Strips the view filter wrapper to leave the table name. For example,
        ' 'WHERE(TableName=CONST(Customer))' becomes 'Customer', and a bare name passes through
        ' unchanged.
        view_ = view_.Replace("WHERE(TableName=FILTER(", "").Replace("WHERE(TableName=CONST(", "").Replace("))", "")
        Try
            ' Unlike Table.GetRecord, this lookup skips the extension's built-in tables and goes
            ' straight from the cache to the data layer.
            ret_ = CacheHelper.CheckCacheForTable(Me.m_auth.Instance, view_, Me.m_service.GetTableCache)
            If ret_ Is Nothing Then
                ret_ = DataHelper.GetTable(view_, Me.m_service.GetLicense, Me.m_service.GetTransaction, False)
                CacheHelper.AddTableToCache(Me.m_auth.Instance, ret_, Me.m_service.GetTableCache)
            End If
        Catch ex_ As Exception
            ' Only a table with no stored definition yet starts as an empty one.
            If DataHelper.SelectObjectBLOB(Me.m_service.GetTransaction, "TABL", view_, True) <> "" Then Throw
            ret_ = New TableInfo
            ret_.Name = view_
            CacheHelper.AddTableToCache(Me.m_auth.Instance, ret_, Me.m_service.GetTableCache)
        End Try
        Return ret_
    End Function
End Class
End Namespace
