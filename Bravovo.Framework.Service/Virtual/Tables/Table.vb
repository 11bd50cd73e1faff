' Presents one table definition at a time as an editable row of the virtual table VT$Table, backed
' by the TableInfo objects that GetRecord resolves. Each request loads the extension for the
' caller's AuthInfo, which supplies the license, the transaction and the table cache. RecordSet
' resolves the named table, checks the caller's developer rights against its license part and
' returns a single row. RecordModify writes the edited values onto the resolved TableInfo and
' returns True. Any unlisted method name returns Nothing.
Imports System.Data.SqlClient
Imports Bravovo.Framework.InfoLayer
Imports Bravovo.Framework.DataLayer
Imports Bravovo.Framework.LoggingLayer
Namespace Virtual.Tables
Public Class Table
    Private m_auth As AuthInfo
    Public Sub New(ByVal auth_ As AuthInfo)
        Me.m_auth = auth_
    End Sub
    Public Function HandleRequest(ByVal method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing) As Object
        Select Case method_
            Case "TableFetch"
                Return Me.TableFetch()
            Case "RecordInit"
                Return Me.RecordInit()
            Case "RecordSet"
                Return Me.RecordSet(arg1_)
            Case "RecordModify"
                Return Me.RecordModify(arg1_)
        End Select
        Return Nothing
    End Function
    Private Function TableFetch() As TableInfo
        Dim ret_ As New TableInfo
        ret_.Name = "VT$Table"
        ret_.LicensePart = "00002"
        ret_.TableKeys.Add(New TableKeyInfo("Name"))
        ret_.AddTextField("Name", "Name")
        ' The extra arguments refer this field to the VT$DevLicensePartInfo table and its Name
        ' column.
        ret_.AddTextField("LicensePart", "License Part", "", "Name", "Name", "ID", "", "VT$DevLicensePartInfo", "Name")

        Dim linkedView_ As ColumnInfo = ret_.AddTextField("LinkedView", "Linked View")
        ' The column size is raised to 100000 and the skipsanitize option is set, so that long
        ' linked-view text fits in the column.
        linkedView_.Size = 100000
        linkedView_.Options = "skipsanitize"

        ' FF$LicensePart is a display-only companion field: RecordSet fills it with the license
        ' part's name, and RecordModify never reads it back.
        ret_.AddTextField("FF$LicensePart", "FF$LicensePart")
        ret_.AddBooleanField("DelayIns", "Delay Insert")

        ret_.AddTextField("Options", "Options").Options = "SkipSanitze"
        Return ret_
    End Function
    Private Function RecordInit() As RecordSetInfo
        Return BuiltinHelper.RecordInit(Me.TableFetch)
    End Function
    Private Function RecordSet(ByRef arg1_ As Object) As List(Of RecordInfo)
        Dim filter_ As String = arg1_
        Dim ret_ As New List(Of RecordInfo)
        Dim ext_ = ApplicationHelper.LoadExtension(Me.m_auth)

        Dim record_ As TableInfo = Me.GetRecord(InfoHelper.GetFilter("Name", filter_))
        ' The developer check runs before any row is built and compares the table's license part
        ' against the loaded license.
        InfoHelper.CheckDeveloper(record_.LicensePart, ext_.GetLicense, True)
        Dim lic_ As LicenseInfo = ext_.GetLicense
        Dim r_ As New RecordInfo("VT$Table: " & record_.Name)
        r_.NewRecord = False
        Dim full_ = Me.TableFetch

        BuiltinHelper.AddValue(r_, full_, "Name", record_.Name)
        BuiltinHelper.AddValue(r_, full_, "LicensePart", record_.LicensePart)
        BuiltinHelper.AddValue(r_, full_, "LinkedView", record_.LinkedView)
        Dim license_part_ As String = ""
        ' GetPart is called with False as its second argument and may return Nothing. In that case
        ' FF$LicensePart is left as an empty string.
        If lic_.GetPart(record_.LicensePart, False) IsNot Nothing Then
            license_part_ = lic_.GetPart(record_.LicensePart, False).Name
        End If
        BuiltinHelper.AddValue(r_, full_, "FF$LicensePart", license_part_)
        BuiltinHelper.AddValue(r_, full_, "DelayIns", record_.DelayInsert)

        BuiltinHelper.AddValue(r_, full_, "Options", record_.Options)
        ret_.Add(r_)
        Return ret_
    End Function
    Private Function RecordModify(ByRef arg1_ As Object)
        Dim changes_ As RecordSetInfo = CType(arg1_, RecordSetInfo)
        ' changes_.View names the table, and Name itself is never changed. The edits are applied
        ' only to the TableInfo that GetRecord returns, and this method makes no further save
        ' call.
        Dim record_ As TableInfo = Me.GetRecord(InfoHelper.GetFilter("Name", changes_.View))
        record_.LicensePart = changes_.GetValue("LicensePart")
        record_.LinkedView = changes_.GetValue("LinkedView")
        record_.DelayInsert = changes_.GetValue("DelayIns")
        record_.Options = changes_.GetValue("Options")
        Return True
    End Function
    ''' <summary>
    ''' Lookup order is the cache, then the extension's built-in tables, then the data layer. Only
    ''' data-layer results are added to the cache here. A table with no stored definition yet yields
    ''' an empty definition carrying just the name, and that placeholder is cached as well; any other
    ''' error is raised.
    ''' </summary>
    Public Function GetRecord(ByVal name_ As String) As TableInfo
        Dim ret_ As TableInfo
        Dim ext_ = ApplicationHelper.LoadExtension(Me.m_auth)
        Try
            ' Cache lookups and additions are scoped by the caller's Instance.
            ret_ = CacheHelper.CheckCacheForTable(Me.m_auth.Instance, name_, ext_.GetTableCache())
            If ret_ Is Nothing Then
                Dim builtIn_ As TableInfo = ext_.HandleBuiltIn(name_, "TableFetch")
                If builtIn_ IsNot Nothing Then
                    ret_ = builtIn_
                Else
                    ret_ = DataHelper.GetTable(name_, ext_.GetLicense, ext_.GetTransaction, False)
                    CacheHelper.AddTableToCache(Me.m_auth.Instance, ret_, ext_.GetTableCache)
                End If
            End If
        Catch ex_ As Exception
            If DataHelper.SelectObjectBLOB(ext_.GetTransaction, "TABL", name_, True) <> "" Then Throw
            ret_ = New TableInfo
            ret_.Name = name_
            CacheHelper.AddTableToCache(Me.m_auth.Instance, ret_, ext_.GetTableCache)
        End Try
        Return ret_
    End Function
End Class
End Namespace
