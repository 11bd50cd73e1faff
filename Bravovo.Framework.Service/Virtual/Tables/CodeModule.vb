' Presents code module definitions as the virtual table VT$CodeModule, with the string passed to
' HandleRequest choosing the operation. TableFetch rebuilds the schema on every call, and
' RecordInit and RecordSet both start from it. RecordSet and RecordModify find the module by its
' Name filter through GetRecord. GetRecord tries the per-instance code module cache before loading
' from the data layer, and caches what it loads. The WebService gets the same AuthInfo in the
' constructor, so its license, transaction and cache calls run under that authentication.
Option Strict Off
Imports Bravovo.Framework.DataLayer
Imports Bravovo.Framework.InfoLayer
Imports Microsoft.VisualBasic


Namespace Virtual.Tables
Public Class CodeModule
    Private m_auth As AuthInfo
    Private m_service As New WebService
    Public Sub New(ByVal auth_ As AuthInfo)
        m_auth = auth_
        m_service.Auth = auth_
    End Sub
    ''' <summary>
    ''' Any method name that no Case matches returns Nothing, and only arg1_ is ever passed on.
    ''' </summary>
    Public Function HandleRequest(ByVal method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing) As Object
        Select Case method_
            Case "TableFetch"
                Return TableFetch()
            Case "RecordInit"
                Return RecordInit()
            Case "RecordSet"
                Return RecordSet(arg1_)
            Case "RecordModify"
                Return RecordModify(arg1_)
        End Select
    End Function
    Private Function TableFetch() As TableInfo
        TableFetch = New TableInfo
        With TableFetch
            .Name = "VT$CodeModule"
            .LicensePart = "00002"
            .TableKeys.Add(New TableKeyInfo("Name"))

            BuiltinHelper.AddTextField(TableFetch, "Name", "Name")
            ' The string array gives LicensePart a lookup into VT$DevLicensePartInfo.
            ' FF$LicensePart below holds the part name that RecordSet derives from the license,
            ' and RecordModify never reads it.
            BuiltinHelper.AddTextField(TableFetch, "LicensePart", "License Part", New String() {"", "Name", "Name", "ID", "", "VT$DevLicensePartInfo", "Name"})
            BuiltinHelper.AddBooleanField(TableFetch, "Startup", "Startup")
            BuiltinHelper.AddTextField(TableFetch, "FF$LicensePart", "FF$LicensePart")
        End With
    End Function
    Private Function RecordInit() As RecordSetInfo
        RecordInit = BuiltinHelper.RecordInit(Me.TableFetch())
    End Function
    Private Function RecordSet(ByRef arg1_ As Object) As List(Of RecordInfo)
        Dim filter As String = arg1_

        'Creo la collection x il set record
        Dim records As New List(Of RecordInfo)

        Dim r As CodeModuleInfo = Me.GetRecord(InfoHelper.GetFilter("Name", filter))
        ' The developer check on the module's license part runs before the record is built, so if
        ' it throws, no record is returned.
        InfoHelper.CheckDeveloper(r.LicensePart, m_service.GetLicense, True)
        Dim xl As LicenseInfo = m_service.GetLicense
        Dim rec As New RecordInfo("VT$CodeModule: " & r.Name)
        rec.NewRecord = False
        Dim tbl As TableInfo = Me.TableFetch
        BuiltinHelper.AddValue(rec, tbl, "Name", r.Name)
        BuiltinHelper.AddValue(rec, tbl, "LicensePart", r.LicensePart)
        BuiltinHelper.AddValue(rec, tbl, "Startup", r.Startup)

        Dim licPartName As String = ""
        ' When GetPart returns Nothing for the module's part, FF$LicensePart is sent as an empty
        ' string.
        If xl.GetPart(r.LicensePart, False) IsNot Nothing Then
            licPartName = xl.GetPart(r.LicensePart, False).Name
        End If
        BuiltinHelper.AddValue(rec, tbl, "FF$LicensePart", licPartName)
        records.Add(rec)
        Return records
    End Function
    Private Function RecordModify(ByRef arg1_ As Object)
        Dim arg As RecordSetInfo = arg1_
        Dim c As CodeModuleInfo = Me.GetRecord(InfoHelper.GetFilter("Name", arg.View))
        ' Only LicensePart and Startup are written onto the object GetRecord returns, and Name
        ' stays as found. True is returned whenever no call throws.
        c.LicensePart = arg.GetValue("LicensePart")
        c.Startup = arg.GetValue("Startup")

        Return True
    End Function
    Public Function GetRecord(ByVal name_ As String) As CodeModuleInfo
        Try
            ' The cache is checked by instance and name first, and only a miss reaches the data
            ' layer.
            GetRecord = CacheHelper.CheckCacheForCodeModule(m_auth.Instance, name_, m_service.GetCodeModuleCache)
            If GetRecord Is Nothing Then
                GetRecord = DataHelper.GetCodeModule(name_, m_service.GetLicense, m_service.GetTransaction)
                CacheHelper.AddCodeModuleToCache(m_auth.Instance, GetRecord, m_service.GetCodeModuleCache)
            End If
        Catch ex As Exception
            ' A module with no stored definition yet gets a placeholder holding only the name, and
            ' it is cached. Any other error is raised.
            If DataHelper.SelectObjectBLOB(m_service.GetTransaction, "CODE", name_, True) <> "" Then Throw
            GetRecord = New CodeModuleInfo
            GetRecord.Name = name_
            CacheHelper.AddCodeModuleToCache(m_auth.Instance, GetRecord, m_service.GetCodeModuleCache)
        End Try
    End Function
End Class
End Namespace
