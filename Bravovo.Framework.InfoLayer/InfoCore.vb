' Holds data classes marked for XML and binary serialization: a record of instance values kept as
' strings, a list of ID/text pairs, an error message wrapper, and generic record and field
' objects. InstanceInfo stores its flags as text and turns them into Booleans on demand through
' its *Value functions. Its ConnectionString getter sends the stored value through InfoHelper
' unless an export window opened by BeginExportInstance is active. RecordInfo owns an ArrayList of
' RecordFieldInfo, and its constructors, Fields setter and Copy build that list element by
' element; lookups by field name ignore case. RecordFieldInfo.SetValue converts a string according
' to the field's Type, so Type must be set before SetValue is called.
Imports Bravovo.Framework.LoggingLayer
Imports System.Xml.Serialization


''' <summary>
''' Every value, including the yes/no flags, is kept as a string so that the XML element text
''' round-trips unchanged; the *Value functions below do the Boolean interpretation.
''' </summary>
<Serializable> _
<System.Diagnostics.DebuggerStepThrough()> _
<System.ComponentModel.DesignerCategory("code")> _
<System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)> _
<System.Xml.Serialization.XmlRootAttribute([Namespace]:="", IsNullable:=True)> _
Public Class InstanceInfo
    Private m_connectionString As String = ""
    Private m_siteTitle As String = ""
    Private m_image As String = ""
    Private m_skin As String = ""
    Private m_domain As String = ""
    Private m_offlineAvailable As String = ""
    Private m_timeout As String = ""
    Private m_dateFix As String = ""
    Private m_disableCache As String = ""
    Private m_licenseGroup As String = ""
    Private m_extend As String = ""
    Private m_font As String = ""
    Private m_version As String = ""
    Private m_rowVersion As String = ""
    Private m_headerColor As String = ""
    Private m_headerTextColor As String = ""
    Private m_hoverColor As String = ""
    Private m_formColor As String = ""
    Private m_formTextColor As String = ""
    Private m_activeBorderColor As String = ""
    Private m_inactiveBorderColor As String = ""
    Private m_passwordsUpgraded As String = ""
    ''' <summary>
    ''' Has no public property, so the XmlSerializer never writes it; it only switches how the
    ''' ConnectionString getter behaves.
    ''' </summary>
    Private m_export As Boolean = False

    ''' <summary>
    ''' Serialization reads this getter, so the text written out depends on m_export at that moment;
    ''' the setter always stores the raw value as given.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="string")> _
    Public Property ConnectionString() As String
        Get
            ' Between BeginExportInstance and EndExportInstance the stored text is returned
            ' untouched; otherwise every read goes through InfoHelper.ProcessConnectionString.
            If m_export Then
                Return m_connectionString
            Else
                Return InfoHelper.ProcessConnectionString(m_connectionString)
            End If
        End Get
        Set(ByVal Value As String)
            m_connectionString = Value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(DataType:="string")> _
    Public Property SiteTitle() As String
        Get
            Return m_siteTitle
        End Get
        Set(ByVal Value As String)
            m_siteTitle = Value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(DataType:="string")> _
    Public Property Image() As String
        Get
            Return m_image
        End Get
        Set(ByVal Value As String)
            m_image = Value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(DataType:="string")> _
    Public Property Skin() As String
        Get
            Return m_skin
        End Get
        Set(ByVal Value As String)
            m_skin = Value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(DataType:="string")> _
    Public Property Domain() As String
        Get
            Return m_domain
        End Get
        Set(ByVal Value As String)
            m_domain = Value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(DataType:="string")> _
    Public Property OfflineAvailable() As String
        Get
            Return m_offlineAvailable
        End Get
        Set(ByVal Value As String)
            m_offlineAvailable = Value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(DataType:="string")> _
    Public Property Timeout() As String
        Get
            Return m_timeout
        End Get
        Set(ByVal Value As String)
            m_timeout = Value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(DataType:="string")> _
    Public Property DateFix() As String
        Get
            Return m_dateFix
        End Get
        Set(ByVal Value As String)
            m_dateFix = Value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(DataType:="string")> _
    Public Property DisableCache() As String
        Get
            Return m_disableCache
        End Get
        Set(ByVal Value As String)
            m_disableCache = Value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(DataType:="string")> _
    Public Property LicenseGroup() As String
        Get
            Return m_licenseGroup
        End Get
        Set(ByVal Value As String)
            m_licenseGroup = Value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(DataType:="string")> _
    Public Property Extend() As String
        Get
            Return m_extend
        End Get
        Set(ByVal Value As String)
            m_extend = Value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(DataType:="string")> _
    Public Property Font() As String
        Get
            Return m_font
        End Get
        Set(ByVal Value As String)
            m_font = Value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(DataType:="string")> _
    Public Property Version() As String
        Get
            Return m_version
        End Get
        Set(ByVal Value As String)
            m_version = Value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(DataType:="string")> _
    Public Property HeaderColor() As String
        Get
            Return m_headerColor
        End Get
        Set(ByVal Value As String)
            m_headerColor = Value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(DataType:="string")> _
    Public Property HeaderTextColor() As String
        Get
            Return m_headerTextColor
        End Get
        Set(ByVal Value As String)
            m_headerTextColor = Value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(DataType:="string")> _
    Public Property HoverColor() As String
        Get
            Return m_hoverColor
        End Get
        Set(ByVal Value As String)
            m_hoverColor = Value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(DataType:="string")> _
    Public Property FormColor() As String
        Get
            Return m_formColor
        End Get
        Set(ByVal Value As String)
            m_formColor = Value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(DataType:="string")> _
    Public Property FormTextColor() As String
        Get
            Return m_formTextColor
        End Get
        Set(ByVal Value As String)
            m_formTextColor = Value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(DataType:="string")> _
    Public Property ActiveBorderColor() As String
        Get
            Return m_activeBorderColor
        End Get
        Set(ByVal Value As String)
            m_activeBorderColor = Value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(DataType:="string")> _
    Public Property InactiveBorderColor() As String
        Get
            Return m_inactiveBorderColor
        End Get
        Set(ByVal Value As String)
            m_inactiveBorderColor = Value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(DataType:="string")> _
    Public Property PasswordsUpgraded() As String
        Get
            Return m_passwordsUpgraded
        End Get
        Set(ByVal Value As String)
            m_passwordsUpgraded = Value
        End Set
    End Property

    ''' <summary>
    ''' The XML element is named RowVersionEnabled, but the value lives in m_rowVersion.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="string")> _
    Public Property RowVersionEnabled() As String
        Get
            Return m_rowVersion
        End Get
        Set(ByVal Value As String)
            m_rowVersion = Value
        End Set
    End Property


    ''' <summary>
    ''' Case-insensitive: "Yes", "TRUE" and "true" give True, while "", "1", "on" or any other text
    ''' give False. The four functions below follow the same rule for their own fields.
    ''' </summary>
    Public Function DateFixValue() As Boolean
        Return (m_dateFix.ToLower = "yes") Or (m_dateFix.ToLower = "true")
    End Function

    Public Function AvailableOfflineValue() As Boolean
        Return (m_offlineAvailable.ToLower = "yes") Or (m_offlineAvailable.ToLower = "true")
    End Function

    Public Function DisableCacheValue() As Boolean
        Return (m_disableCache.ToLower = "yes") Or (m_disableCache.ToLower = "true")
    End Function

    Public Function PasswordsUpgradedValue() As Boolean
        Return (m_passwordsUpgraded.ToLower = "yes") Or (m_passwordsUpgraded.ToLower = "true")
    End Function

    Public Function RowVersionEnabledValue() As Boolean
        Return (m_rowVersion.ToLower = "yes") Or (m_rowVersion.ToLower = "true")
    End Function

    ''' <summary>
    ''' Call this before serializing so that ConnectionString yields the stored raw text, then pair
    ''' it with EndExportInstance. The flag stays set on the instance until that call, so any later
    ''' reads would also skip processing.
    ''' </summary>
    Public Sub BeginExportInstance()
        m_export = True
    End Sub

    ''' <summary>
    ''' Restores the processed ConnectionString getter. It is a plain flag reset, so nested
    ''' Begin/End pairs do not count; the first End ends the export.
    ''' </summary>
    Public Sub EndExportInstance()
        m_export = False
    End Sub
End Class

''' <summary>
''' With no ElementName on the root attribute, the root element takes the class name. The nested XML
''' is LanguageInfo &gt; TextConstants &gt; repeated TextConstant elements, each holding ID and
''' Text.
''' </summary>
<Serializable> _
<System.Diagnostics.DebuggerStepThrough()> _
<System.ComponentModel.DesignerCategory("code")> _
<System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)> _
<System.Xml.Serialization.XmlRootAttribute([Namespace]:="", IsNullable:=True)> _
Public Class LanguageInfo
    ''' <summary>
    ''' Starts as an empty container, so TextConstants is never Nothing unless a caller sets it so;
    ''' its Items array, however, starts as Nothing.
    ''' </summary>
    Private m_textConstants As New TextConstants

    Public Property TextConstants() As TextConstants
        Get
            Return m_textConstants
        End Get
        Set(ByVal Value As TextConstants)
            m_textConstants = Value
        End Set
    End Property
End Class

''' <summary>
''' Wraps the array only so that the XML gets a TextConstants element around the entries.
''' </summary>
<Serializable> _
<System.Diagnostics.DebuggerStepThrough()> _
<System.ComponentModel.DesignerCategory("code")> _
Public Class TextConstants
    Private m_textConstants As TextConstant()

    ''' <summary>
    ''' The XmlElement attribute on an array writes each entry as a sibling TextConstant element
    ''' with no extra wrapper. An empty or Nothing array yields an empty TextConstants element.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("TextConstant")> _
    Public Property Items() As TextConstant()
        Get
            Return m_textConstants
        End Get
        Set(ByVal Value As TextConstant())
            m_textConstants = Value
        End Set
    End Property
End Class

''' <summary>
''' A single ID/text pair, serialized as child elements ID and Text.
''' </summary>
<Serializable> _
<System.Diagnostics.DebuggerStepThrough()> _
<System.ComponentModel.DesignerCategory("code")> _
<System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)> _
Public Class TextConstant
    Private m_id As String = ""
    Private m_text As String = ""

    <System.Xml.Serialization.XmlElementAttribute(DataType:="string")> _
    Public Property ID() As String
        Get
            Return m_id
        End Get
        Set(ByVal Value As String)
            m_id = Value
        End Set
    End Property

    <System.Xml.Serialization.XmlElementAttribute(DataType:="string")> _
    Public Property Text() As String
        Get
            Return m_text
        End Get
        Set(ByVal Value As String)
            m_text = Value
        End Set
    End Property
End Class

''' <summary>
''' Carries only a message string, which is empty when the parameterless constructor is used.
''' </summary>
Public Class ErrorInfo
    Private m_message As String = ""

    Public Sub New()
    End Sub

    Public Sub New(ByVal msg_ As String)
        m_message = msg_
    End Sub

    Public Property Message() As String
        Get
            Return m_message
        End Get
        Set(ByVal Value As String)
            m_message = Value
        End Set
    End Property
End Class

''' <summary>
''' Module members are shared across the whole process, so the collections and flags below are one
''' mutable copy seen by every caller and every thread.
''' </summary>
Public Module GlobalConstants
    ''' <summary>
    ''' A VB Collection, which is indexed from 1 and may be keyed by string, kept next to plain
    ''' ArrayLists for names and a queue.
    ''' </summary>
    Public CONSOLE_VARIABLES As New Collection
    Public CONSOLE_VARIABLE_NAMES As New ArrayList
    Public CONSOLE_QUEUE As New ArrayList

    ''' <summary>
    ''' Both modes start on and can be switched by any caller at run time.
    ''' </summary>
    Public SECURITY_MODE As Boolean = True
    Public CHANGE_LOG_MODE As Boolean = True

    ''' <summary>
    ''' Codes are grouped by range: 1000s designer and compile steps, 2000s request and handler
    ''' errors, 3000s licensing, 4000s login and page viewing, 5000s data helper calls, with 5100s
    ''' and 5200s for record and table operations.
    ''' </summary>
    Public Enum APPERRORS
        CODE_MODULE_DESIGNER_LOAD = 1000
        PAGE_DESIGNER_LOAD = 1001
        TABLE_DESIGNER_LOAD = 1002
        COMPILE_CONNECTION = 1003
        UNCOMPILE_CODE_MODULE = 1004
        UNCOMPILE_PREFS = 1005
        UNCOMPILE_TABLE = 1006
        'ErrorHandling
        APPLICATION = 2000
        PRE_REQUEST = 2001
        JCODE_OUTPUT = 2002
        PRE_CACHE = 2003
        FILEHANDLER = 2004
        URLHANDLER = 2005
        QUERYHANDLER = 2006
        'Licence
        LICENSE_IMAGE = 3000
        LICENSE_UPLOADER_LOAD = 3001
        LICENSE_UPLOADER = 3002
        LICENSE_VIEWER = 3003
        LICENSE = 3004
        LICENSE_NO_CHECK = 3005

        LOGIN = 4000
        MENU_LOAD = 4001
        PAGE_VIEWER_EDITORS = 4002
        PAGE_VIEWER_LOAD = 4003
        'DataHelper
        DATA_HELPER_SAVE_LICENSE = 5000
        DATA_HELPER_SAVE_LICENSE_PASS = 5001
        DATA_HELPER_GET_SESSIONS = 5002
        DATA_HELPER_GET_LICENSE = 5003
        DATA_HELPER_SET_APP_ROLE = 5004
        DATA_HELPER_IS_DB_OWNER = 5005
        DATA_HELPER_SAVE_PREFS = 5006
        DATA_HELPER_CHECK_FILTER = 5007
        DATA_HELPER_DATABASE_LIST = 5008
        DATA_HELPER_COMMIT_TRANS = 5009
        DATA_HELPER_SELOBJBLOB = 5010
        DATA_HELPER_UPDOBJBLOB = 5011
        DATA_HELPER_SELLAYOUT = 5012
        DATA_HELPER_UPDLAYOUT = 5013
        DATA_HELPER_INS_SESSION_EVENT = 5014
        DATA_HELPER_BACKUPOBJBLOB = 5015


        'REC_DATA
        REC_DATA_INSERT = 5100
        REC_DATA_MODIFY = 5101
        REC_DATA_DELETE = 5102
        REC_DATA_DELETEALL = 5103
        REC_DATA_FINDSET = 5104
        REC_DATA_GET = 5105


        'TABL_DATA
        TABL_DATA_SELECT = 5200
        TABL_DATA_CREATE = 5201
        TABL_DATA_UPDATE = 5202
        TABL_DATA_DELETE = 5203
        TABL_DATA_FILL = 5204
        TABL_DATA_SYNC_SECURITY = 5205
    End Enum

    ''' <summary>
    ''' Used only as a holder for constants; members are reached as GlobalConstants.SYSTEMTABLE.USER
    ''' and need no instance. The values contain spaces, so they are names rather than identifiers.
    ''' </summary>
    Public Structure SYSTEMTABLE
        Public Const CHANGE_LOG_SETUP As String = "Xpress Change Log Setup"
        Public Const CHANGE_LOG_FIELDS As String = "Xpress Change Log Fields"
        Public Const CHANGE_LOG As String = "Xpress Change Log"
        Public Const EMAIL As String = "Xpress Email"
        Public Const EMAIL_TEMPLATE As String = "Xpress Email Template"
        Public Const EMAIL_SETUP As String = "Xpress Email Setup"
        Public Const EMAIL_LOG As String = "Xpress Email Log"
        Public Const EXTERNAL_ACCESS As String = "Xpress External Access"
        Public Const DATABASEINFO As String = "Xpress Database Information"
        Public Const FOREIGNKEY As String = "Xpress Foreign Key"
        Public Const GLOBALSEARCH As String = "Xpress Global Search Setup"
        Public Const HOSTS As String = "Xpress Hosts"
        Public Const IMPORT_HEADER As String = "Xpress Import Header"
        Public Const IMPORT_LINE As String = "Xpress Import Line"
        Public Const LICENSE As String = "Xpress License"
        Public Const MENU_GROUP As String = "Xpress Menu Group"
        Public Const MENU_ITEM As String = "Xpress Menu Item"
        Public Const MESSAGEQUEUE As String = "Xpress Message Queue"
        Public Const OBJECTS As String = "Xpress Object"
        Public Const OBJECT_BACKUP As String = "Xpress Object Backup"
        Public Const OFFLINE_DATA_PACK As String = "Xpress Offline Data Pack"
        Public Const OFFLINE_OBJECT As String = "Xpress Offline Object"
        Public Const QUERY As String = "Xpress Query"
        Public Const RECORD_SECURITY As String = "Xpress Record Security"
        Public Const ROLE As String = "Xpress Role"
        Public Const ROLE_HOME_PART As String = "Xpress Role Home Part"
        Public Const SECURITY_LINE As String = "Xpress Security Line"
        Public Const SECURITY_ROLE As String = "Xpress Security Role"
        Public Const SESSION_EVENT As String = "Xpress Session Event"
        Public Const SETUP_CHECKLIST As String = "Xpress Setup Checklist"
        Public Const SOLUTION As String = "Xpress Solution"
        Public Const SOLUTION_SETUP As String = "Xpress Solution Setup"
        Public Const SOLUTION_VERSION As String = "Xpress Solution Version"
        Public Const TOUR_HEADER As String = "Xpress Tour Header"
        Public Const TOUR_LINE As String = "Xpress Tour Line"
        Public Const USER As String = "Xpress User"
        Public Const USER_EMAIL_SETUP As String = "Xpress User Email Setup"
        Public Const USER_LICENSE As String = "Xpress User License"
        Public Const USER_LAYOUT As String = "Xpress User Layout"
        Public Const USER_ROLE As String = "Xpress User Role"
        Public Const USER_SECURITY_ROLE As String = "Xpress User Security Role"
    End Structure

    ''' <summary>
    ''' Holds view names in the same way as SYSTEMTABLE.
    ''' </summary>
    Public Structure SYSTEMVIEW
        Public Const ADMIN_ROLE_CENTER As String = "Xpress Admin Role Center"
        Public Const DATABASE_USER As String = "Xpress Database User View"
        Public Const ENABLED_OBJECTS As String = "Xpress Enabled Objects View"
        Public Const ROLE_CENTER As String = "Xpress Role Center View"
        Public Const USER_LICENSE As String = "Xpress User License View"
        Public Const USER_MENU As String = "Xpress User Menu View"
        Public Const VIEWS As String = "Xpress Views"
    End Structure

End Module

''' <summary>
''' Pairs a name, a type string, a caption and a value; Type decides how SetValue converts text and
''' how IsNullOrEmpty judges the value.
''' </summary>
<Serializable()> _
Public Class RecordFieldInfo
    Private m_type As String = ""
    Private m_value As Object = Nothing
    Private m_name As String = ""
    Private m_caption As String = ""

    Sub New()

    End Sub

    ''' <summary>
    ''' Assigns type before the value because SetValue switches on m_type. With skipValidation_ the
    ''' string is stored as is, so for example an "Integer" field would hold the String "5" rather
    ''' than the Integer 5.
    ''' </summary>
    Sub New(ByVal name_ As String, ByVal type_ As String, ByVal value_ As String, ByVal caption_ As String, Optional ByVal skipValidation_ As Boolean = False)
        m_name = name_
        m_type = type_
        m_caption = caption_

        If skipValidation_ Then
            m_value = value_
        Else
            SetValue(value_)
        End If

    End Sub

    ''' <summary>
    ''' Copies the four members directly; Value is assigned as the same object, and no type
    ''' conversion is redone.
    ''' </summary>
    Sub New(ByVal field_ As RecordFieldInfo)
        m_name = field_.Name
        m_type = field_.Type
        m_value = field_.Value
        m_caption = field_.Caption
    End Sub

    Public Property Name() As String
        Get
            Return m_name
        End Get
        Set(ByVal value As String)
            m_name = value
        End Set
    End Property

    Public Property [Type]() As String
        Get
            Return m_type
        End Get
        Set(ByVal value As String)
            m_type = value
        End Set
    End Property

    Public Property Value() As Object
        Get
            Return m_value
        End Get
        Set(ByVal value As Object)
            m_value = value
        End Set
    End Property

    ''' <summary>
    ''' Computed on every read from the current name through InfoHelper.FriendifyName; nothing is
    ''' cached.
    ''' </summary>
    Public ReadOnly Property FriendlyName() As String
        Get
            Return InfoHelper.FriendifyName(m_name)
        End Get
    End Property

    Public Property Caption() As String
        Get
            Return m_caption
        End Get
        Set(ByVal value As String)
            m_caption = value
        End Set
    End Property

    ''' <summary>
    ''' Unknown or empty type strings fall through to Case Else and keep the raw string. Parse
    ''' failures throw to the caller and leave m_value unchanged.
    ''' </summary>
    Public Sub SetValue(ByVal value_ As String)
        Select Case m_type
            ' Nothing stays Nothing, but an empty string becomes 0, so "" and "0" give the same
            ' stored value of 0.
            Case "Integer"
                If value_ Is Nothing Then
                    m_value = Nothing
                Else
                    If value_ = "" Then value_ = "0"
                    m_value = Integer.Parse(value_, Globals.AppCulture)
                End If
            Case "Decimal"
                If value_ Is Nothing Then
                    m_value = Nothing
                Else
                    If value_ = "" Then value_ = "0"
                    m_value = Decimal.Parse(value_, Globals.AppCulture)
                End If
            ' A VB string comparison treats Nothing as equal to "", so both Nothing and "" store
            ' Nothing here; the same holds for Time and DateTime.
            Case "Date"
                If value_ = "" Then
                    m_value = Nothing
                Else
                    m_value = Date.Parse(value_, Globals.AppCulture)
                End If
            ' Keeps only hours, minutes and seconds on the fixed date 1900-01-01. For example,
            ' "14:30:15.750" becomes 1900-01-01 14:30:15, and the milliseconds are dropped.
            Case "Time"
                If value_ = "" Then
                    m_value = Nothing
                Else
                    Dim dateValue As Date = Date.Parse(value_, Globals.AppCulture)
                    m_value = New Date(1900, 1, 1, dateValue.Hour, dateValue.Minute, dateValue.Second)
                End If
            Case "DateTime"
                If value_ = "" Then
                    m_value = Nothing
                Else
                    m_value = Date.Parse(value_, Globals.AppCulture)
                End If
            ' Nothing or "" becomes "no" first, which yields False. Only "yes" or "true", in any
            ' case, yield True; "1" yields False.
            Case "Boolean"
                If value_ = "" Then value_ = "no"
                If (value_.ToLower = "yes") Or (value_.ToLower = "true") Then
                    m_value = True
                Else
                    m_value = False
                End If
            Case Else
                m_value = value_
        End Select
    End Sub

    ''' <summary>
    ''' Value is read through the property, and Nothing counts as empty for every type before the
    ''' type is checked.
    ''' </summary>
    Function IsNullOrEmpty() As Boolean
        If Value Is Nothing Then Return True

        Select Case Me.Type
            ' A Time value is a Date, so CStr formats it as text, and that text is never blank; a
            ' Time field is empty here only when Value is Nothing.
            Case "Text", "Code", "Time"
                Return String.IsNullOrWhiteSpace(CStr(Value))
            ' Zero counts as empty, so a field that holds 0 cannot be told apart from an unset one
            ' by this function.
            Case "Integer", "Option"
                Return (CInt(Value) = 0)
            Case "Decimal"
                Return (CDec(Value) = 0)
            ' Boolean, Date, DateTime and unknown types are empty only when Nothing; a False
            ' Boolean is not empty.
            Case Else
                Return False
        End Select

    End Function
End Class

''' <summary>
''' Besides its table and record ID, it holds flags for a new or unassigned record, a timestamp and
''' the list of fields. m_new starts True, so a record built by any constructor except the copying
''' ones is new by default.
''' </summary>
<Serializable()> _
Public Class RecordInfo
    Private m_table As String = ""
    Private m_recid As String = ""
    Private m_new As Boolean = True
    Private m_fields As New ArrayList
    Private m_unassigned As Boolean = False
    ''' <summary>
    ''' Copied verbatim by Copy and the late-bound constructor; nothing in this class compares or
    ''' updates it.
    ''' </summary>
    Private m_timestamp As Long = 0


    Sub New()
    End Sub

    Sub New(ByVal recid_ As String)
        m_recid = recid_
    End Sub

    ''' <summary>
    ''' A caller whose argument is statically typed RecordInfo binds here rather than to the Object
    ''' overload below.
    ''' </summary>
    Sub New(ByVal rec_ As RecordInfo)
        Copy(rec_)
    End Sub

    ''' <summary>
    ''' Reads members through late-bound default-property lookups (rec_!Table is rec_("Table")), so
    ''' any object indexed by these string keys works. A missing RecID is tolerated and leaves "",
    ''' but a missing Table, NewRecord, UnAssigned, Timestamp or Fields key throws out of the
    ''' constructor.
    ''' </summary>
    Sub New(ByVal rec_ As Object)
        m_table = rec_!Table
        Try
            m_recid = rec_!RecID
        Catch e As Exception

        End Try
        m_new = rec_!NewRecord
        m_unassigned = rec_!UnAssigned
        m_timestamp = rec_!Timestamp

        m_fields = New ArrayList
        ' Each source field is rebuilt as a RecordFieldInfo. Value is assigned raw rather than
        ' passed through SetValue, and a missing Value leaves Nothing while the field is still
        ' added.
        For Each field_ As Object In rec_!Fields
            Dim fieldInfo As New RecordFieldInfo
            fieldInfo.Caption = field_!Caption
            fieldInfo.Name = field_!Name
            fieldInfo.Type = field_!Type
            Try
                fieldInfo.Value = field_!Value
            Catch e As Exception

            End Try

            m_fields.Add(fieldInfo)
        Next

    End Sub


    Public Property Table() As String
        Get
            Return m_table
        End Get
        Set(ByVal value As String)
            m_table = value
        End Set
    End Property

    Public Property RecID() As String
        Get
            Return m_recid
        End Get
        Set(ByVal value As String)
            m_recid = value
        End Set
    End Property

    Public Property NewRecord() As Boolean
        Get
            Return m_new
        End Get
        Set(ByVal value As Boolean)
            m_new = value
        End Set
    End Property

    ''' <summary>Requires ArrayList of RecordFieldInfo</summary>
    Public Property Fields() As ArrayList
        Get
            Return m_fields
        End Get
        Set(ByVal value As ArrayList)
            ' Builds a new list instead of keeping the caller's list, so later changes to the
            ' argument do not reach this record.
            Dim fields_ As New ArrayList

            For Each field_ As Object In value
                ' An exact type test: only a plain RecordFieldInfo is kept by reference; any other
                ' object, including a subclass, is rebuilt through late-bound lookups.
                If field_.GetType Is GetType(RecordFieldInfo) Then
                    fields_.Add(field_)
                Else
                    Dim fieldInfo As New RecordFieldInfo
                    Try
                        ' Type is set before SetValue so the conversion uses the right type. If
                        ' any lookup or the conversion throws, the partly filled field is still
                        ' added, holding whatever was set before the failure.
                        fieldInfo.Type = field_!Type
                        fieldInfo.Name = field_!Name
                        fieldInfo.Caption = field_!Caption
                        fieldInfo.SetValue(field_!Value)
                    Catch e As Exception

                    End Try

                    fields_.Add(fieldInfo)
                End If
            Next

            m_fields = fields_
        End Set
    End Property

    Public Property UnAssigned() As Boolean
        Get
            Return m_unassigned
        End Get
        Set(ByVal value As Boolean)
            m_unassigned = value
        End Set
    End Property

    Public Property Timestamp() As Long
        Get
            Return m_timestamp
        End Get
        Set(ByVal value As Long)
            m_timestamp = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the first field whose name matches, ignoring case, or Nothing when no name matches.
    ''' Any exception in the loop, such as name_ being Nothing or an element that is not a
    ''' RecordFieldInfo, also gives Nothing.
    ''' </summary>
    Public Function GetRecordField(ByVal name_ As String) As RecordFieldInfo
        Try
            For Each field_ As RecordFieldInfo In m_fields
                If field_.Name.ToLower = name_.ToLower Then
                    Return field_
                End If
            Next
        Catch e As Exception
            Return Nothing
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' A missing field makes .Value throw on Nothing, which is caught, so a missing field and a
    ''' field whose value is Nothing both return Nothing.
    ''' </summary>
    Public Function GetValue(ByVal name_ As String) As Object
        Try
            Return GetRecordField(name_).Value
        Catch e As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Stores the object as is, without RecordFieldInfo.SetValue conversion, on the first field
    ''' whose name matches regardless of case. If no name matches, it does nothing; exceptions are
    ''' not caught here.
    ''' </summary>
    Public Sub SetValue(ByVal name_ As String, ByVal value_ As Object)
        For Each field_ As RecordFieldInfo In m_fields
            If field_.Name.ToLower = name_.ToLower Then
                field_.Value = value_
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Overwrites every member of this record from rec_, replacing the field list rather than
    ''' merging it.
    ''' </summary>
    Public Sub Copy(ByVal rec_ As RecordInfo)
        m_table = rec_.Table
        m_recid = rec_.RecID
        m_new = rec_.NewRecord
        m_unassigned = rec_.UnAssigned
        m_timestamp = rec_.Timestamp

        ' Creates new field objects so that renaming or retyping them does not touch rec_. Each
        ' Value is assigned by reference, however, so a mutable value object is shared between the
        ' two records.
        m_fields = New ArrayList
        For Each field_ As RecordFieldInfo In rec_.Fields
            Dim fieldInfo As New RecordFieldInfo
            fieldInfo.Caption = field_.Caption
            fieldInfo.Name = field_.Name
            fieldInfo.Type = field_.Type
            fieldInfo.Value = field_.Value

            m_fields.Add(fieldInfo)
        Next
    End Sub
End Class
