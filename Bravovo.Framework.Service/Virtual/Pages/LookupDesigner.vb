' Builds the card page "VP$LookupDesigner" over the same "VT$Columns" source as the column list,
' exposing the lookup settings of one column. ColumnDesigner opens it as a dialog through its
' "Lookup Details" action, filtered by TableName and Name, so the card always shows a single
' column record. HandleRequest answers only "PageFetch"; any other method name returns Nothing.
Imports Bravovo.Framework.InfoLayer

Namespace Virtual.Pages

    Public Class LookupDesigner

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
            End Select

            Return Nothing

        End Function

        ''' <summary>
        ''' The page sets no InsertAllowed or DeleteAllowed and adds no actions, so it offers only
        ''' the fields below.
        ''' </summary>
        Private Function PageFetch() As PageInfo
            Dim page = New PageInfo
            page.Name = "VP$LookupDesigner"
            page.Caption = "Lookup Designer"
            page.SourceID = "VT$Columns"
            page.Type = "Card"
            page.Icon = "mdi-table-search"
            page.LicensePart = "00002"

            ' Name is the only field here whose fourth argument is False; every lookup field after
            ' it passes True.
            BuiltinHelper.AddTextField(page, "Name", "Name", False, 100, "", "", False)
            BuiltinHelper.AddTextField(page, "LookupTable", "Lookup Table", True, 100, "", "", False)
            BuiltinHelper.AddTextField(page, "LookupField", "Lookup Field", True, 100, "", "", False)
            BuiltinHelper.AddTextField(page, "LookupDisplayField", "Lookup Display", True, 100, "", "", False)
            BuiltinHelper.AddTextField(page, "LookupColumns", "Lookup Columns", True, 100, "", "", False)
            BuiltinHelper.AddTextField(page, "LookupColumnCaptions", "Lookup Captions", True, 100, "", "", False)
            BuiltinHelper.AddTextField(page, "LookupFilters", "Lookup View", True, 100, "", "", False)
            BuiltinHelper.AddTextField(page, "LookupCategoryField", "Lookup Category", True, 100, "", "", False)
            BuiltinHelper.AddTextField(page, "LookupAdvanced", "Lookup Advanced Page", True, 100, "", "", False)
            BuiltinHelper.AddTextField(page, "Options", "Options", True, 100, "", "", False)


            Return page
        End Function

    End Class

End Namespace
