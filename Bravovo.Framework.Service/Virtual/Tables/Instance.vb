' Exposes four virtual tables to a generic table engine: the caller's own instance settings, the
' license parts flagged for developers, a fixed single-row role-center table, and the tabs of a
' page. Each class takes the caller's AuthInfo in its constructor and routes string method names
' through HandleRequest to private handlers, returning Nothing for names it does not know.
' TableFetch builds the column schema, RecordInit passes that schema to BuiltinHelper, and
' RecordSet rebuilds the same schema so AddValue can place each value against its column. Instance
' edits are saved through ApplicationHelper, while tab edits are applied to the tab list of the
' Page record selected by the view.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Web

Imports Bravovo.Framework.InfoLayer
Imports Bravovo.Framework.DataLayer
Imports Bravovo.Framework.LoggingLayer
Imports Bravovo.Framework.Branding
Imports Bravovo.Framework.URL

Namespace Virtual.Tables

	''' <summary>
	''' Presents the settings of the instance named in the auth info as a one-row table keyed on
	''' Name.
	''' </summary>
	Public Class Instance
		Private m_auth As AuthInfo
		Private m_service As New WebService

		Public Sub New(auth_ As AuthInfo)
			m_auth = auth_
			m_service.Auth = auth_
		End Sub

		''' <summary>
		''' Only arg1_ is forwarded to a handler, so callers must check for a Nothing result when
		''' they send a method name not listed here.
		''' </summary>
		Public Function HandleRequest(method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing) As Object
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
		''' A new TableInfo is built on every call, with the function name acting as the result
		''' variable; the field names here must match those used by AddValue in RecordSet and
		''' GetValue in RecordModify.
		''' </summary>
		Private Function TableFetch() As TableInfo
			TableFetch = New TableInfo
			TableFetch.Name = "VT$Instance"
			TableFetch.LicensePart = "00002"
			TableFetch.TableKeys.Add(New TableKeyInfo("Name"))

			AddTextField(TableFetch, "Name", "Name")
			AddTextField(TableFetch, "SiteTitle", "Site Title")
			AddTextField(TableFetch, "Image", "Image").Options = "SkipSanitze"
			' The last entry of the six-element array names the table the value is looked up from
			' (VT$Skin here), and the fifth entry is left empty where PageTabs places a WHERE
			' filter.
			AddTextField(TableFetch, "Skin", "Skin", {"", "Name", "Name", "Name", "", "VT$Skin"})
			AddTextField(TableFetch, "Domain", "Domain")
			AddBooleanField(TableFetch, "OfflineAvailable", "Offline Available")
			AddIntegerField(TableFetch, "Timeout", "Timeout")
			AddBooleanField(TableFetch, "DateFix", "Date Fix")
			AddBooleanField(TableFetch, "DisableCache", "Disable Cache")
			AddCodeField(TableFetch, "LicenseGroup", "License Group")
			AddTextField(TableFetch, "Font", "Font", {"Group", "Name,Preview", "Name,Preview", "Name", "", "VT$Font"})
			AddTextField(TableFetch, "HeaderColor", "Header Colour")
			AddTextField(TableFetch, "HeaderTextColor", "Header Text Colour")
			AddTextField(TableFetch, "HoverColor", "Hover Colour")

			AddTextField(TableFetch, "FormColor", "Form Colour")
			AddTextField(TableFetch, "FormTextColor", "Form Text Colour")
			AddTextField(TableFetch, "ActiveBorderColor", "Active Border Colour")
			AddTextField(TableFetch, "InactiveBorderColor", "Inactive Border Colour")
			AddBooleanField(TableFetch, "RowVersionEnabled", "Row Version Enabled")
		End Function

		Private Function RecordInit() As RecordSetInfo
			Return BuiltinHelper.RecordInit(TableFetch())
		End Function

		''' <summary>
		''' Always returns a one-element list for m_auth.Instance, whatever view is passed, and the
		''' record is marked as existing rather than new.
		''' </summary>
		Private Function RecordSet(ByRef arg1_ As Object) As List(Of RecordInfo)
			Dim view_ As String : view_ = arg1_

			RecordSet = New List(Of RecordInfo)

			Dim inst_ = GetRecord(m_auth.Instance)

			' The record id is the table name plus the instance name, so an instance called "main"
			' gives "VT$Instance: main".
			Dim rec_ As New RecordInfo("VT$Instance: " & m_auth.Instance)
			rec_.NewRecord = False

			Dim tbl_ = TableFetch()
			AddValue(rec_, tbl_, "Name", m_auth.Instance)
			AddValue(rec_, tbl_, "SiteTitle", inst_.SiteTitle)
			AddValue(rec_, tbl_, "Image", inst_.Image)
			AddValue(rec_, tbl_, "Skin", inst_.Skin)
			AddValue(rec_, tbl_, "Domain", inst_.Domain)
			AddValue(rec_, tbl_, "OfflineAvailable", inst_.OfflineAvailable)
			AddValue(rec_, tbl_, "Timeout", inst_.Timeout)
			AddValue(rec_, tbl_, "DateFix", inst_.DateFix)
			AddValue(rec_, tbl_, "DisableCache", inst_.DisableCache)
			AddValue(rec_, tbl_, "LicenseGroup", inst_.LicenseGroup)
			AddValue(rec_, tbl_, "Font", inst_.Font)
			' Blank colours are replaced with defaults only on read; because RecordModify writes
			' back whatever it receives, saving an untouched record stores the default, e.g. an
			' empty HeaderColor becomes "#deedf7".
			AddValue(rec_, tbl_, "HeaderColor", IIf(inst_.HeaderColor = "", "#deedf7", inst_.HeaderColor))
			AddValue(rec_, tbl_, "HeaderTextColor", IIf(inst_.HeaderTextColor = "", "#000000", inst_.HeaderTextColor))
			AddValue(rec_, tbl_, "HoverColor", IIf(inst_.HoverColor = "", "#e4f1fb", inst_.HoverColor))
			AddValue(rec_, tbl_, "FormColor", IIf(inst_.FormColor = "", "#f6f6f6", inst_.FormColor))
			AddValue(rec_, tbl_, "FormTextColor", IIf(inst_.FormTextColor = "", "#2779aa", inst_.FormTextColor))
			AddValue(rec_, tbl_, "ActiveBorderColor", IIf(inst_.ActiveBorderColor = "", "#2694e8", inst_.ActiveBorderColor))
			AddValue(rec_, tbl_, "InactiveBorderColor", IIf(inst_.InactiveBorderColor = "", "#aed0ea", inst_.InactiveBorderColor))
			AddValue(rec_, tbl_, "RowVersionEnabled", inst_.RowVersionEnabled)

			RecordSet.Add(rec_)
		End Function

		''' <summary>
		''' Loads the current instance, overwrites every editable field from the incoming record,
		''' bumps Version, and saves. Name is not read from the record, so the saved instance is
		''' always the caller's own.
		''' </summary>
		Private Function RecordModify(ByRef arg1_ As Object)
			Dim rec_ As RecordSetInfo = arg1_
			Dim inst_ = GetRecord(m_auth.Instance)

			inst_.SiteTitle = rec_.GetValue("SiteTitle")
			inst_.Image = rec_.GetValue("Image")
			inst_.Skin = rec_.GetValue("Skin")
			inst_.Domain = rec_.GetValue("Domain")
			inst_.OfflineAvailable = rec_.GetValue("OfflineAvailable")
			inst_.Timeout = rec_.GetValue("Timeout")
			inst_.DateFix = rec_.GetValue("DateFix")
			inst_.DisableCache = rec_.GetValue("DisableCache")
			inst_.LicenseGroup = rec_.GetValue("LicenseGroup")
			inst_.Font = rec_.GetValue("Font")
			inst_.HeaderColor = rec_.GetValue("HeaderColor")
			inst_.HeaderTextColor = rec_.GetValue("HeaderTextColor")
			inst_.HoverColor = rec_.GetValue("HoverColor")
			inst_.FormColor = rec_.GetValue("FormColor")
			inst_.FormTextColor = rec_.GetValue("FormTextColor")
			inst_.ActiveBorderColor = rec_.GetValue("ActiveBorderColor")
			inst_.InactiveBorderColor = rec_.GetValue("InactiveBorderColor")
			inst_.RowVersionEnabled = rec_.GetValue("RowVersionEnabled")

			' Version is a string counter: "" becomes "0", "4" becomes "5", and non-numeric text
			' such as "x" is reset to "0". With VB's default overflow checking, a value that is
			' out of range or that overflows on increment also ends in the Catch and resets to
			' "0".
			If inst_.Version = "" Then
				inst_.Version = "0"
			Else
				Try
					Dim number_ = System.Int32.Parse(inst_.Version)
					inst_.Version = (number_ + 1).ToString
				Catch e_ As Exception
					inst_.Version = "0"
				End Try
			End If

			' The save is keyed on m_auth.Instance, not on any value carried in the record.
			ApplicationHelper.SaveInstance(m_auth.Instance, inst_)
			Return True
		End Function

		Public Function GetRecord(name_ As String) As InstanceInfo
			Return ApplicationHelper.LoadInstance(name_)
		End Function

	End Class

	''' <summary>
	''' Read-only listing of the license parts whose Developer flag is set, keyed on part ID.
	''' </summary>
	Public Class DevLicensePartInfo
		Private m_auth As AuthInfo
		Private m_license As LicenseInfo

		Public Sub New(auth_ As AuthInfo)
			m_auth = auth_
			' Reads the license object from Application state under the session ID, so it needs a
			' current HTTP request and an application entry for that session at construction time.
			m_license = Web.HttpContext.Current.Application(m_auth.SessionID)(Globals.S_OBJECTS.LICENSE)
		End Sub

		''' <summary>
		''' Only the read operations are routed here, so insert, modify and delete requests fall
		''' through to Nothing.
		''' </summary>
		Public Function HandleRequest(method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing) As Object
			Select Case method_
				Case "TableFetch"
					Return TableFetch()
				Case "RecordInit"
					Return RecordInit()
				Case "RecordSet"
					Return RecordSet(arg1_)
				Case Else
					Return Nothing
			End Select
		End Function

		Private Function TableFetch() As TableInfo
			TableFetch = New TableInfo
			TableFetch.Name = "VT$DevLicensePartInfo"
			TableFetch.LicensePart = "00002"
			TableFetch.TableKeys.Add(New TableKeyInfo("ID"))

			AddTextField(TableFetch, "ID", "ID")
			AddTextField(TableFetch, "Name", "Name")
		End Function

		Private Function RecordInit() As RecordSetInfo
			Return BuiltinHelper.RecordInit(TableFetch())
		End Function

		Private Function RecordSet(ByRef arg1_ As Object) As List(Of RecordInfo)
			Dim view_ As String : view_ = arg1_

			RecordSet = New List(Of RecordInfo)

			Dim tbl_ = TableFetch()

			' Sorts the license's own array in place using PartInfoComparer, so any later reader
			' of AvailableParts also sees the sorted order.
			Array.Sort(m_license.AvailableParts.AvailableParts, New PartInfoComparer())

			For Each part_ As PartInfo In m_license.AvailableParts.AvailableParts
				' Developer is held as text and compared case-insensitively, so "True" and "TRUE"
				' are included while values like "1" are skipped.
				If part_.Developer.ToLower() = "true" Then
					Dim rec_ As New RecordInfo("VT$DevLicensePartInfo: " & part_.ID)
					AddValue(rec_, tbl_, "ID", part_.ID)
					AddValue(rec_, tbl_, "Name", part_.Name)

					RecordSet.Add(rec_)
				End If
			Next
		End Function
	End Class

	''' <summary>
	''' Always serves the same single row with Primary Key 1, whatever view is passed.
	''' </summary>
	Public Class RoleCenter
		Private m_auth As AuthInfo
		Private m_service As New WebService

		Public Sub New(auth_ As AuthInfo)
			m_auth = auth_
			m_service.Auth = auth_
		End Sub

		Public Function HandleRequest(method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing) As Object
			Select Case method_
				Case "TableFetch"
					Return TableFetch()
				Case "RecordInit"
					Return RecordInit()
				Case "RecordSet"
					Return RecordSet(arg1_)
				Case Else
					Return Nothing
			End Select
		End Function

		Private Function TableFetch() As TableInfo
			TableFetch = New TableInfo
			TableFetch.Name = "VT$RoleCenter"
			TableFetch.LicensePart = "00002"
			TableFetch.TableKeys.Add(New TableKeyInfo("Primary Key"))

			AddIntegerField(TableFetch, "Primary Key", "Primary Key")
		End Function

		Private Function RecordInit() As RecordSetInfo
			Return BuiltinHelper.RecordInit(TableFetch())
		End Function

		Private Function RecordSet(ByRef arg1_ As Object) As List(Of RecordInfo)
			Dim view_ As String : view_ = arg1_

			RecordSet = New List(Of RecordInfo)

			Dim rec_ As New RecordInfo("VT$RoleCenter: 1")
			rec_.NewRecord = False

			Dim tbl_ = TableFetch()
			AddValue(rec_, tbl_, "Primary Key", 1)

			RecordSet.Add(rec_)
		End Function
	End Class

	''' <summary>
	''' Exposes the tabs of one page as rows; the page is chosen by the view string, which is used
	''' as a PageName filter.
	''' </summary>
	Public Class PageTabs
		Private m_auth As AuthInfo
		Private m_service As New WebService

		Public Sub New(auth_ As AuthInfo)
			m_auth = auth_
			m_service.Auth = auth_
		End Sub

		Public Function HandleRequest(method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing) As Object
			Select Case method_
				Case "TableFetch"
					Return TableFetch()
				Case "RecordInit"
					Return RecordInit(arg1_)
				Case "RecordSet"
					Return RecordSet(arg1_)
				Case "RecordInsert"
					Return RecordInsert(arg1_)
				Case "RecordModify"
					Return RecordModify(arg1_)
				Case "RecordDelete"
					Return RecordDelete(arg1_)
				Case Else
					Return Nothing
			End Select
		End Function

		Private Function TableFetch() As TableInfo
			TableFetch = New TableInfo
			TableFetch.Name = "VT$PageTabs"
			TableFetch.LicensePart = "00002"
			' The key combines page and tab name, which matches the record id format "VT$PageTabs:
			' <page>,<tab>" built in RecordSet.
			TableFetch.TableKeys.Add(New TableKeyInfo("PageName,Name"))

			AddTextField(TableFetch, "Name", "Name")
			' The lookup for the page ID is limited by its WHERE filter to objects whose Type is
			' PAGE.
			AddTextField(TableFetch, "ID", "Page", {"", "ID,Name", "ID,Name", "Name", "WHERE(Type=CONST(PAGE))", "Xpress Object"})

			Dim col_ = AddTextField(TableFetch, "TabView", "TabView")
			' Stored as validation code for the TabView column; it tests the ID field of the same
			' record when TabView is validated.
			col_.ValidateCode = "rec.TestField('ID');"
			col_.Options = "SkipSanitze"

			AddTextField(TableFetch, "Options", "Options").Options = "SkipSanitze"

			' used to hold the page name
			AddTextField(TableFetch, "PageName", "PageName")
		End Function

		''' <summary>
		''' Receives arg1_ as the view, but the schema is the same for every page.
		''' </summary>
		Private Function RecordInit(ByVal view_ As String) As RecordSetInfo
			Return BuiltinHelper.RecordInit(TableFetch())
		End Function

		Private Function RecordSet(ByRef arg1_ As Object) As List(Of RecordInfo)
			Dim view_ As String : view_ = arg1_

			RecordSet = New List(Of RecordInfo)

			Dim tbl_ = TableFetch()

			Dim mgr_ As New Page(m_auth)
			' Rows follow the order of page_.TabList, and that order is what the Position values
			' used by RecordModify and RecordDelete refer to.
			Dim page_ = mgr_.GetRecord(InfoHelper.GetFilter("PageName", view_))

			For Each item_ As PageTabInfo In page_.TabList
				Dim rec_ As New RecordInfo("VT$PageTabs: " & page_.Name & "," & item_.Name)
				rec_.NewRecord = False

				AddValue(rec_, tbl_, "Name", item_.Name)
				AddValue(rec_, tbl_, "ID", item_.ID)
				AddValue(rec_, tbl_, "TabView", item_.View)
				AddValue(rec_, tbl_, "Options", item_.Options)
				AddValue(rec_, tbl_, "PageName", page_.Name)

				RecordSet.Add(rec_)
			Next
		End Function

		''' <summary>
		''' Copies the four editable fields from the record; PageName is not copied, because the
		''' page a tab belongs to comes from the view.
		''' </summary>
		Private Sub UpdateTab(ByRef tab As PageTabInfo, ByRef rec As RecordSetInfo)
			tab.Name = rec.GetValue("Name")
			tab.ID = rec.GetValue("ID")
			tab.View = rec.GetValue("TabView")
			tab.Options = rec.GetValue("Options")
		End Sub

		''' <summary>
		''' Resolves the page from the record's view and appends a new tab built from the record's
		''' values.
		''' </summary>
		Private Function RecordInsert(ByRef arg1_ As Object)
			Dim rec_ As RecordSetInfo = arg1_
			Dim mgr_ As New Page(m_auth)
			Dim page_ = mgr_.GetRecord(InfoHelper.GetFilter("PageName", rec_.View))

			Dim tab_ As New PageTabInfo
			UpdateTab(tab_, rec_)
			page_.AddTab(tab_)

			Return True
		End Function

		Private Function RecordModify(ByRef arg1_ As Object)
			Dim rec_ As RecordSetInfo = arg1_
			Dim mgr_ As New Page(m_auth)
			Dim page_ = mgr_.GetRecord(InfoHelper.GetFilter("PageName", rec_.View))

			' Position indexes TabList directly, so it must come from the same tab order that
			' RecordSet produced, with 0 for the first tab.
			Dim tab_ As PageTabInfo = page_.TabList(rec_.Position)
			UpdateTab(tab_, rec_)

			Return True
		End Function

		Private Function RecordDelete(ByRef arg1_ As Object) As Boolean
			Dim rec_ As RecordSetInfo = arg1_
			Dim mgr_ As New Page(m_auth)
			Dim page_ = mgr_.GetRecord(InfoHelper.GetFilter("PageName", rec_.View))
			' RemoveAt shifts the later tabs down by one, so positions read before the delete are
			' stale; with three tabs, deleting position 1 moves the old position 2 to 1.
			page_.TabList.RemoveAt(rec_.Position)

			Return True
		End Function
	End Class

End Namespace
