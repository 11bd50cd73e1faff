Imports System.Web
Imports Bravovo.Framework.InfoLayer

Module Globals
    Public URL_KEY As Byte() = New Byte(31) {} 'KEY PLACEHOLDER
    Public APPLICATION_SESSION As Object = Nothing

    ''' <summary>
    ''' Holds two number ranges. Session slots count up from TYPE = 0 to S_NUM = 34, skipping 8
    ''' because SMOServer is pinned to 9. Global slots run G_TABLECACHE = 1 to G_CLEANING = 20,
    ''' leaving 12 unused, with G_NUM = 30 as the highest index. The ranges share numbers
    ''' (G_TABLECACHE and APPTRANSACTION are both 1), so a value of this enum cannot tell which
    ''' range it came from.
    ''' </summary>
    Enum S_OBJECTS
        TYPE
        APPTRANSACTION
        APPCONNECTION
        USERNAME
        CONNECTIONSTR
        ISDBOWNER
        LICENSE
        USERSECURITY
        SMOServer = 9
        SMODatabase
        HOST
        LASTACCESSED
        PAGECACHE
        SESSIONID
        PERMISSIONS
        INSTANCE
        PROCESSING
        USERHASH
        CHECKSTRING
        USERDATA
        TRANSSTARTED
        MESSAGE
        DELAYDISCONNECT
        ISDESIGNER
        CHANGELOGSETUP
        CHANGELOGFIELDS
        CODEQUEUE
        ISCUSTOMIZER
        PING
        IV
        SCREENTYPE
        LASTREQUEST
        LASTREQUEST_TIME
        ''' <summary>
        ''' S_NUM comes out as 34, one past LASTREQUEST_TIME = 33, so it equals the number of
        ''' session slots.
        ''' </summary>
        S_NUM
        G_TABLECACHE = 1
        G_PAGECACHE = 2
        G_CODECACHE = 3
        G_LANGERROR = 4
        G_FAILEDLOGINS = 5
        G_FILES = 6
        G_ICONS = 7
        G_INSTANCE = 8
        G_EXTEND = 9
        G_PROFILEIMGS = 10
        G_LASTUPDATE = 11
        G_SESSION = 13
        G_MAINTENANCEMODE = 14
        G_URLS = 15
        G_SHORTENEDURLS = 16
        G_TOKENS = 17
        G_USERLICENSECACHE = 18
        G_NOTIFICATIONS = 19
        G_CLEANING = 20
        G_NUM = 30
        ''' <summary>
        ''' These aliases reuse existing values and add no slots: TRANS and APPTRANSACTION both
        ''' address index 1.
        ''' </summary>
        TRANS = APPTRANSACTION
        CONN = APPCONNECTION
        CONNSTRING = CONNECTIONSTR
        LICINFO = LICENSE
        LOCALCACHE = PAGECACHE
        SECURITY = USERSECURITY
        LONGOPERATION = MESSAGE
        DBOWNER = ISDBOWNER
        DESIGNER = ISDESIGNER
        CUSTOMIZER = ISCUSTOMIZER
        DONOTKILL = PROCESSING
        KILLED = DELAYDISCONNECT
        CLIENTIV = IV
        ENCRYPTEDHOST = HOST
        CHECKUSERNAME = USERHASH
        RECORDLEVELSECURITY = PERMISSIONS
    End Enum

    'Other names of the global slots above.
    Enum G_OBJECTS
        GLOBALTABLECACHE = S_OBJECTS.G_TABLECACHE
        GLOBALPAGECACHE = S_OBJECTS.G_PAGECACHE
        GLOBALCODEMODULECACHE = S_OBJECTS.G_CODECACHE
        FAILEDLOGIN = S_OBJECTS.G_FAILEDLOGINS
        DOWNLOADS = S_OBJECTS.G_FILES
        USERSPROFILEIMAGES = S_OBJECTS.G_PROFILEIMGS
        GLOBALUPDATECHECK = S_OBJECTS.G_LASTUPDATE
        MAINTENANCEMODE = S_OBJECTS.G_MAINTENANCEMODE
        ALLLICENSES = S_OBJECTS.G_USERLICENSECACHE
        Notifications = S_OBJECTS.G_NOTIFICATIONS
    End Enum

    'Slots written at start; 22-30 are written only.
    Enum WebSessionItem
        ACTION_ICON_NAMES = S_OBJECTS.G_ICONS
        URLS = S_OBJECTS.G_URLS
        REVERSE_URLS = S_OBJECTS.G_SHORTENEDURLS
        TOKENS = S_OBJECTS.G_TOKENS
        ''' <summary>
        ''' Counting on from 22, HOMESCREEN reaches 30, which equals G_NUM, the last index of the
        ''' array built by GlobalWebSession. A member added after it would index past that array
        ''' unless G_NUM is raised. Index 21 is taken by no name.
        ''' </summary>
        MAX_CACHE_OBJECTS = 22
        ACTION_BLOCK
        ACTION_STACK
        QUICKFILTER_CACHE
        STATUSBAR
        CHANGELOG
        FRAME
        SESSIONTYPES_CACHED
        HOMESCREEN
    End Enum

    ''' <summary>
    ''' Page numbers passed to ApplicationHelper.OuputPage, the same kind of number URLHandler
    ''' parses from Pages/ paths.
    ''' </summary>
    Enum S_PAGES
        FILE_NOT_FOUND = 1342
        APP_CACHE = 2
        MOBILE_CACHE = 3
        API = 5412
        SSL_REDIRECT = 3468
        INSTALL = 666
        ENGINE = 43
        ERR_LANGUAGE = 1275
        ERR_BROWSER = 8911
        ERR_CDN = 4912
        ERR_SERVER = 2131
    End Enum

    ''' <summary>
    ''' The first Get stores the array in application state and every later Get returns that same
    ''' array. Dim session(G_NUM) gives 31 elements, indices 0 to 30, with slot 0 tagged and all
    ''' others Nothing. Setting Nothing makes the next Get build a fresh array. Both accessors need
    ''' HttpContext.Current, which is Nothing outside a request.
    ''' </summary>
    Public Property GlobalWebSession() As Object()
        Get
            If HttpContext.Current.Application.Item("GLOBALSESSION") Is Nothing Then
                Dim session(S_OBJECTS.G_NUM) As Object
                session(0) = "GLOBALSESSIONTYPE"
                HttpContext.Current.Application.Item("GLOBALSESSION") = session
            End If
            Return HttpContext.Current.Application.Item("GLOBALSESSION")
        End Get
        Set(ByVal value As Object())
            HttpContext.Current.Application.Item("GLOBALSESSION") = value
        End Set
    End Property
End Module
