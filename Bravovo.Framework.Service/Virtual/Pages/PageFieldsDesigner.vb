' Builds the list page "VP$PageFieldsDesigner" over "VT$PageFields", where a page's fields are
' edited, along with four line actions that reorder them. Those reorder actions are flagged as
' server actions and reach PageRunAction through HandleRequest, which passes arg1_ as the selected
' RecordInfo and arg2_ as the PageActionInfo. PageRunAction uses the Tables.Page source to load
' the page named in the row's PageName, finds the field whose Name matches the row, and moves it
' within page.Fields. Each branch stops after the first move it makes.
Imports Bravovo.Framework.InfoLayer

Namespace Virtual.Pages

    Public Class PageFieldsDesigner

        Private m_auth As AuthInfo
        Private m_service As New WebService

        Sub New(auth_ As AuthInfo)
            m_auth = auth_
            m_service.Auth = auth_
        End Sub

        Public Function HandleRequest(method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing)

            Select Case method_
                Case "PageFetch"
                    Return PageFetch()
                Case "PageRunAction"
                    Return PageRunAction(arg1_, arg2_)
            End Select

            Return Nothing

        End Function

        Private Function PageFetch() As PageInfo
            Dim page = New PageInfo
            page.Name = "VP$PageFieldsDesigner"
            page.Caption = "Fields"
            page.SourceID = "VT$PageFields"
            page.Type = "List"
            page.Icon = "mdi-textbox"
            page.LicensePart = "00002"
            page.InsertAllowed = True
            page.DeleteAllowed = True
            page.Options = "rowtemplate"

            Dim newAction = New PageActionInfo
            newAction.Name = "New Field"
            newAction.Type = "New"
            page.AddAction(newAction)

            Dim delAction = New PageActionInfo
            delAction.Name = "Delete Field"
            delAction.Type = "Delete"
            delAction.Options = "lineaction"
            page.AddAction(delAction)


            ' The options dialog is filtered by the row's PageName and Name, so it opens on
            ' exactly the selected field.
            BuiltinHelper.AddOpenPageAction(page, "Field Options", "mdi-textbox", "VP$FieldOptions", "WHERE(PageName=FIELD(PageName), Name=FIELD(Name))", True, True).Options = "dialog;lineaction"

            ' The action names are matched verbatim in PageRunAction, so renaming one here also
            ' needs the matching string there.
            BuiltinHelper.AddCustomAction(page, "Move to Start", "mdi-chevron-double-up", True, True, "lineaction").ServerAction = True
            BuiltinHelper.AddCustomAction(page, "Move Up", "mdi-chevron-up", True, True, "lineaction").ServerAction = True
            BuiltinHelper.AddCustomAction(page, "Move Down", "mdi-chevron-down", True, True, "lineaction").ServerAction = True
            BuiltinHelper.AddCustomAction(page, "Move to End", "mdi-chevron-double-down", True, True, "lineaction").ServerAction = True

            BuiltinHelper.AddTextField(page, "Name", "Name", True, 200, "", "", False).Options = "primary"
            BuiltinHelper.AddTextField(page, "Caption", "Caption", True, 200, "", "", False).Options = "secondary"
            BuiltinHelper.AddOptionField(page, "Type", "Type", True, 100, "").Options = "secondary"
            BuiltinHelper.AddBooleanField(page, "Editable", "Editable", True, 100, "")
            BuiltinHelper.AddIntegerField(page, "Width", "Width", True, 100, "", False)
            BuiltinHelper.AddTextField(page, "TabName", "Tab Name", True, 100, "", "", False)
            BuiltinHelper.AddBooleanField(page, "Hidden", "Hidden", True, 100, "")
            BuiltinHelper.AddBooleanField(page, "Mandatory", "Mandatory", True, 80, "")
            BuiltinHelper.AddTextField(page, "CustomControl", "CustomControl", True, 100, "", "", False)

            Return page
        End Function

        ''' <summary>
        ''' arg1_ must be a RecordInfo holding PageName and Name, and arg2_ must be a
        ''' PageActionInfo. The result is always the empty string.
        ''' </summary>
        Private Function PageRunAction(ByRef arg1_ As Object, ByRef arg2_ As Object) As String
            Dim record As RecordInfo = arg1_
            Dim action As PageActionInfo = arg2_

            Dim pageSource = New Tables.Page(m_auth)
            Dim page = pageSource.GetRecord(record.GetValue("PageName"))

            ' i tracks the position within the loop. The field at index 0 fails the check and the
            ' loop carries on. With fields [A,B,C], moving C (i=2) removes it and inserts it at 1,
            ' giving [A,C,B].
            If action.Name = "Move Up" Then
                Dim i As Integer

                For Each pageField As PageFieldInfo In page.Fields
                    If pageField.Name = record.GetValue("Name") And i <> 0 Then
                        page.Fields.RemoveAt(i)
                        page.Fields.Insert(i - 1, pageField)
                        ' Returning straight after the change leaves the For Each before it goes
                        ' on over the altered collection.
                        Return ""
                    End If

                    i += 1
                Next

            End If

            ' The last field fails the check. With [A,B,C], moving A (i=0) first removes it,
            ' leaving [B,C], then inserts it at 1, giving [B,A,C].
            If action.Name = "Move Down" Then
                Dim i As Integer

                For Each pageField As PageFieldInfo In page.Fields
                    If pageField.Name = record.GetValue("Name") And i < page.Fields.Count - 1 Then
                        page.Fields.RemoveAt(i)
                        page.Fields.Insert(i + 1, pageField)
                        Return ""
                    End If

                    i += 1
                Next

            End If


            ' Any field past index 0 moves to the front: with [A,B,C], moving C gives [C,A,B].
            If action.Name = "Move to Start" Then
                Dim i As Integer

                For Each pageField As PageFieldInfo In page.Fields
                    If pageField.Name = record.GetValue("Name") And i <> 0 Then
                        page.Fields.RemoveAt(i)
                        page.Fields.Insert(0, pageField)
                        Return ""
                    End If

                    i += 1
                Next

            End If

            ' The field is removed and appended at the end: with [A,B,C], moving A gives [B,C,A];
            ' a field already last is left alone.
            If action.Name = "Move to End" Then
                Dim i As Integer

                For Each pageField As PageFieldInfo In page.Fields
                    If pageField.Name = record.GetValue("Name") And i < page.Fields.Count - 1 Then
                        page.Fields.RemoveAt(i)
                        page.Fields.Add(pageField)
                        Return ""
                    End If

                    i += 1
                Next

            End If

            ' Unknown action names, or a field that is not found or cannot move, fall through to
            ' here.
            Return ""
        End Function

    End Class


End Namespace
