' Serves a fixed catalogue of CSS font names as the read-only virtual table VT$Font, with Name,
' Preview and Group columns. HandleRequest dispatches to TableFetch for the schema, RecordInit for
' a record set built on it, or RecordSet for the rows. RecordSet walks six hard-coded lists in
' turn: sans-serif, serif, monospace, fantasy, script and full font-family stacks. Each entry
' becomes one record holding its name, an HTML preview snippet and its group label, so rows come
' back in list order. Nothing is read from disk or kept between calls.
Imports System.Collections.Generic
Imports Bravovo.Framework.InfoLayer

Namespace Virtual.Tables

    Public Class Font

        Private m_auth As AuthInfo
        Private m_service As New WebService()

        Public Sub New(ByVal auth_ As AuthInfo)
            m_auth = auth_
            m_service.Auth = auth_
        End Sub

        ''' <summary>
        ''' Any other method name returns Nothing. arg2_ and arg3_ are accepted but never passed on.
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
            l_table.Name = "VT$Font"
            l_table.LicensePart = "00002"

            ' Name is declared as the key, and RecordSet also builds each record key from the same
            ' name string.
            l_table.TableKeys.Add(New TableKeyInfo("Name"))

            BuiltinHelper.AddTextField(l_table, "Name", "Name")
            BuiltinHelper.AddTextField(l_table, "Preview", "Preview")
            BuiltinHelper.AddTextField(l_table, "Group", "Group")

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

            '// render preview
            Dim fontSample As String = "<div style='width: 100px; height: 15px; font-family: {0}; font-size: 10pt'>Preview</div>"

            ' //sans-serif
            Dim sansFonts As List(Of String) = New List(Of String)
            ' Most multi-word names are written in square brackets. The brackets stay in the Name
            ' value and the record key, and only the Preview swaps them for CSS double quotes.
            sansFonts.Add("Arial")
            sansFonts.Add("[Arial Black]")
            sansFonts.Add("[Arial Narrow]")
            sansFonts.Add("[Arial Rounded MT Bold]")
            sansFonts.Add("[Avant Garde]")
            sansFonts.Add("Calibri")
            sansFonts.Add("Candara")
            sansFonts.Add("[Century Gothic]")
            sansFonts.Add("[Franklin Gothic Medium]")
            sansFonts.Add("Futura")
            sansFonts.Add("Geneva")
            sansFonts.Add("[Gill Sans]")
            sansFonts.Add("Helvetica")
            sansFonts.Add("Impact")
            sansFonts.Add("[Lucida Grande]")
            sansFonts.Add("Optima")
            sansFonts.Add("Segoe UI")
            sansFonts.Add("Tahoma")
            sansFonts.Add("[Trebuchet MS]")
            sansFonts.Add("Verdana")

            ' Each font becomes one record marked as existing rather than new. Its key is
            ' "VT$Font: " plus the name as written, brackets included, for example "VT$Font:
            ' [Arial Black]".
            For Each fontName As String In sansFonts
                Dim l_record As New RecordInfo("VT$Font: " + fontName)
                l_record.NewRecord = False
                BuiltinHelper.AddValue(l_record, l_table, "Name", fontName)
                ' The font name fills the {0} slot of fontSample after each bracket is replaced by
                ' a double quote. Because the style attribute is single-quoted, the inserted
                ' quotes stay inside it. For example, [Arial Black] yields font-family: "Arial
                ' Black"; in the div, while Arial is inserted as is.
                BuiltinHelper.AddValue(l_record, l_table, "Preview", String.Format(fontSample, fontName.Replace("[", """").Replace("]", """")))
                BuiltinHelper.AddValue(l_record, l_table, "Group", "Sans-Serif")

                result_records.Add(l_record)
            Next

            '// serif
            Dim serifFonts As List(Of String) = New List(Of String)
            ' Serif entries get the same record shape as the sans-serif loop, differing only in
            ' the Group value "Serif".
            serifFonts.Add("[Big Caslon]")
            serifFonts.Add("[Bodoni MT]")
            serifFonts.Add("[Book Antiqua]")
            serifFonts.Add("[Calisto MT]")
            serifFonts.Add("Cambria")
            serifFonts.Add("Didot")
            serifFonts.Add("Garamond")
            serifFonts.Add("Georgia")
            serifFonts.Add("[Goudy Old Style]")
            serifFonts.Add("[Hoefler Text]")
            serifFonts.Add("[Lucida Bright]")
            serifFonts.Add("Palatino")
            serifFonts.Add("Perpetua")
            serifFonts.Add("Rockwell")
            serifFonts.Add("[Rockwell Extra Bold]")
            serifFonts.Add("Baskerville")
            serifFonts.Add("[Time New Roman]")


            For Each fontName As String In serifFonts
                Dim l_record As New RecordInfo("VT$Font: " + fontName)
                l_record.NewRecord = False
                BuiltinHelper.AddValue(l_record, l_table, "Name", fontName)
                BuiltinHelper.AddValue(l_record, l_table, "Preview", String.Format(fontSample, fontName.Replace("[", """").Replace("]", """")))
                BuiltinHelper.AddValue(l_record, l_table, "Group", "Serif")

                result_records.Add(l_record)
            Next

            '// monospace
            Dim monoFonts As List(Of String) = New List(Of String)
            ' This group is labelled "Monospaced" in the Group column, not with the CSS generic
            ' name.
            monoFonts.Add("Consolas")
            monoFonts.Add("[Courier New]")
            monoFonts.Add("[Lucida Console]")
            monoFonts.Add("[Lucida Sans Typewriter]")
            monoFonts.Add("Monaco")
            monoFonts.Add("[Andale Mono]")

            For Each fontName As String In monoFonts
                Dim l_record As New RecordInfo("VT$Font: " + fontName)
                l_record.NewRecord = False
                BuiltinHelper.AddValue(l_record, l_table, "Name", fontName)
                BuiltinHelper.AddValue(l_record, l_table, "Preview", String.Format(fontSample, fontName.Replace("[", """").Replace("]", """")))
                BuiltinHelper.AddValue(l_record, l_table, "Group", "Monospaced")

                result_records.Add(l_record)
            Next

            '// fantasy
            Dim fantasyFonts As List(Of String) = New List(Of String)
            fantasyFonts.Add("Copperplate")
            fantasyFonts.Add("Papyrus")

            For Each fontName As String In fantasyFonts
                Dim l_record As New RecordInfo("VT$Font: " + fontName)
                l_record.NewRecord = False
                BuiltinHelper.AddValue(l_record, l_table, "Name", fontName)
                BuiltinHelper.AddValue(l_record, l_table, "Preview", String.Format(fontSample, fontName.Replace("[", """").Replace("]", """")))
                BuiltinHelper.AddValue(l_record, l_table, "Group", "Fantasy")

                result_records.Add(l_record)
            Next

            '// script
            Dim scriptFonts As New List(Of String)
            ' This name has no brackets, so it is inserted into the Preview as bare words:
            ' font-family: Brush Script MT;.
            scriptFonts.Add("Brush Script MT")


            For Each fontName As String In scriptFonts
                Dim l_record As New RecordInfo("VT$Font: " + fontName)
                l_record.NewRecord = False
                BuiltinHelper.AddValue(l_record, l_table, "Name", fontName)
                BuiltinHelper.AddValue(l_record, l_table, "Preview", String.Format(fontSample, fontName.Replace("[", """").Replace("]", """")))
                BuiltinHelper.AddValue(l_record, l_table, "Group", "Script")

                result_records.Add(l_record)
            Next

            ' Each entry here is a whole comma-separated font-family stack ending in a generic
            ' family. The bracket-to-quote swap applies to every bracketed name in it. For
            ' example, [Times New Roman], Times, serif previews as "Times New Roman", Times,
            ' serif.
            Dim familyFonts As New List(Of String)
            familyFonts.Add("Georgia, serif")
            familyFonts.Add("[Palatino Linotype], [Book Antiqua], Palatino, serif")
            familyFonts.Add("[Times New Roman], Times, serif")
            familyFonts.Add("Arial, Helvetica, sans-serif")
            familyFonts.Add("[Arial Black], Gadget, sans-serif")
            familyFonts.Add("[Comic Sans MS], cursive, sans-serif")
            familyFonts.Add("Impact, Charcoal, sans-serif")
            familyFonts.Add("[Lucida Sans Unicode], [Lucida Grande], sans-serif")
            familyFonts.Add("Tahoma, Geneva, sans-serif")
            familyFonts.Add("[Trebuchet MS], Helvetica, sans-serif")
            familyFonts.Add("Verdana, Geneva, sans-serif")
            familyFonts.Add("[Courier New], Courier, monospace")
            familyFonts.Add("[Lucida Console], Monaco, monospace")

            ' The record key and Name hold the full stack string, commas and brackets included,
            ' and Group is "Font Families".
            For Each fontName As String In familyFonts
                Dim l_record As New RecordInfo("VT$Font: " + fontName)
                l_record.NewRecord = False
                BuiltinHelper.AddValue(l_record, l_table, "Name", fontName)
                BuiltinHelper.AddValue(l_record, l_table, "Preview", String.Format(fontSample, fontName.Replace("[", """").Replace("]", """")))
                BuiltinHelper.AddValue(l_record, l_table, "Group", "Font Families")

                result_records.Add(l_record)
            Next

            ' The result holds 20 + 17 + 6 + 2 + 1 + 13 = 59 records, in the order the lists were
            ' filled.
            Return result_records
        End Function

    End Class

End Namespace
