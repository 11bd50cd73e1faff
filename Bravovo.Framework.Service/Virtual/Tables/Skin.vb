' Lists the skin folders under the application's Skins directory as the read-only virtual table
' VT$Skin, with Name and Preview columns. HandleRequest dispatches to TableFetch for the schema,
' RecordInit for a record set built on it, or RecordSet for the rows. RecordSet reads each
' folder's skin.css and turns the declarations of its widget header rule into a small HTML swatch.
' The schema is rebuilt on every call, and no state is shared between requests.
Imports System.Collections.Generic
Imports Bravovo.Framework.InfoLayer
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web

Namespace Virtual.Tables

    Public Class Skin

        Private m_auth As AuthInfo
        Private m_service As New WebService()

        Public Sub New(ByVal auth_ As AuthInfo)
            m_auth = auth_
            m_service.Auth = auth_
        End Sub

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
            l_table.Name = "VT$Skin"
            l_table.LicensePart = "00002"

            l_table.TableKeys.Add(New TableKeyInfo("Name"))

            BuiltinHelper.AddTextField(l_table, "Name", "Name")
            BuiltinHelper.AddTextField(l_table, "Preview", "Preview")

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

            ' The path resolves against the current request's physical application path, so a live
            ' HttpContext is required. Subfolders whose names begin with lowercase "mobile" are
            ' skipped, because StartsWith here is case-sensitive.
            Dim skinFolders As DirectoryInfo = New DirectoryInfo(HttpContext.Current.Request.PhysicalApplicationPath + "Skins")
            For Each skinFolder As DirectoryInfo In skinFolders.GetDirectories()
                If (Not skinFolder.Name.StartsWith("mobile")) Then
                    Dim preview As String = "No preview"
                    Dim skinFile As String = FileHelper.ReadTextFile(skinFolder.FullName + "/skin.css")

                    Dim r As Regex

                    ' The leading dot in the pattern is unescaped and matches any character. The
                    ' rule must have exactly one space before its brace. Also, .*? stops at the
                    ' first closing brace and does not cross a line break, so only a one-line rule
                    ' body is captured. For example, .ui-widget-header {color: #fff;} gives group
                    ' 1 "color: #fff;".
                    r = New Regex(".ui-widget-header \{(.*?)\}")
                    Dim m As MatchCollection = r.Matches(skinFile)

                    If (m.Count > 0) Then
                        ' Only the first match is used. Its declarations become the inline style,
                        ' and background-image: none is appended after them so it overrides any
                        ' image they set. With the example above, the preview becomes <div
                        ' style='width: 100px; height: 15px; color: #fff; background-image:
                        ' none;'></div>.
                        preview = "<div style='width: 100px; height: 15px; " + m(0).Groups(1).Value + " background-image: none;'></div>"
                        ' Any %SERVERADDRESS% placeholder in the copied declarations is replaced
                        ' with the value of ApplicationHelper.GetURL(). Folders with no matching
                        ' rule keep the text "No preview".
                        preview = preview.Replace("%SERVERADDRESS%", ApplicationHelper.GetURL())
                    End If

                    Dim l_record As New RecordInfo("VT$Skin: " + skinFolder.Name)
                    l_record.NewRecord = False
                    BuiltinHelper.AddValue(l_record, l_table, "Name", skinFolder.Name)
                    BuiltinHelper.AddValue(l_record, l_table, "Preview", preview)

                    result_records.Add(l_record)
                End If
            Next


            Return result_records
        End Function

    End Class

End Namespace
