' Exposes the files in the application's Scripts\UI\CustomControls folder as a read-only virtual
' table named VT$CustomControl with a single Name column. HandleRequest routes a method name to
' one of three methods. TableFetch builds the schema. RecordInit passes that schema to
' BuiltinHelper.RecordInit. RecordSet lists the folder. Every call rebuilds the schema from
' scratch, so nothing is carried between requests.
Imports Bravovo.Framework.InfoLayer
Imports System.Collections.Generic
Imports System.IO
Imports System.Web

Namespace Virtual.Tables

    Public Class CustomControl

        Private m_auth As AuthInfo
        Private m_service As New WebService()

        Public Sub New(ByVal auth_ As AuthInfo)
            m_auth = auth_
            m_service.Auth = auth_
        End Sub

        ''' <summary>
        ''' Unknown method names fall through and return Nothing. Only arg1_ is passed on, and only
        ''' to RecordSet.
        ''' </summary>
        Public Function HandleRequest(ByVal method_ As String, Optional ByRef arg1_ As Object = Nothing, _
            Optional ByRef arg2_ As Object = Nothing, _
            Optional ByRef arg3_ As Object = Nothing) As Object

            Select Case method_
                Case "TableFetch"
                    Return TableFetch()
                Case "RecordInit"
                    Return RecordInit()
                Case "RecordSet"
                    Return RecordSet(arg1_)
            End Select

            Return Nothing

        End Function

        '// runtime: TableFetch
        Private Function TableFetch() As TableInfo
            Dim l_table As New TableInfo
            l_table.Name = "VT$CustomControl"
            l_table.LicensePart = "00002"

            l_table.TableKeys.Add(New TableKeyInfo("Name"))

            BuiltinHelper.AddTextField(l_table, "Name", "Name")

            Return l_table
        End Function

        '// runtime: RecordInit
        Private Function RecordInit() As RecordSetInfo
            Return BuiltinHelper.RecordInit(TableFetch())
        End Function

        '// runtime: RecordSet
        Private Function RecordSet(ByRef arg1_ As Object) As List(Of RecordInfo)
            Dim table_name_ As String = CType(arg1_, String)

            Dim result_records As New List(Of RecordInfo)

            Dim l_table As TableInfo = TableFetch()

            ' The path resolves against the physical root of the current HTTP request, so this
            ' needs a live HttpContext. Every file in the folder is listed, whatever its
            ' extension; only MOBILEWizard.js is left out.
            Dim controlsDirectory As DirectoryInfo = New DirectoryInfo(HttpContext.Current.Request.PhysicalApplicationPath + "Scripts\UI\CustomControls")
            For Each l_file As IO.FileInfo In controlsDirectory.GetFiles()
                If Not l_file.Name = "MOBILEWizard.js" Then
                    ' Replace drops every ".js" in the name, not just a trailing one. For example,
                    ' Grid.js gives the key "VT$CustomControl: Grid" and the Name "Grid". Records
                    ' are marked as existing rather than new.
                    Dim l_record As New RecordInfo("VT$CustomControl: " + l_file.Name.Replace(".js", ""))
                    l_record.NewRecord = False
                    BuiltinHelper.AddValue(l_record, l_table, "Name", l_file.Name.Replace(".js", ""))

                    result_records.Add(l_record)
                End If
            Next

            Return result_records
        End Function

    End Class

End Namespace
