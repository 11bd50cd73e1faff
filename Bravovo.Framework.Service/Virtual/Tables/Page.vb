Imports Bravovo.Framework.InfoLayer

Namespace Virtual.Tables

    ''' <summary>
    ''' Serves one page definition as the virtual table VT$Page. RecordSet reads the page into a
    ''' single record, and RecordModify writes a record's values back onto the page object.
    ''' GetRecord is public, and PageFields also uses it to reach a page's fields.
    ''' </summary>
    Public Class Page

        ''' <summary>
        ''' Kept so that GetRecord can load the extension handler and key the page cache by this
        ''' session's instance.
        ''' </summary>
        Private m_auth As Bravovo.Framework.InfoLayer.AuthInfo
        ''' <summary>
        ''' The constructor gives this service the same auth. Its license, page cache and TableFetch
        ''' calls then run for the caller.
        ''' </summary>
        Private m_service As New WebService


        Public Sub New(ByVal auth_ As Bravovo.Framework.InfoLayer.AuthInfo)
            m_auth = auth_
            m_service.Auth = auth_
        End Sub


        ''' <summary>
        ''' Unknown method names return Nothing. Only arg1_ is passed on. RecordSet expects a view
        ''' string in it, and RecordModify expects a RecordSetInfo.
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

                Case Else
                    Return Nothing

            End Select
        End Function


        ''' <summary>
        ''' The definition is rebuilt on every call. RecordInit, RecordSet and RecordModify's
        ''' callers all see the same column set, keyed on Name alone.
        ''' </summary>
        Private Function TableFetch() As TableInfo
            Dim tbl_ As New TableInfo

            tbl_.Name = "VT$Page"
            tbl_.LicensePart = "00002"
            tbl_.TableKeys.Add(New TableKeyInfo("Name"))

            AddTextField(tbl_, "Name", "Name")
            AddTextField(tbl_, "Caption", "Caption")
            ' The SourceID lookup only offers objects whose Type is TABL.
            AddTextField(tbl_, "SourceID", "Source ID", "", "ID,Name", "ID,Name", "Name", "SORTING(Name) WHERE(Type=CONST(TABL))", "Xpress Object")
            AddTextField(tbl_, "LicensePart", "License Part", "", "Name", "Name", "ID", "", "VT$DevLicensePartInfo", "Name")
            AddOptionField(tbl_, "Type", "Type", "List,Card")
            AddTextField(tbl_, "PageView", "View").Options = "SkipSanitze"

            AddBooleanField(tbl_, "InsertAllowed", "Insert allowed")
            AddBooleanField(tbl_, "DeleteAllowed", "Delete allowed")
            AddBooleanField(tbl_, "ShowFilters", "Show Filters")
            AddBooleanField(tbl_, "ShowSorting", "Show Sorting")
            AddBooleanField(tbl_, "RunFunctionOnCancel", "Run Function on Cancel")
            AddBooleanField(tbl_, "RunDblClickOnNew", "Run Double Click on New")
            AddBooleanField(tbl_, "SkipRecordLoad", "Skip Record Load")
            AddBooleanField(tbl_, "AllowExternal", "Allow External")
            AddBooleanField(tbl_, "NoCache", "No Cache")
            AddBooleanField(tbl_, "GlobalCache", "Global Cache")

            AddTextField(tbl_, "Icon", "Icon", "", "Image,Name", "Image,Name", "Name", "WHERE(Name=FILTER(*%term*))", ApplicationHelper.IconTableName)
            AddBooleanField(tbl_, "AvailableOffline", "Available Offline")
            ' The last argument names the table the lookup reads from. Here that is
            ' VT$CustomControl, which lists the script files served as custom controls.
            AddTextField(tbl_, "CustomControl", "Custom Control", "", "Name", "Name", "Name", "", "VT$CustomControl").Options = "anyvalue"
            AddTextField(tbl_, "Options", "Options").Options = "SkipSanitze"

            ' This is filled in RecordSet with the license part's display name and is never read
            ' back in RecordModify.
            AddTextField(tbl_, "FF$LicensePart", "FF$LicensePart")
            ' These three lookups list VT$Columns of the table named in this record's SourceID.
            ' RecordSet reads their values from page options, and RecordModify writes them back
            ' only for license part 00050.
            AddBigTextField(tbl_, "FilterFields", "Filter Fields", "", "Caption", "Caption", "Name", "WHERE(TableName=FIELD(SourceID))", "VT$Columns").Options = "anyvalue"
            AddBigTextField(tbl_, "GroupFields", "Group Fields", "", "Caption", "Caption", "Name", "WHERE(TableName=FIELD(SourceID))", "VT$Columns").Options = "anyvalue"
            AddBigTextField(tbl_, "SortFields", "Sorting Fields", "", "Caption", "Caption", "Name", "WHERE(TableName=FIELD(SourceID))", "VT$Columns").Options = "anyvalue"
            ' OnOpen and OnClose only report whether OpenAction and CloseAction are set.
            ' RecordModify turns them back into those actions.
            AddBooleanField(tbl_, "OnOpen", "On Open")
            AddBooleanField(tbl_, "OnClose", "On Close")

            Return tbl_

        End Function


        ''' <summary>
        ''' Returns a blank record built from the current column definition.
        ''' </summary>
        Private Function RecordInit() As Framework.InfoLayer.RecordSetInfo
            Return BuiltinHelper.RecordInit(TableFetch())
        End Function


        ''' <summary>
        ''' Always returns exactly one record, for the page named by the Name filter in the view. A
        ''' page with no stored definition comes back as GetRecord's placeholder page.
        ''' </summary>
        Private Function RecordSet(ByRef arg1_ As Object) As System.Collections.Generic.List(Of RecordInfo)
            Dim filter_ As String = CStr(arg1_)
            Dim rs_ As New System.Collections.Generic.List(Of RecordInfo)
            Dim vp_ As PageInfo
            Dim rec_ As RecordInfo
            Dim lic_ As LicenseInfo
            Dim tbl_ As TableInfo
            Dim partstr_ As String

            '// Run RecordSet for this record
            vp_ = GetRecord(InfoHelper.GetFilter("Name", filter_))
            ' The record ID joins the table name and page name. For example, page Customers gives
            ' "VT$Page: Customers".
            rec_ = New Framework.InfoLayer.RecordInfo("VT$Page: " & vp_.Name)
            rec_.NewRecord = False

            '// Throw an error if no developer license.
            If Not filter_.Contains("Customizer=CONST(True)") Then
                InfoHelper.CheckDeveloper(vp_.LicensePart, m_service.GetLicense, True)
            End If

            '// Add Values to Record
            lic_ = m_service.GetLicense
            tbl_ = TableFetch()
            BuiltinHelper.AddValue(rec_, tbl_, "Name", vp_.Name)
            BuiltinHelper.AddValue(rec_, tbl_, "Caption", vp_.Caption)
            BuiltinHelper.AddValue(rec_, tbl_, "SourceID", vp_.SourceID)
            BuiltinHelper.AddValue(rec_, tbl_, "LicensePart", vp_.LicensePart)
            BuiltinHelper.AddValue(rec_, tbl_, "Type", vp_.Type)
            BuiltinHelper.AddValue(rec_, tbl_, "PageView", vp_.View)
            BuiltinHelper.AddValue(rec_, tbl_, "InsertAllowed", vp_.InsertAllowed)
            BuiltinHelper.AddValue(rec_, tbl_, "DeleteAllowed", vp_.DeleteAllowed)
            BuiltinHelper.AddValue(rec_, tbl_, "ShowFilters", vp_.ShowFilters)
            BuiltinHelper.AddValue(rec_, tbl_, "ShowSorting", vp_.ShowSorting)
            BuiltinHelper.AddValue(rec_, tbl_, "RunFunctionOnCancel", vp_.RunFunctionOnCancel)
            BuiltinHelper.AddValue(rec_, tbl_, "RunDblClickOnNew", vp_.RunDblClickOnNew)
            BuiltinHelper.AddValue(rec_, tbl_, "SkipRecordLoad", vp_.SkipRecordLoad)
            BuiltinHelper.AddValue(rec_, tbl_, "AllowExternal", vp_.AllowExternal)
            BuiltinHelper.AddValue(rec_, tbl_, "NoCache", vp_.NoCache)
            BuiltinHelper.AddValue(rec_, tbl_, "GlobalCache", vp_.GlobalCache)
            BuiltinHelper.AddValue(rec_, tbl_, "Icon", vp_.Icon)
            BuiltinHelper.AddValue(rec_, tbl_, "AvailableOffline", vp_.AvailableOffline)
            BuiltinHelper.AddValue(rec_, tbl_, "CustomControl", vp_.CustomControl)

            '// Options Field - get back the raw options
            BuiltinHelper.AddValue(rec_, tbl_, "Options", vp_.Options)

            '// FLOWFIELDS
            partstr_ = ""
            ' If the license has no such part, FF$LicensePart stays an empty string and no error
            ' is raised.
            If Not lic_.GetPart(vp_.LicensePart, False) Is Nothing Then partstr_ = lic_.GetPart(vp_.LicensePart, False).Name
            BuiltinHelper.AddValue(rec_, tbl_, "FF$LicensePart", partstr_)

            '// Custom Code
            BuiltinHelper.AddValue(rec_, tbl_, "OnOpen", Not vp_.OpenAction Is Nothing)
            BuiltinHelper.AddValue(rec_, tbl_, "OnClose", Not vp_.CloseAction Is Nothing)

            '// Get the filter, group, and sorting fields
            BuiltinHelper.AddValue(rec_, tbl_, "FilterFields", vp_.GetOption("filtercolumns"))
            ' These are read back from the option keys groupfields and sortingfields, the same
            ' keys RecordModify writes.
            BuiltinHelper.AddValue(rec_, tbl_, "GroupFields", vp_.GetOption("groupfields"))
            BuiltinHelper.AddValue(rec_, tbl_, "SortFields", vp_.GetOption("sortingfields"))

            '// Add the record to the recordset
            rs_.Add(rec_)

            '// Return the recordset
            Return rs_

        End Function


        ''' <summary>
        ''' Changes the PageInfo returned by GetRecord in place and returns True. All checks run
        ''' before any property is touched, so a rejected record leaves the page unchanged.
        ''' </summary>
        Private Function RecordModify(ByRef arg1_ As Object) As Object
            Dim rsinfo_ As RecordSetInfo
            Dim vp_ As PageInfo
            Dim paramstr_ As String
            Dim tbl_ As TableInfo
            Dim fields_() As String
            Dim fieldname_ As String
            Dim col_ As ColumnInfo
            Dim newaction_, deleteaction_ As String
            Dim newact_, delact_ As PageActionInfo
            Dim act_ As PageActionInfo

            '// Get the record from the DB
            rsinfo_ = CType(arg1_, RecordSetInfo)
            ' The page is found by the Name filter in the record's view, not by the Name value in
            ' the record.
            vp_ = GetRecord(InfoHelper.GetFilter("Name", rsinfo_.View))

            '// SortFields and GroupFields exclude each other; checked before the page is changed
            If rsinfo_.GetValue("SortFields") <> "" And rsinfo_.GetValue("GroupFields") <> "" And rsinfo_.GetValue("LicensePart") = "00050" Then
                ' The test uses And, not AndAlso, so all three GetValue calls run. The LicensePart
                ' tested is the incoming value, which is also the one assigned below.
                Throw New Exception("You can only specify Sorting fields if Grouping fields is blank")
            End If

            '// Update properties
            vp_.Caption = CType(rsinfo_.GetValue("Caption"), String)
            ' Each value is converted with CType. A Boolean column holding text that cannot
            ' convert throws here, after the earlier properties have already been changed.
            vp_.SourceID = CType(rsinfo_.GetValue("SourceID"), String)
            vp_.LicensePart = CType(rsinfo_.GetValue("LicensePart"), String)
            vp_.Type = CType(rsinfo_.GetValue("Type"), String)
            vp_.View = CType(rsinfo_.GetValue("PageView"), String)
            vp_.InsertAllowed = CType(rsinfo_.GetValue("InsertAllowed"), Boolean)
            vp_.DeleteAllowed = CType(rsinfo_.GetValue("DeleteAllowed"), Boolean)
            vp_.ShowFilters = CType(rsinfo_.GetValue("ShowFilters"), Boolean)
            vp_.ShowSorting = CType(rsinfo_.GetValue("ShowSorting"), Boolean)
            vp_.RunFunctionOnCancel = CType(rsinfo_.GetValue("RunFunctionOnCancel"), Boolean)
            vp_.RunDblClickOnNew = CType(rsinfo_.GetValue("RunDblClickOnNew"), Boolean)
            vp_.SkipRecordLoad = CType(rsinfo_.GetValue("SkipRecordLoad"), Boolean)
            vp_.AllowExternal = CType(rsinfo_.GetValue("AllowExternal"), Boolean)
            vp_.NoCache = CType(rsinfo_.GetValue("NoCache"), Boolean)
            vp_.GlobalCache = CType(rsinfo_.GetValue("GlobalCache"), Boolean)
            vp_.Icon = CType(rsinfo_.GetValue("Icon"), String)
            vp_.AvailableOffline = CType(rsinfo_.GetValue("AvailableOffline"), Boolean)
            vp_.CustomControl = CType(rsinfo_.GetValue("CustomControl"), String)

            '// Options
            vp_.Options = CType(rsinfo_.GetValue("Options"), String)

            '// Pages of this license part rebuild their options and view below
            If vp_.LicensePart = "00050" Then
                ' For 00050, the Options and View sent in the record are discarded and rebuilt
                ' from the three field lists. For other parts they are kept as sent, and the field
                ' lists are ignored. A 00050 page with no group or sort fields ends with an empty
                ' View.
                vp_.Options = ""
                vp_.View = ""
            End If

            '// FilterFields
            If rsinfo_.GetValue("FilterFields") <> "" And vp_.LicensePart = "00050" Then
                If vp_.Options = "" Then
                    ' Options entries are key:value pairs joined with ";". For example,
                    ' FilterFields "No,Name" gives "filtercolumns:No,Name".
                    vp_.Options = "filtercolumns:" + rsinfo_.GetValue("FilterFields")
                Else
                    vp_.Options += ";filtercolumns:" + rsinfo_.GetValue("FilterFields")
                End If
            End If


            '// GroupFields
            If rsinfo_.GetValue("GroupFields") <> "" And vp_.LicensePart = "00050" Then
                ' The exact text "SORTING(" marks that no field has been appended yet. The loop
                ' compares against it to decide whether a comma is needed.
                vp_.View = "SORTING("
                '// Options
                If vp_.Options = "" Then
                    vp_.Options = "groupfields:" + rsinfo_.GetValue("GroupFields")
                Else
                    vp_.Options += ";groupfields:" + rsinfo_.GetValue("GroupFields")
                End If

                '// Build the captions string and the view string
                paramstr_ = ""
                fields_ = rsinfo_.GetValue("GroupFields").split(",")
                ' The source table comes from SourceID as just updated from the record, not from
                ' the stored page.
                tbl_ = m_service.TableFetch(vp_.SourceID, True)
                For Each field_ As String In fields_
                    col_ = tbl_.Column(field_)
                    ' A name missing from the source table still gets a placeholder column
                    ' captioned Undefined, so the caption list keeps one entry per requested
                    ' field.
                    If col_ Is Nothing Then
                        col_ = New ColumnInfo
                        col_.Caption = "Undefined"
                    End If

                    '// Captions
                    If paramstr_ = "" Then
                        paramstr_ = col_.Caption
                    Else
                        paramstr_ &= "," & col_.Caption
                    End If

                    '// View
                    fieldname_ = col_.Name
                    ' Flow-field columns appear in the view with an FF$ prefix. For example, a
                    ' column Balance with a FlowField set is written as FF$Balance.
                    If Not col_.FlowField = "" Then fieldname_ = "FF$" & col_.Name
                    If vp_.View = "SORTING(" Then
                        vp_.View &= fieldname_
                    Else
                        vp_.View &= "," & fieldname_
                    End If
                Next

                '// Close the sorting clause
                vp_.View &= ")"

                ' Example: GroupFields "Type,City" with captions "Type" and "City Name" gives View
                ' "SORTING(Type,City)". Options then end with
                ' ";groupfields:Type,City;groupfieldcaptions:Type,City Name".
                If paramstr_ <> "" Then vp_.Options &= ";groupfieldcaptions:" & paramstr_
            End If

            '// SortFields
            If rsinfo_.GetValue("SortFields") <> "" And rsinfo_.GetValue("GroupFields") = "" And vp_.LicensePart = "00050" Then
                '// View
                vp_.View = "SORTING("

                '// Options
                If vp_.Options = "" Then
                    vp_.Options = "sortingfields:" + rsinfo_.GetValue("SortFields")
                Else
                    vp_.Options += ";sortingfields:" + rsinfo_.GetValue("SortFields")
                End If

                '// Build the view string
                fields_ = rsinfo_.GetValue("SortFields").split(",")
                ' Builds the view the same way as for groups, but adds no caption option. For
                ' example, SortFields "Name" gives "SORTING(Name)".
                tbl_ = m_service.TableFetch(vp_.SourceID, True)
                For Each field_ As String In fields_
                    col_ = tbl_.Column(field_)
                    If col_ Is Nothing Then
                        col_ = New ColumnInfo
                        col_.Caption = "Undefined"
                    End If

                    '// View
                    fieldname_ = col_.Name
                    If Not col_.FlowField = "" Then fieldname_ = "FF$" & col_.Name
                    If vp_.View = "SORTING(" Then
                        vp_.View &= fieldname_
                    Else
                        vp_.View &= "," & fieldname_
                    End If
                Next

                '// Close the sorting clause
                vp_.View &= ")"
            End If

            '// Add a New Action
            newaction_ = ""
            ' If a page has several actions of one type, the last one's name is kept.
            deleteaction_ = ""
            For Each act_ In vp_.Actions
                If act_.Type = "New" Then newaction_ = act_.Name
                If act_.Type = "Delete" Then deleteaction_ = act_.Name
            Next
            ' Keeps a New action in step with InsertAllowed. One named New is added when none
            ' exists, and the found one is removed when inserting is not allowed.
            If vp_.InsertAllowed And newaction_ = "" Then
                newact_ = New PageActionInfo
                newact_.Type = "New"
                newact_.Name = "New"
                vp_.AddAction(newact_)
            ElseIf Not vp_.InsertAllowed And newaction_ <> "" Then
                newact_ = vp_.GetAction(newaction_)
                vp_.Actions.Remove(newact_)
            End If

            '// Add a Delete Action
            If vp_.DeleteAllowed And deleteaction_ = "" Then
                delact_ = New PageActionInfo
                delact_.Type = "Delete"
                delact_.Name = "Delete"
                vp_.AddAction(delact_)
            ElseIf Not vp_.DeleteAllowed And deleteaction_ <> "" Then
                delact_ = vp_.GetAction(deleteaction_)
                vp_.Actions.Remove(delact_)
            End If

            '// OnOpen Action
            If rsinfo_.GetValue("OnOpen") = True And vp_.OpenAction Is Nothing Then
                ' An existing OnOpen action is left as it is. A new one is created only when the
                ' flag turns on and none is set.
                act_ = New PageActionInfo
                act_.Type = "Custom Action"
                act_.Name = "OnOpen"
                vp_.OpenAction = act_
            ElseIf rsinfo_.GetValue("OnOpen") = False And Not vp_.OpenAction Is Nothing Then
                vp_.OpenAction = Nothing
            End If

            '// OnClose Action
            If rsinfo_.GetValue("OnClose") = True And vp_.CloseAction Is Nothing Then
                ' Same rule for OnClose: turning the flag off clears CloseAction, and turning it
                ' on creates one only if it is missing.
                act_ = New PageActionInfo
                act_.Type = "Custom Action"
                act_.Name = "OnClose"
                vp_.CloseAction = act_
            ElseIf rsinfo_.GetValue("OnClose") = False And Not vp_.CloseAction Is Nothing Then
                vp_.CloseAction = Nothing
            End If

            ' The result is always True. Failures surface only as exceptions.
            Return True
        End Function


        ''' <summary>
        ''' Looks for the page in three places, in this order: the page cache, then a built-in
        ''' definition from the extension handler, then the database. Only database pages are
        ''' cached. If loading fails and no stored definition exists, it returns a placeholder List
        ''' page instead.
        ''' </summary>
        Public Function GetRecord(ByVal name_ As String) As PageInfo
            Dim vp_ As PageInfo
            ' h_ is typed Object, so HandleBuiltIn, GetLicense, GetTransaction and GetPageCache
            ' are bound late, at run time.
            Dim h_ As Object

            '// Get an instance of VT$Handler
            h_ = ApplicationHelper.LoadExtension(m_auth)

            '// Try and load the record
            Try

                '// Check for a cached page definition
                vp_ = CacheHelper.CheckCacheForPage(m_auth.Instance, name_, m_service.GetPageCache)
                ' A cache hit skips both the built-in and database lookups.
                If vp_ Is Nothing Then

                    '// Get the virtual page if it is programmatically defined
                    vp_ = h_.HandleBuiltIn(name_, "PageFetch")
                    If Not vp_ Is Nothing Then

                        '// Virtual page is programmatically defined.  Do not cache the definition
                        '// as this will prevent any updates to the page from appearing.

                    Else

                        '// Get the page as being a physical database object
                        vp_ = Bravovo.Framework.DataLayer.DataHelper.GetPage(name_, h_.GetLicense, h_.GetTransaction)
                        ' This stores the page loaded from the database, so later calls for the
                        ' same name and instance take the cache path above.
                        CacheHelper.AddPageToCache(m_auth.Instance, vp_, h_.GetPageCache)

                    End If

                End If

            Catch ex As Exception

                '// Return a dummy page record for a page with no stored definition yet; raise any other error
                If Bravovo.Framework.DataLayer.DataHelper.SelectObjectBLOB(h_.GetTransaction, "PAGE", name_, True) <> "" Then Throw
                ' A placeholder page with only a name, caption and List type lets RecordSet and
                ' RecordModify work on pages not yet saved.
                vp_ = New PageInfo
                vp_.Name = name_
                vp_.Caption = name_
                vp_.Type = "List"
                ' An empty name is never cached. A lookup with no Name filter therefore builds a
                ' fresh placeholder each time.
                If name_ <> "" Then CacheHelper.AddPageToCache(m_auth.Instance, vp_, m_service.GetPageCache)

            End Try

            ' The two design actions are removed on every call, whichever path produced the page,
            ' including pages taken from the cache.
            vp_.RemoveAction("Design Page")
            vp_.RemoveAction("Design Table")

            '// Return the page
            Return vp_

        End Function


    End Class

End Namespace
