Imports System.Data.SqlClient
Imports System.Web
Imports System.Net.Mail
Imports System.Reflection
Imports Ionic.Zip
Imports Bravovo.Framework.Service.ApplicationHelper
Imports Bravovo.Framework.Service.SolutionHelper
Imports Bravovo.Framework.Service.TokenHelper
Imports Bravovo.Framework.Service.GlobalSearchHelper
Imports Bravovo.Framework.Service.EmailHelper
Imports Bravovo.Framework.Service.ChangeLogHelper
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Text.RegularExpressions
Imports System.Timers
Imports System.Text
Imports System.IO
Imports System.Xml.Serialization
Imports System.Security.Cryptography
Imports Bravovo.Framework.Branding
Imports Bravovo.Framework.Service.OfflineHelper
Imports Bravovo.Framework.InfoLayer
Imports Bravovo.Framework.InfoLayer.Globals
Imports Bravovo.Framework.InfoLayer.InfoHelper
Imports Bravovo.Framework.InfoLayer.CacheHelper
Imports Bravovo.Framework.InfoLayer.CompilationHelper
Imports Bravovo.Framework.InfoLayer.SecurityHelper
Imports Bravovo.Framework.InfoLayer.LicenseHelper
Imports Bravovo.Framework.DataLayer
Imports Bravovo.Framework.LoggingLayer.LoggingHelper
Imports Bravovo.Framework.URL.URLHelper

Public Class WebService


#Region "Private Members"
    Private m_auth As AuthInfo
    Private m_GUIAllowed As Boolean = False
    Private m_loadedSecurity As Boolean = False
    Private m_application As System.Web.HttpApplicationState = Nothing
    Private m_skipErrors As Boolean = False
#End Region

#Region "Public Properties"
    Public ReadOnly Property Version As String
        Get
            Return "5.24.0"
        End Get
    End Property

    Public Property Auth As AuthInfo
        Get
            Return m_auth
        End Get
        Set(value As AuthInfo)
            m_auth = value
        End Set
    End Property
    Public Property GUIAllowed As Boolean
        Get
            Return m_GUIAllowed
        End Get
        Set(value As Boolean)
            m_GUIAllowed = value
        End Set
    End Property

    'Store current application state.
    Public Property Application As System.Web.HttpApplicationState
        Get
            Return m_application
        End Get
        Set(value As System.Web.HttpApplicationState)
            m_application = value
        End Set
    End Property

    Public Property SkipErrors As Boolean
        Get
            Return m_skipErrors
        End Get
        Set(value As Boolean)
            m_skipErrors = value
        End Set
    End Property
    'Returns current web server session.
    Public Property WebSession As Object()
        Get
            Dim app = m_application
            If app Is Nothing Then app = HttpContext.Current.Application
            Try
                app(Auth.SessionID)((S_OBJECTS.LASTACCESSED)) = Now
                Return CType(app(Auth.SessionID), Object())
            Catch ex As Exception
                Throw New Exception(ApplicationHelper.SessionExpiredMessage() & ". Session Not Found")
            End Try
        End Get
        Set(value As Object())
            Dim app As Object = m_application
            If app Is Nothing Then app = HttpContext.Current.Application

            app(Auth.SessionID) = value
        End Set
    End Property

#Region "Current Session Properties"

    Public Property CheckString As String
        Get
            Return HttpContext.Current.Application((Auth.SessionID))((S_OBJECTS.CHECKSTRING))
        End Get
        Set(value As String)
            HttpContext.Current.Application((Auth.SessionID))((S_OBJECTS.CHECKSTRING)) = value
        End Set
    End Property

#End Region

#End Region

#Region "Public Methods"
#Region "Session Properties"
    Public Property MyTransaction As Object
        Get
            Return WebSession(S_OBJECTS.TRANS)
        End Get
        Set(value As Object)
            WebSession(S_OBJECTS.TRANS) = value
        End Set
    End Property
    Public Property MyUsername As String
        Get
            Return CType(WebSession(S_OBJECTS.USERNAME), String)
        End Get
        Set(value As String)
            WebSession(S_OBJECTS.USERNAME) = value
        End Set
    End Property
    Public Property MyConnection As Object
        Get
            Return WebSession(S_OBJECTS.CONN)
        End Get
        Set(value As Object)
            WebSession(S_OBJECTS.CONN) = value
        End Set
    End Property
    Public Property MyConnectionString As String
        Get
            Return CType(WebSession(S_OBJECTS.CONNSTRING), String)
        End Get
        Set(value As String)
            WebSession(S_OBJECTS.CONNSTRING) = value
        End Set
    End Property
    Public Property MyLicense As LicenseInfo
        Get
            Return CType(WebSession(S_OBJECTS.LICINFO), LicenseInfo)
        End Get
        Set(value As LicenseInfo)
            WebSession(S_OBJECTS.LICINFO) = value
        End Set
    End Property
    Public Property MyPageCache As Collection
        Get
            Return CType(WebSession(S_OBJECTS.LOCALCACHE), Collection)
        End Get
        Set(value As Collection)
            WebSession(S_OBJECTS.LOCALCACHE) = value
        End Set
    End Property
    Public Property MyUserSecurity As List(Of SecurityInfo)
        Get
            Return CType(WebSession(S_OBJECTS.SECURITY), List(Of SecurityInfo))
        End Get
        Set(value As List(Of SecurityInfo))
            WebSession(S_OBJECTS.SECURITY) = value
        End Set
    End Property
    Public Property MyMessage As String
        Get
            Return CType(WebSession(S_OBJECTS.LONGOPERATION), String)
        End Get
        Set(value As String)
            WebSession(S_OBJECTS.LONGOPERATION) = value
        End Set
    End Property
    Public ReadOnly Property MyInstance As InstanceInfo
        Get
            Return LoadInstance(Auth.Instance)
        End Get
    End Property
    Public Property MyUserData As String
        Get
            Return CType(WebSession(S_OBJECTS.USERDATA), String)
        End Get
        Set(value As String)
            WebSession(S_OBJECTS.USERDATA) = value
        End Set
    End Property

    Public Property TransactionStarted As Boolean
        Get
            If WebSession(S_OBJECTS.TRANSSTARTED) Is Nothing Then Return False
            Return CType(WebSession(S_OBJECTS.TRANSSTARTED), Boolean)
        End Get
        Set(value As Boolean)
            WebSession(S_OBJECTS.TRANSSTARTED) = value
        End Set
    End Property

    Public Property IsDBOwner As Boolean
        Get
            Return CType(WebSession(S_OBJECTS.DBOWNER), Boolean)
        End Get
        Set(value As Boolean)
            WebSession(S_OBJECTS.DBOWNER) = value
        End Set
    End Property

    Public Property IsDesigner As Boolean
        Get
            Return CType(WebSession(S_OBJECTS.DESIGNER), Boolean)
        End Get
        Set(value As Boolean)
            WebSession(S_OBJECTS.DESIGNER) = value
        End Set
    End Property

    Public Property IsCustomizer As Boolean
        Get
            Return CType(WebSession(S_OBJECTS.CUSTOMIZER), Boolean)
        End Get
        Set(value As Boolean)
            WebSession(S_OBJECTS.CUSTOMIZER) = value
        End Set
    End Property

    'Global Caches
    Public Property GlobalTableCache As Collection
        Get
            Return CType(GlobalWebSession(G_OBJECTS.GLOBALTABLECACHE), Collection)
        End Get
        Set(value As Collection)
            GlobalWebSession(G_OBJECTS.GLOBALTABLECACHE) = value
        End Set
    End Property

    Public Property GlobalPageCache As Collection
        Get
            Return CType(GlobalWebSession(G_OBJECTS.GLOBALPAGECACHE), Collection)
        End Get
        Set(value As Collection)
            GlobalWebSession(G_OBJECTS.GLOBALPAGECACHE) = value
        End Set
    End Property

    Public Property GlobalCodeModuleCache As Collection
        Get
            Return CType(GlobalWebSession(G_OBJECTS.GLOBALCODEMODULECACHE), Collection)
        End Get
        Set(value As Collection)
            GlobalWebSession(G_OBJECTS.GLOBALCODEMODULECACHE) = value
        End Set
    End Property

    Public ReadOnly Property Notifications As ArrayList
        Get
            Return CType(GlobalWebSession(G_OBJECTS.Notifications), ArrayList)
        End Get
    End Property

    'Application Global Session.
    Public ReadOnly Property GetGlobalSession
        Get
            Return GlobalWebSession
        End Get
    End Property

#End Region

#Region "Cache"
    Public Function GetTableCache() As Collection
        If GlobalTableCache Is Nothing Then
            GlobalTableCache = CreateCache()
            Return GlobalTableCache
        End If
        Return GlobalTableCache
    End Function

    Public Function GetPageCache() As Collection
        If GlobalPageCache Is Nothing Then
            GlobalPageCache = CreateCache()
            Return GlobalPageCache
        End If
        Return GlobalPageCache
    End Function

    Public Function GetCodeModuleCache() As Collection
        If GlobalCodeModuleCache Is Nothing Then
            GlobalCodeModuleCache = CreateCache()
            Return GlobalCodeModuleCache
        End If
        Return GlobalCodeModuleCache
    End Function

    Public Function GetLocalPageCache() As Collection
        If MyPageCache Is Nothing Then
            MyPageCache = CreateCache()
            Return MyPageCache
        End If
        Return MyPageCache
    End Function

#End Region


    'Current username
    Public Function GetUsername() As String
        Dim username = MyUsername
        If username Is Nothing Then username = ""
        Return username
    End Function

    'Uses cached license
    Public Function GetLicense()
        If MyLicense Is Nothing Then
            MyLicense = License()
            If MyLicense Is Nothing Then ThrowError("ERR_NOLICENSE", "", "", "", "")
        End If

        Return MyLicense
    End Function

    'Uses or opens a transaction
    Public Function GetTransaction()
        If MyTransaction Is Nothing Then
            MyTransaction = DataHelper.GetTransaction(GetUsername(), MyConnection, MyTransaction, MyConnectionString, False)
        End If
        Return MyTransaction
    End Function

    'Gets host name of current page.
    Private Function GetHost() As String
        Dim ret As String = ""
        Try
            ret = HttpContext.Current.Request.UrlReferrer.Host
        Catch ex As Exception

        End Try

        Return ret
    End Function

#End Region

#Region "Authentication Code"

    'Login for client
    Public Function Authorize() As AuthInfo
        Auth.Sanitize()
        If m_GUIAllowed Then TraceHelper.StartTrace(String.Format("Authorize - {0}", Auth.Username), "ServiceLayer")

        Try
            Dim host As String

            If Auth.SessionID <> "" Then
                Try
                    If HttpContext.Current.Application(Auth.SessionID) IsNot Nothing Then
                        Auth.Username = CType(HttpContext.Current.Application((Auth.SessionID))((S_OBJECTS.USERNAME)), String)
                        Auth.UserData = CType(HttpContext.Current.Application((Auth.SessionID))((S_OBJECTS.USERDATA)), String)
                        Auth.LoginTime = Now

                        Return Auth

                    Else
                        Auth.SessionID = Nothing
                        Return Auth
                    End If

                Catch ex As Exception

                End Try
            End If

            'Check for windows user
            If WindowsUser() <> "" And Auth.Username = "" Then
                Auth.Username = WindowsUser()
            End If

            DebugInfo("New Auth Object: Instance: " & Auth.Instance & ", AppSecret: ****" & ", OfflineAuth: " & Auth.OfflineAuth & ", LoginTime: " & Auth.LoginTime.ToString("hh:mm:ss") & ", Username: " & Auth.Username & ", Password: ****" & ", Permissions: " & Auth.Permissions & ", Type: " & Auth.Type.ToString() & ", SessionID: " & Auth.SessionID)

            'Generate session id
            Auth.SessionID = ""
            Auth.Username = Auth.Username.ToUpper()
            host = GetHost()

            'Create the session id
            Auth.SessionID = Guid.NewGuid().ToString.Replace("-", "")
            Auth.SessionID += Guid.NewGuid().ToString.Replace("-", "")

            DebugInfo("New Session ID: " & Auth.SessionID)

            Auth.LoginTime = Now
            Auth.UserData = "{""filters"":{}}"

            Dim userTime As TimeSpan = Date.Now - Date.UtcNow
            Auth.TZ = userTime.Hours * -60 + userTime.Minutes * -1

            'Start creating the web session
            Dim newSession(34) As Object
            newSession(S_OBJECTS.TYPE) = "SESSIONTYPE"
            WebSession = newSession

            WebSession(S_OBJECTS.SESSIONID) = Auth.SessionID

            WebSession(S_OBJECTS.DONOTKILL) = False
            WebSession(S_OBJECTS.KILLED) = False
            WebSession(S_OBJECTS.PING) = Now
            WebSession(S_OBJECTS.SCREENTYPE) = Auth.ScreenType

            'Generate the AES IV 
            Dim newKey As New RijndaelManaged()
            newKey.GenerateIV()
            WebSession(S_OBJECTS.CLIENTIV) = newKey.IV

            'Load the instance
            Dim instance As InstanceInfo = MyInstance
            Auth.Instance = Auth.Instance.ToLower()
            WebSession(S_OBJECTS.INSTANCE) = Auth.Instance

            'Set the username.
            Auth.Username = Auth.Username.Replace("/", "\")
            If instance.Domain <> "" And Not Auth.Username.Contains("\") Then
                Auth.Username = instance.Domain & "\" & Auth.Username
            End If

            'Clear the transaction
            DataHelper.ClearTransaction(MyConnection, MyTransaction)

            Dim tk As TokenInfo = Nothing
            If Auth.Type = 3 Then
                tk = ProcessToken(Auth.AppSecret)
                Auth.AppSecret = ""
                Auth.Username = tk.Username.ToUpper()
                Auth.Password = ""
                Auth.Remember = False
            End If

            'Get data from relevant cookie
            Dim cookieToken As TokenInfo = Nothing
            LoadAuthFromCookie(Auth, host, cookieToken)

            'Use the token if the cookie info was found.
            If cookieToken IsNot Nothing Then
                tk = cookieToken
            End If

            'Store in session for clients.
            WebSession(S_OBJECTS.ENCRYPTEDHOST) = InfoHelper.EncryptString(host, Nothing, WebSession(S_OBJECTS.CLIENTIV))

            'Finally set the host name. Done here so client can have access.
            DebugInfo("Request from host: " & host)

            MyUsername = Auth.Username
            Dim un As String = Auth.Username
            If un.Contains("\") Then un = un.Substring(un.IndexOf("\") + 1)
            WebSession(S_OBJECTS.CHECKUSERNAME) = SecurityHelper.HashString(un.ToLower() + Auth.Password)
            WebSession(S_OBJECTS.CONNSTRING) = String.Format(instance.ConnectionString, Auth.Username, Auth.Password)

            'Check if user is db_owner;
            DebugInfo("Checking DB Owner")
            IsDBOwner = DataHelper.IsDatabaseOwner(CStr(WebSession(S_OBJECTS.CONNSTRING)), GetUsername())

            'Check for maintenance mode.
            If GlobalWebSession(G_OBJECTS.MAINTENANCEMODE) IsNot Nothing Then
                Dim maintenance As Object() = CType(GlobalWebSession(G_OBJECTS.MAINTENANCEMODE), Object())
                If Not IsDBOwner And Now >= maintenance(0) Then
                    Throw New Exception(CType(maintenance(1), String))
                End If
            End If

            'Check if user is designer;
            DebugInfo("Checking Designer")
            IsDesigner = DataHelper.IsDesigner(CStr(WebSession(S_OBJECTS.CONNSTRING)), GetUsername())

            'Check if user is customizer;
            DebugInfo("Checking Customizer")
            IsCustomizer = DataHelper.IsCustomizer(CStr(WebSession(S_OBJECTS.CONNSTRING)), GetUsername())

            'Create a new Transaction.
            DebugInfo("Creating a new transaction")
            Dim conn As Object = Nothing
            Dim trans As Object = Nothing
            trans = DataHelper.GetTransaction(GetUsername(), conn, trans, CStr(WebSession(S_OBJECTS.CONNSTRING)), False)
            MyConnection = conn
            MyTransaction = trans

            'Get the license.
            DebugInfo("Loading the license")
            Dim userLicense = License()
            If userLicense Is Nothing Then
                Throw New Exception("License file not found. Please contact support")
            Else
                MyLicense = userLicense
                'Copy the license to the auth object so that the client receives the info.
                Auth.License = New LicenseInfo()
                Auth.License.Copy(userLicense, True)
            End If

            'Check if host is allowed.
            If GUIAllowed Then
                If HttpContext.Current.Request.UrlReferrer IsNot Nothing AndAlso HttpContext.Current.Request.UrlReferrer.Query.ToLower().Contains("mobile=true") And userLicense.MobileAllowed.ToLower() <> "true" Then
                    Throw New Exception("You are not licensed to use " & BrandingHelper.APP_NAME & " mobile version. Please contact support.")
                End If


                Dim pst As Date
                If userLicense.PreSales.ToLower() = "true" AndAlso Date.TryParse(userLicense.JoinDate, pst) Then
                    pst = pst.AddDays(30)
                    ApplicationMessage("This is a pre-sales version of " & BrandingHelper.APP_NAME & ".<br/>Your access will expire on " & pst.ToString("dd-MM-yyyy"))
                End If

                If CheckLicenseExpiry() Then
                    ApplicationMessage(GlobalLanguage("S_LICENSEEXPIRED"), "if (!Application.IsInMobile())Application.App.LoadPage('VP$LicenseViewer');")
                End If

            End If

            DebugInfo("Checking if host is allowed")
            If DataHelper.CheckHost(CStr(WebSession(S_OBJECTS.CONNSTRING)), host) = False Then ThrowError("ERR_INVREQ", "", "", "", "")

            Dim failedLogins As Collection = CType(GlobalWebSession(G_OBJECTS.FAILEDLOGIN), Collection)
            If failedLogins.Contains(Auth.Username) Then
                Dim fl As FailedLoginInfo = CType(failedLogins(Auth.Username), FailedLoginInfo)
                If fl.Locked Then InvalidLogin()
            End If

            DebugInfo("Getting User")
            Dim user As RecordSetInfo = GetUser("")
            If user Is Nothing Then Throw New Exception("Your username or password is invalid.")
            If user.GetValue("Enabled") = False Then
                DebugInfo("User is Disabled. Disconnecting...")
                InvalidLogin()
            End If

            If tk Is Nothing Then
                If user.GetValue("Login Type") = "Login" Then
                    Dim pass = Auth.Password
                    DebugInfo("Checking password hash")
                    pass = SecurityHelper.HashString(pass)
                    If user.GetValue("Password") <> pass Then
                        DebugInfo("Bad Password")
                        InvalidLogin()
                    End If
                ElseIf user.GetValue("Login Type") = "Windows" Then
                    If WindowsUser() = "" Then
                        DebugInfo("Invalid windows user.")
                        InvalidLogin()
                    ElseIf Auth.Username.ToLower() <> WindowsUser().ToLower() Then
                        DebugInfo("Invalid windows user.")
                        InvalidLogin()
                    End If
                Else
                    DebugInfo("Invalid login type.")
                    InvalidLogin()
                End If
            End If


            DebugInfo("Reset failed logins.")
            If failedLogins.Contains(Auth.Username) Then
                failedLogins.Remove(Auth.Username)
            End If

            'Add cookie or not.
            If Auth.Type = 2 Or Auth.Remember Then
                DebugInfo("Login via secure cookie")
                Dim cookieValue = Auth.Username & "|" & Auth.Password & "|" & host.ToLower()
                cookieValue = CompileCookie(cookieValue)
                Auth.Remember = True
                CreateLoginCookie(Auth.Instance & Auth.Type.ToString(), cookieValue)
            ElseIf Auth.Type = 3 Then
                Dim cookieValue = "TOKEN|" & Auth.Username & "|" & host.ToLower()
                cookieValue = CompileCookie(cookieValue)
                CreateLoginCookie(Auth.Instance & Auth.Type.ToString(), cookieValue)
            Else
                DebugInfo("Remove secure cookie")
                RemoveLoginCookie(Auth.Instance & Auth.Type.ToString())
            End If

            Auth.Password = ""

            If IsDBOwner = False And GetLicense() IsNot Nothing Then
                DebugInfo("Checking user security")
                If UserHasSecurity(GetUsername()) = False Then Throw New Exception(String.Format(GlobalLanguage("ERR_SECURITYNOTFOUND"), GetUsername()))
            End If

            If IsDBOwner = False Then
                MyUserSecurity = GetSecurity(GetUsername())
            End If

            'Record level security. Changes to this need to be reflected in the client
            DebugInfo("Getting record level security.")
            WebSession(S_OBJECTS.RECORDLEVELSECURITY) = GetRecordSecurity(GetUsername())
            If tk IsNot Nothing AndAlso tk.Security IsNot Nothing Then
                For Each sd As String() In tk.Security
                    WebSession(S_OBJECTS.RECORDLEVELSECURITY).Add(sd)
                Next

            End If

            m_loadedSecurity = True

            Try
                WebSession(S_OBJECTS.CHANGELOGSETUP) = GetChangeLogSetup()
                WebSession(S_OBJECTS.CHANGELOGFIELDS) = GetChangeLogFields()
            Catch ex As Exception

            End Try

            Dim userSessions As List(Of RecordInfo) = RecordSet("VT$UserSession", "WHERE(Instance=CONST(" & Auth.Instance & "), Username=FILTER(<>PUBUSER))", False, New ArrayList(), New ArrayList(), New ArrayList(), False)
            Dim userCount As Integer = 1
            Try
                userCount = Integer.Parse(MyLicense.UserCount)
            Catch ex As Exception

            End Try

            If userSessions.Count > userCount Then
                Throw New Exception("Maximum user count has been reached.")
            End If

            'Log to the server

            Try
                If GUIAllowed Then

                    BeginTransaction()

                    Dim userSessionsLogin As List(Of RecordInfo) = RecordSet("VT$UserSession", "WHERE(Instance=CONST(" & Auth.Instance & "), Username=FILTER(<>PUBUSER))", False, New ArrayList(), New ArrayList(), New ArrayList(), False)

                    DataHelper.InsertSessionEvent(GetTransaction(), GetUsername(), "Login", Auth.Instance, userSessionsLogin.Count, "Login", Auth.ScreenType)

                    CommitTransaction()
                End If

            Catch ex As Exception

                Try
                    RollbackTransaction()
                Catch ex2 As Exception
                End Try
            End Try


            'Activity check
            DebugInfo("Generating check string.")

            CheckString = Auth.Username + InfoHelper.DefaultValue(HttpContext.Current.Request.UserAgent, "")

            DebugInfo("Finished auth for " & host)

            'Check updates
            CheckSolutionUpdates()

            Return Auth

        Catch ex As Exception
            Disconnect(False)
            Throw ex
        Finally
            If m_GUIAllowed Then
                TraceHelper.StopTrace()
            End If
        End Try

    End Function

    Private Sub InvalidLogin()

        Dim failedLogins As Collection = CType(GlobalWebSession(G_OBJECTS.FAILEDLOGIN), Collection)
        Dim fl As FailedLoginInfo
        If Not failedLogins.Contains(Auth.Username) Then
            fl = New FailedLoginInfo(Auth.Username)
            failedLogins.Add(fl, Auth.Username)
        Else
            fl = CType(failedLogins(Auth.Username), FailedLoginInfo)
        End If

        If fl.Locked Then Throw New Exception("Your username or password is invalid.")

        fl.Increase()

        Throw New Exception("Your username or password is invalid.")

    End Sub

    'Logout from the login
    Public Sub Logout()
        Try

            DebugInfo("Clearing transaction")

            'Clear everything.
            DataHelper.ClearTransaction(MyConnection, MyTransaction)

            If MyUserSecurity IsNot Nothing Then MyUserSecurity.Clear()

        Catch ex As Exception
        End Try
    End Sub

    'Disconnects user from service
    Public Sub Disconnect(clearcookie_ As Object)
        Try
            If WebSession(S_OBJECTS.DONOTKILL) = True Then
                WebSession(S_OBJECTS.KILLED) = True
                Exit Sub
            End If
        Catch ex As Exception
        End Try

        Try

            If GetUsername() <> "PUBUSER" Then

                Dim userSessions As List(Of RecordInfo) = RecordSet("VT$UserSession", "WHERE(Instance=CONST(" & Auth.Instance & "), Username=FILTER(<>PUBUSER))", False, New ArrayList(), New ArrayList(), New ArrayList(), False)
                Dim logoutMessage As String = "User Disconnected"
                If MyMessage = "KILLSESSION" Then
                    logoutMessage = "Session Killed"
                End If

                Try
                    If My.Settings.COMMIT_DEAD_SESSIONS Then
                        DataHelper.CommitTransaction(GetTransaction(), MyConnection, False)
                    End If
                Catch ex As Exception

                End Try

                ClearTransaction()
                BeginTransaction()
                DataHelper.InsertSessionEvent(GetTransaction(), GetUsername(), "Logout", Auth.Instance, userSessions.Count - 1, logoutMessage, Auth.ScreenType)
                CommitTransaction()
            End If

        Catch ex As Exception

        End Try

        Try

            If clearcookie_ Then
                DebugInfo("Remove secure cookie")
                If Auth.Type = 2 Then Auth.Type = 1
                RemoveLoginCookie(Auth.Instance & Auth.Type.ToString())
            End If

            'Let logout clear the transaction first.
            Logout()

            DebugInfo("Clearing session")

            RemoveSession(Auth.SessionID)

            DebugInfo("Disconnect complete")

        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Transaction Management"
    Public Sub ThreadStart()
        BeginTransaction()
    End Sub

    Public Sub ThreadEnd()
        CommitTransaction()
    End Sub

    Public Sub ThreadError()
        RollbackTransaction()
    End Sub

    'Begins a new transaction
    Public Function BeginTransaction() As Boolean
        'First check if a transaction has already been started.
        If TransactionStarted Then Return True

        'First clear the transaction.
        ClearTransaction()

        'Start the transaction
        DataHelper.NewTransaction(GetTransaction)
        TransactionStarted = True

        Return True
    End Function

    'Commits a transaction
    Public Function CommitTransaction() As Boolean
        If Not TransactionStarted Then
            ClearTransaction()
            Return True
        End If
        Try
            'Commit the transaction
            DataHelper.CommitTransaction(GetTransaction, MyConnection, False)

            'Clear the transaction
            ClearTransaction()
            TransactionStarted = False

            Return True
        Catch e As Exception
            ClearTransaction()
            TransactionStarted = False
            Throw e
        End Try
    End Function

    'Rolls back a transaction
    Public Function RollbackTransaction() As Boolean
        If Not TransactionStarted Then
            ClearTransaction()
            Return True
        End If
        Try
            'Rollback the transaction
            DataHelper.CommitTransaction(GetTransaction, MyConnection, True)
        Catch ex As Exception

        End Try

        ClearTransaction()
        TransactionStarted = False
        Return True
    End Function

    Private Sub ClearTransaction()
        Try
            'Clear the transaction
            DataHelper.ClearTransaction(MyConnection, MyTransaction)
        Catch e As Exception

        End Try
    End Sub

#End Region

#Region "Update Functionality"
    'Checks if the service has an update available
    Public Function CheckUpdates() As String
        Return CheckForUpdate(True)
    End Function

    Public Function CheckUpdatesSkipVersion() As String
        Return CheckForUpdate(False)
    End Function

    Private Function CheckForUpdate(ByVal checkVersion_ As Boolean) As String
        Try

            If URL_PLATFORM = "" Or Not IsDBOwner Then Return ""
            Dim inst As InstanceInfo = MyInstance
            LogDebug("Checking for updates...", 0)
            Dim downloader As New Net.WebClient()
            LogDebug("Checking " + URL_PLATFORM + "check.txt?r=" + Now.Ticks.ToString(), 0)
            downloader.DownloadFile(URL_PLATFORM + "check.txt?r=" + Now.Ticks.ToString(), HttpContext.Current.Request.PhysicalApplicationPath + "UpdateCheck.txt")
            Dim rdr As New StreamReader(HttpContext.Current.Request.PhysicalApplicationPath + "UpdateCheck.txt")
            Dim versionNo = rdr.ReadLine()
            Dim updateNotes = rdr.ReadToEnd()
            rdr.Close()

            Dim versionNumber As String = System.Text.RegularExpressions.Regex.Replace(versionNo.Split(New Char() {"="c})(1), "\p{C}+", "")

            LogDebug("Version Number: " & versionNumber, 0)

            If InfoHelper.CompareVersion(versionNumber) > 0 Then
                Return "A new version is available (" & versionNumber & "). Do you wish to update? " & (HttpContext.Current.Application.Count - 1).ToString & " users will be logged out." & System.Text.RegularExpressions.Regex.Replace(updateNotes, "\p{C}+", "")
            ElseIf checkVersion_ = False Then
                Return "Do you wish to update? " & (HttpContext.Current.Application.Count - 1).ToString & " users will be logged out." & System.Text.RegularExpressions.Regex.Replace(updateNotes, "\p{C}+", "")
            End If

        Catch e As Exception
            LogException(e, 0)
        End Try

        Return ""
    End Function

    Private Sub CopyFiles(ByVal dir1_ As DirectoryInfo, ByVal dir2_ As DirectoryInfo)
        If dir2_.Exists = False Then
            dir2_.Create()
        End If

        Dim files() As FileInfo = dir1_.GetFiles()
        For i As Integer = 0 To files.Length - 1
            Dim fil As FileInfo = files(i)
            Dim destPath As String = Path.Combine(dir2_.FullName, fil.Name)
            If File.Exists(destPath) = True Then
                File.Delete(destPath)
            End If

            File.Copy(fil.FullName, destPath, True)
        Next

        Dim dirs() As DirectoryInfo = dir1_.GetDirectories()
        For Each dir As DirectoryInfo In dirs
            If dir.Name <> "Backup" Then
                Dim destPath As String = Path.Combine(dir2_.FullName, dir.Name)
                CopyFiles(dir, New DirectoryInfo(destPath))
            End If
        Next
    End Sub

    Private Sub BackupWebsite()
        Dim dir2_ As New DirectoryInfo(HttpContext.Current.Request.PhysicalApplicationPath & "Backup")
        If dir2_.Exists = True Then
            dir2_.Delete(True)
        End If

        dir2_.Create()

        Dim dir1_ As New DirectoryInfo(HttpContext.Current.Request.PhysicalApplicationPath)
        CopyFiles(dir1_, dir2_)
    End Sub

    Public Function GetUpdates() As String
        Try

            If IsDBOwner = False Then Return ""

            BackupWebsite()

            Dim downloader As New Net.WebClient()
            downloader.DownloadFile(URL_PLATFORM + "Update.zip" + "?r=" + Now.Ticks.ToString(), HttpContext.Current.Request.PhysicalApplicationPath + "Update.zip")

            Dim zip As ZipFile = ZipFile.Read(HttpContext.Current.Request.PhysicalApplicationPath + "Update.zip")
            Dim e As ZipEntry
            For Each e In zip
                If e.FileName.ToLower() <> "bin/bravovo.framework.service.dll" Then
                    e.Extract(HttpContext.Current.Request.PhysicalApplicationPath, ExtractExistingFileAction.OverwriteSilently)
                End If
            Next

            DisconnectAllSessions()

            For Each e In zip
                If e.FileName.ToLower() = "bin/bravovo.framework.service.dll" Then
                    e.Extract(HttpContext.Current.Request.PhysicalApplicationPath, ExtractExistingFileAction.OverwriteSilently)
                End If
            Next


        Catch ex As Exception
            LogException(ex, 0)
        End Try

        Return ""
    End Function

#End Region

#Region "Global Search"
    Public Function Search(ByVal search_ As String) As List(Of Object)
        Return GlobalSearchHelper.Search(Auth, search_)
    End Function
#End Region

#Region "Maintenance Mode"
    Public Sub StartMaintenanceMode(ByVal msg_ As String, ByVal time_ As Date)
        If IsDBOwner Then
            GlobalWebSession(G_OBJECTS.MAINTENANCEMODE) = New Object() {time_, msg_}
        End If
    End Sub
    Public Sub EndMaintenanceMode()
        If IsDBOwner Then
            GlobalWebSession(G_OBJECTS.MAINTENANCEMODE) = Nothing
        End If
    End Sub

#End Region

#Region "Codehub"

    Public Function SaveSource(ByVal type_ As String, ByVal id_ As String, ByVal code_ As ArrayList) As Boolean

        CheckSuper()

        If type_ = "TABL" Then
            Dim table = CheckCacheForTable(m_auth.Instance, id_, GetTableCache)
            If table Is Nothing Then
                table = DataHelper.GetTable(id_, CType(GetLicense(), LicenseInfo), CType(GetTransaction(), SqlTransaction), False)
                AddTableToCache(m_auth.Instance, table, GetTableCache)
            End If

            Try
                table.InsertCode = CStr(code_(0))
                table.ModifyCode = CStr(code_(1))
                table.DeleteCode = CStr(code_(2))
                code_.RemoveAt(0)
                code_.RemoveAt(0)
                code_.RemoveAt(0)

                Dim i As Integer = 0

                For Each column As String In code_

                    table.Columns(i).ValidateCode = column
                    i += 1
                Next
            Catch ex As Exception

            End Try
        End If

        If type_ = "PAGE" Then
            Dim page As PageInfo = CheckCacheForPage(m_auth.Instance, id_, GetPageCache)
            If page Is Nothing Then
                page = DataHelper.GetPage(id_, CType(GetLicense(), LicenseInfo), CType(GetTransaction(), SqlTransaction))
                AddPageToCache(m_auth.Instance, page, GetPageCache)
            End If

            Try

                If page.OpenAction IsNot Nothing Then
                    page.OpenAction.ActionCode = CStr(code_(0))
                    code_.RemoveAt(0)
                End If

                If page.CloseAction IsNot Nothing Then
                    page.CloseAction.ActionCode = CStr(code_(0))
                    code_.RemoveAt(0)
                End If

                Dim i As Integer = 0
                For Each action As String In code_
                    page.Actions(i).ActionCode = action
                    i += 1
                Next
            Catch ex As Exception

            End Try
        End If

        If type_ = "CODE" Then
            Dim module_ As CodeModuleInfo = CheckCacheForCodeModule(m_auth.Instance, id_, GetCodeModuleCache)
            If module_ Is Nothing Then
                module_ = DataHelper.GetCodeModule(id_, CType(GetLicense(), LicenseInfo), CType(GetTransaction(), SqlTransaction))
                AddCodeModuleToCache(m_auth.Instance, module_, GetCodeModuleCache)
            End If

            module_.Code = CStr(code_(0))
        End If

        Return True
    End Function

#End Region

#Region "Imports"

    'GetMessage - to get a long operation message.
    Public Function GetMessage() As String
        Return MyMessage
    End Function
    Public Sub EmailPDF(ByVal html_ As String, ByVal name_ As String, ByVal subject_ As String, ByVal body_ As String, ByVal to_ As String, ByVal from_ As String, ByVal cc_ As String, ByVal bcc_ As String, ByVal landscape_ As Boolean, ByVal receipt_ As Boolean)
        Dim pdfBytes = ApplicationHelper.HTMLToPDF(html_, landscape_)
        EmailHelper.SendEmail(Me, body_, from_, to_, subject_, cc_, bcc_, pdfBytes, name_, receipt_)

    End Sub

    Public Function ImportData(ByVal name_ As String, ByVal importTemplate_ As Integer, ByVal fillTemplate_ As Boolean) As List(Of String)
        Dim ret As List(Of String) = New List(Of String)()

        Dim data As Object() = ApplicationHelper.GetFile(name_)

        Try

            Try
                BeginTransaction()
            Catch ex As Exception

            End Try

            Dim dta As String() = DirectCast(data(1), String())
            Dim CSV As String = String.Join("", dta)
            CSV = CSV.Substring(CSV.IndexOf("base64,") + 7)
            Dim bytes() As Byte = Convert.FromBase64String(CSV)
            Dim csvData As String = System.Text.Encoding.UTF8.GetString(bytes)
            Dim stringReader As New StringReader(csvData)
            Dim parser As New Microsoft.VisualBasic.FileIO.TextFieldParser(stringReader)
            Dim rec As New RecordData(GetTransaction(), GetLicense())

            Dim lineInfo As RecordSetInfo = New RecordSetInfo("Xpress Import Line")
            lineInfo.View = "WHERE(Header ID=CONST(" & importTemplate_.ToString() & "))"

            Dim fields As List(Of RecordInfo) = New List(Of RecordInfo)()
            If fillTemplate_ = True Then
                RecordDeleteAll(lineInfo)
            Else
                fields = rec.FindSet(lineInfo)
            End If

            Dim header As List(Of RecordInfo) = DataHelper.FindSet("Xpress Import Header", "WHERE(ID=CONST(" & importTemplate_.ToString() & "))", GetTransaction(), GetLicense(), Nothing)
            If header.Count = 0 Then
                Throw New Exception("Cannot find import template")
            End If

            Dim lastKeys As List(Of String) = New List(Of String)()
            Dim inserted As Integer = 0
            Dim updated As Integer = 0
            Dim skipped As Integer = 0
            Dim errored As Integer = 0
            Dim total As Integer = 0
            GlobalConstants.SECURITY_MODE = False

            Dim table As TableInfo = TableFetch(CType(header(0).GetValue("Import Table"), String), True)

            parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
            parser.SetDelimiters(",")

            Dim first As Boolean = True

            While Not parser.EndOfData

                Dim inputCols As String() = parser.ReadFields()

                Dim rec2 As RecordSetInfo = New RecordSetInfo(table.Name)
                If fillTemplate_ = False Then
                    rec.Init(rec2, table)
                End If
                Dim columns As List(Of RecordInfo) = New List(Of RecordInfo)
                total += 1
                MyMessage = "Processing row: " & total.ToString()

                Dim index As Integer = 0
                For Each column As String In inputCols
                    If index > fields.Count - 1 And fillTemplate_ = False And first = False Then Exit For

                    'Filling the template
                    If fillTemplate_ And first Then
                        Dim colRecCheck As List(Of RecordInfo) = RecordSet("VT$Columns", "WHERE(TableName=CONST(" + header(0).GetValue("Import Table") + "), Name=CONST(" + column + "))", False, New ArrayList(), New ArrayList(), New ArrayList(), False)
                        Dim lineRec As RecordSetInfo = New RecordSetInfo("Xpress Import Line")
                        rec.Init(lineRec)
                        lineRec.SetValue("Header ID", importTemplate_)
                        lineRec.SetValue("Import Table", header(0).GetValue("Import Table"))
                        lineRec.SetValue("From Field Name", column)
                        If colRecCheck.Count > 0 AndAlso colRecCheck(0).GetValue("HideFromImport") = False Then
                            lineRec.SetValue("To Field Name", column)
                            lineRec.SetValue("Validate on Import", colRecCheck(0).GetValue("ValidateOnImport"))
                        End If
                        rec.Insert(lineRec, Nothing, False)
                    End If

                    If fillTemplate_ = False And first = False Then
                        Dim field As RecordInfo = fields(index)
                        If field.GetValue("To Field Name") IsNot Nothing And field.GetValue("To Field Name") <> "" Then

                            If column = "" Then column = Nothing
                            rec2.SetValue(CType(field.GetValue("To Field Name"), String), column)

                            If field.GetValue("Record Match") = True And column IsNot Nothing Then
                                columns = RecordSet(CType(header(0).GetValue("Import Table"), String), "WHERE(" + field.GetValue("To Field Name") + "=CONST(" + column + "))", False, New ArrayList(), New ArrayList(), New ArrayList(), False)
                            End If
                        End If
                    End If

                    index += 1
                Next

                If first = False And fillTemplate_ = False Then
                    Try
                        Dim conflict As String = CType(header(0).GetValue("Conflict Resolution"), String)
                        If columns.Count > 0 Then


                            If conflict = "Update" Then
                                For Each column As RecordInfo In columns
                                    For Each field As RecordInfo In fields
                                        Dim columnName As String = CType(field.GetValue("To Field Name"), String)
                                        If columnName IsNot Nothing And columnName <> "" Then
                                            column.SetValue(columnName, rec2.GetValue(columnName))
                                        End If

                                    Next
                                    Dim inc As New RecordSetInfo(column.Table)
                                    rec.Init(inc, table)
                                    inc.Record = column
                                    inc.xRecord = column
                                    rec.Modify(inc, table, False, True)
                                    updated += 1
                                    lastKeys.Add(column.RecID)
                                Next
                            ElseIf conflict = "Create Duplicate" Then
                                rec.Insert(rec2, table, False, False, True)
                                inserted += 1
                                lastKeys.Add(rec2.Record.RecID)
                            Else
                                skipped += 1
                            End If
                        Else
                            rec.Insert(rec2, table, False, False, True)
                            inserted += 1
                            lastKeys.Add(rec2.Record.RecID)
                        End If


                    Catch ex As Exception
                        errored += 1
                        If ret.Count < 10 Then
                            ret.Add(ex.Message)
                        ElseIf ret.Count = 10 Then
                            ret.Add("(some errors were omitted)")
                        End If
                    End Try
                End If

                first = False
                If fillTemplate_ = True Then Exit While
            End While

            MyMessage = "Finishing..."

            Try
                CommitTransaction()
            Catch ex As Exception
                Throw ex
            End Try

            GlobalConstants.SECURITY_MODE = True

            ret.Add("<br/>Inserted: " & inserted.ToString() & "<br/>Updated: " & updated.ToString() & "<br/>Skipped: " & skipped.ToString() & "<br/>Errored: " & errored.ToString())

            ret.Add(ApplicationHelper.ToJSON(lastKeys))

        Catch ex As Exception
            GlobalConstants.SECURITY_MODE = True
            Try
                RollbackTransaction()
            Catch ex2 As Exception

            End Try
            Throw New Exception("Unable to import data. Error: " & ex.Message)
        End Try


        Return ret

    End Function

#End Region

#Region "Misc Public Methods"

    Public Function BatchProcess(ByVal insert_ As ArrayList, ByVal modify_ As ArrayList, ByVal delete_ As ArrayList) As List(Of String)
        Dim arr As ArrayList = New ArrayList()
        For Each i As Object In insert_
            Dim record As RecordInfo = New RecordInfo(i)
            record.NewRecord = True
            arr.Add(New RecordProcessInfo(record, "INS", record.Timestamp))
        Next

        For Each m As Object In modify_
            Dim record As RecordInfo = New RecordInfo(m)
            arr.Add(New RecordProcessInfo(record, "MOD", record.Timestamp))
        Next

        For Each d As Object In delete_
            Dim record As RecordInfo = New RecordInfo(d)
            arr.Add(New RecordProcessInfo(record, "DEL", record.Timestamp))
        Next

        Return ApplicationHelper.BatchProcess(arr, Me, True, Not TransactionStarted)

    End Function

    'Handles built in methods for the table.
    Public Function HandleBuiltIn(ByVal id_ As String, ByVal method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing) As Object
        If id_.StartsWith("VT$") Or id_.StartsWith("VP$") Then
            Try
                Dim objType As Type = System.Type.GetType("Bravovo.Framework.Service.Virtual." & id_.Replace("VT$", "Tables.").Replace("VP$", "Pages."))
                If objType Is Nothing Then Throw New Exception("Virtual Object " & id_ & " does not exist on the server.")
                Dim obj As Object = System.Activator.CreateInstance(objType, Auth)
                Return objType.InvokeMember("HandleRequest", BindingFlags.InvokeMethod, Nothing, obj, New Object() {method_, arg1_, arg2_, arg3_})
            Catch ex As Exception
                If ex.Message = GlobalLanguage("SYS_REFLECTERROR") Then ex = ex.InnerException
                Throw ex
            End Try
        Else
            Try
                Dim objType As Type = System.Type.GetType("Bravovo.Framework.Service.Virtual.Tables." & id_)
                If objType IsNot Nothing Then
                    Dim obj As Object = System.Activator.CreateInstance(objType, Auth)
                    Return objType.InvokeMember("HandleRequest", BindingFlags.InvokeMethod, Nothing, obj, New Object() {method_, arg1_, arg2_, arg3_})
                End If

                objType = System.Type.GetType("Bravovo.Framework.Service.Virtual.Pages." & id_)

                If objType IsNot Nothing Then
                    Dim obj As Object = System.Activator.CreateInstance(objType, Auth)
                    Return objType.InvokeMember("HandleRequest", BindingFlags.InvokeMethod, Nothing, obj, New Object() {method_, arg1_, arg2_, arg3_})
                End If
            Catch ex As Exception
                'Ignore errors if no builtin exists.
            End Try


            Return Nothing
        End If

    End Function

    Public Function CreateNewUID() As String
        Return GetUID()
    End Function

    Public Function GetProfileImage(ByVal user_ As String) As Object()
        Dim user As RecordSetInfo = GetUser(user_)
        If user Is Nothing Then Throw New Exception("")
        Dim img As String = CType(user.GetValue("User Image"), String)
        If img Is Nothing Or img = "" Then Throw New Exception("Image not found")
        Return New Object() {img, user.GetValue("User Image Type")}
    End Function

    Public Function UpdateProfileImage(ByVal type_ As String, ByVal img_ As String) As String
        Try
            If type_.StartsWith("image/") = False Then Throw New Exception("Invalid image type.")
            Dim user As RecordSetInfo = GetUser("")
            If user Is Nothing Then Throw New Exception("User not found: " & Auth.Username)
            user.SetValue("User Image", img_)
            user.SetValue("User Image Type", type_)
            Dim rdh As New RecordData(GetTransaction(), GetLicense())
            rdh.Modify(user, True)

            If GlobalWebSession(G_OBJECTS.USERSPROFILEIMAGES) IsNot Nothing Then
                Dim i As Integer = 0
                While i < GlobalWebSession(G_OBJECTS.USERSPROFILEIMAGES).Count
                    If GlobalWebSession(G_OBJECTS.USERSPROFILEIMAGES)(i)(2) = (Auth.Instance & Auth.Username).ToLower() Then
                        GlobalWebSession(G_OBJECTS.USERSPROFILEIMAGES).RemoveAt(i)
                        i -= 1
                    End If
                    i += 1
                End While
            End If
        Catch ex As Exception
            RollbackTransaction()
            Throw New Exception("Image upload failed: " & ex.Message)
        End Try

        Return img_
    End Function

    Public Sub CreateUser(ByVal username_ As String, ByVal password_ As String)
        CheckSuper()
        Dim td As New TableData(GetTransaction(), GetLicense())
        td.CreateUser(username_, password_)
    End Sub

    Public Function GetUserLayout(ByVal username_ As String, ByVal page_ As String) As String
        Return DataHelper.SelectUserLayout(GetTransaction, username_, page_)
    End Function

    'NOT_PUBLISHED
    Public Sub SaveUserLayout(ByVal username_ As String, ByVal page_ As String, ByVal layout_ As String)
        If DataHelper.SelectUserLayout(GetTransaction, username_, page_) = "" Then
            DataHelper.InsertUserLayout(GetTransaction, layout_, username_, page_)
        Else
            DataHelper.UpdateUserLayout(GetTransaction, layout_, username_, page_)
        End If
    End Sub

    'NOT_PUBLISHED
    Public Sub DeleteUserLayout(ByVal username_ As String, ByVal page_ As String)
        DataHelper.DeleteUserLayout(GetTransaction, username_, page_)
    End Sub

    Private Function GetUser(Optional ByVal user_ As String = "") As RecordSetInfo
        If user_ = "" Then user_ = Auth.Username
        m_skipErrors = True
        Dim tinfo As TableInfo
        tinfo = TableFetch("Users View", True)
        m_skipErrors = False

        Try
            If tinfo Is Nothing Then tinfo = TableFetch("Xpress User", True)
            Dim rd As New RecordData(GetTransaction(), GetLicense())
            Dim rec As New RecordSetInfo(tinfo.Name)
            rd.Init(rec, tinfo)
            rec.View = "WHERE (Username=CONST(" & SanitizeSQL(user_) & "))"

            rd.FindSet(rec, tinfo, Nothing, False)

            If rec.Count = 0 Then Return Nothing

            Return rec

        Catch ex As Exception

        End Try

        Return Nothing

    End Function

    'NOT_PUBLISHED
    Public Function ExportUserLayout(ByVal user_ As String) As String
        Dim userLayoutInfo As UserLayoutInfo = New UserLayoutInfo()
        Dim layouts As ArrayList = New ArrayList()
        Dim layoutRecords = DataHelper.FindSet("Xpress User Layout", "WHERE(Username=CONST(" & SanitizeSQL(user_) & "))", GetTransaction(), GetLicense(), Nothing)

        For Each layoutRecord As RecordInfo In layoutRecords
            Dim pageLayoutInfo As PageLayoutInfo = New PageLayoutInfo()
            pageLayoutInfo.PageName = CType(layoutRecord.GetValue("Page Name"), String)
            pageLayoutInfo.Layout = CType(layoutRecord.GetValue("Layout"), String)
            layouts.Add(pageLayoutInfo)
        Next

        userLayoutInfo.PageLayouts = CType(layouts.ToArray(GetType(PageLayoutInfo)), PageLayoutInfo())


        Dim xml As String = ""
        Dim sww As StringWriter = New StringWriter()
        Dim ser As XmlSerializer = New XmlSerializer(GetType(UserLayoutInfo))
        ser.Serialize(sww, userLayoutInfo)
        xml = sww.ToString()
        Dim base64 As String = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(xml))

        Dim fileColl As Collection = CType(GlobalWebSession(G_OBJECTS.DOWNLOADS), Collection)
        Dim fileName As String = "UserLayout-" & Now.Ticks.ToString() & ".XML"
        Dim fileInfo As ApplicationFileInfo = New ApplicationFileInfo(fileName, base64.Length)
        fileInfo.Expires = Now.AddMinutes(20)
        fileInfo.MimeType = "application/xml"

        fileColl.Add(New Object() {fileInfo, base64}, fileName)
        Return fileInfo.Name
    End Function

    Public Sub ImportUserLayout(ByVal user_ As String, ByVal name_ As String)

        Dim data As Object() = ApplicationHelper.GetFile(name_)
        Dim userLayoutInfo As UserLayoutInfo

        Try
            Dim dta As String() = DirectCast(data(1), String())
            Dim xml As String = String.Join("", dta)
            xml = xml.Substring(xml.IndexOf("base64,") + 7)
            Dim bytes() As Byte = Convert.FromBase64String(xml)
            Dim xmlData As String = System.Text.Encoding.UTF8.GetString(bytes)
            Dim dcr As XmlSerializer = New XmlSerializer(GetType(UserLayoutInfo))
            Dim rdr As StringReader = New StringReader(xmlData)
            userLayoutInfo = CType(dcr.Deserialize(rdr), UserLayoutInfo)
        Catch ex As Exception
            Throw New Exception("Unable to import XML. Error: " & ex.Message)
        End Try

        Try

            Dim rd As RecordData = New RecordData(GetTransaction, GetLicense())
            Dim ri As RecordSetInfo = New RecordSetInfo("Xpress User Layout")
            rd.Init(ri)
            ri.View = "WHERE(Username=CONST(" & SanitizeSQL(user_) & "))"
            rd.DeleteAll(ri, Nothing)


            For Each l As PageLayoutInfo In userLayoutInfo.PageLayouts
                Dim rec As RecordSetInfo = New RecordSetInfo("Xpress User Layout")
                rd.Init(rec)
                rec.SetValue("Username", SanitizeSQL(user_))
                rec.SetValue("Page Name", l.PageName)
                rec.SetValue("Layout", l.Layout)

                rd.Insert(rec, Nothing, False)
            Next
        Catch ex As Exception

            RollbackTransaction()
        End Try


    End Sub


#End Region

#Region "File Transfer"

    Public Function CreateFileForUpload(ByVal name_ As String, ByVal length_ As Long, ByVal chunkSize_ As Integer, ByVal mime_ As String) As ApplicationFileInfo
        If length_ < chunkSize_ Then
            chunkSize_ = 1
        Else
            chunkSize_ = CType(Math.Ceiling(length_ / chunkSize_), Integer)
        End If

        Dim chunksInfo(chunkSize_) As String
        Dim ret As ApplicationFileInfo = ApplicationHelper.CreateFileForUpload(name_, length_, chunksInfo, mime_)
        ret.Length = length_
        Return ret
    End Function

    Public Function UploadChunk(ByVal name_ As String, ByVal chunk_ As Integer, ByVal chunkData_ As String) As String
        Return ApplicationHelper.UploadChunk(name_, chunk_, chunkData_)
    End Function

    Public Function DownloadChunk(ByVal name_ As String, ByVal chunk_ As Integer, ByVal chunkSize_ As Integer) As String
        Return ApplicationHelper.DownloadChunk(name_, chunk_, chunkSize_)
    End Function

#End Region

#Region "Solution Management"

    'Checks if an update exists on the network for a specific solution.
    Private Sub CheckSolutionUpdates()

        If Not IsDBOwner Or Not My.Settings.CHECK_UPDATES Then Return

        If m_GUIAllowed Then TraceHelper.StartTrace("CheckSolutionUpdates", "ServiceLayer")

        Try

            Dim lastCheck As Date = CType(GlobalWebSession(G_OBJECTS.GLOBALUPDATECHECK)(Auth.Instance), Date)
            If lastCheck > Now.AddMinutes(-10) Then Return

            GlobalWebSession(G_OBJECTS.GLOBALUPDATECHECK).Remove(Auth.Instance)
        Catch ex As Exception

        End Try
        GlobalWebSession(G_OBJECTS.GLOBALUPDATECHECK).Add(Now, Auth.Instance)

        Dim solution As RecordInfo
        Dim record As RecordSetInfo
        Dim solutions As List(Of RecordInfo)
        Dim dr As RecordData = New RecordData(CType(GetTransaction(), SqlTransaction), CType(GetLicense(), LicenseInfo))
        dr.TraceMode = False
        record = New RecordSetInfo("Xpress Solution")
        solutions = dr.FindSet(record, TableFetch("Xpress Solution", True), Nothing, False)


        For Each solution In solutions
            If solution.GetValue("URL") <> "" Then
                Try
                    Dim msg As String = CheckUpdate(Me, solution)
                    If msg <> "" Then
                        SendNotification(GetUsername(), msg + "<p><a style='cursor: pointer;' onclick='Application.App.UpdateSolution(""" + solution.GetValue("URL") + """);'><u>Yes</u></a> &nbsp; <a style='cursor: pointer;' onclick=''><u>No</u></a></p>", "", False, False)
                    End If
                Catch ex As Exception

                End Try
            End If


        Next

        If m_GUIAllowed Then TraceHelper.StopTrace()
    End Sub

    'Gets information of a solution which is used to determine if an update is available.
    Public Function SolutionCheckVersion(ByVal sol_ As RecordInfo)
        Return CheckUpdate(Me, sol_)
    End Function

    'Downloads and updates selected solution.
    Public Function SolutionUpdate(ByVal url_ As String) As String
        CheckSuper()
        Dim rtn As String = UpdateSolution(Me, url_, True)

        GlobalTableCache = CreateCache()
        GlobalPageCache = CreateCache()
        GlobalCodeModuleCache = CreateCache()
        Return rtn
    End Function

    'Downloads and updates selected solution. This is available for support technicians.
    Public Function SolutionUpdateForce(ByVal url_ As String) As String
        CheckSuper()
        Dim rtn As String = UpdateSolution(Me, url_, False)

        GlobalTableCache = CreateCache()
        GlobalPageCache = CreateCache()
        GlobalCodeModuleCache = CreateCache()
        Return rtn
    End Function

    Public Sub SolutionToggle(ByVal sol_ As String)
        CheckSuper()

        Dim table As TableInfo = TableFetch("Xpress Solution", True)
        Dim dr As RecordData = New RecordData(CType(GetTransaction(), SqlTransaction), CType(GetLicense(), LicenseInfo))
        dr.TraceMode = False
        Dim record As RecordSetInfo = New RecordSetInfo("Xpress Solution")
        dr.Init(record, table)
        record.Filter("Name", sol_)
        dr.FindSet(record, table, Nothing, False)
        If record.Count = 0 Then Throw New Exception("Solution not found: " & sol_)
        record.SetValue("Enabled", Not record.GetValue("Enabled"))
        dr.Modify(record, table, True, True)
    End Sub

    Public Sub AfterUpdate()

    End Sub

    Public Sub PublishVersion(ByVal solution_ As String, ByVal version_ As String, ByVal notes_ As String)
        Dim json As String = ToJSON(DataHelper.GenerateSolutionForPublish(solution_, version_, notes_, GetTransaction(), CType(GetLicense(), LicenseInfo)))

        'Create solution table
        Dim solVersion As RecordSetInfo = RecordInit("Xpress Solution Version", "")
        solVersion.CalculatedFields.Add("Objects")
        solVersion.SetValue("Solution", solution_)
        solVersion.SetValue("Version", version_)
        solVersion.SetValue("Published", True)
        solVersion.SetValue("Objects", json)
        solVersion.SetValue("Date", Now)
        solVersion.SetValue("Update Notes", notes_)

        RecordInsert(solVersion, False)

    End Sub

    'Creates a solution object for export.
    Public Function ExportIndividualObjects(ByVal view_ As String, ByVal src_ As Boolean) As String
        CheckSuper()
        Return SolutionHelper.ExportObjects(Me, view_, src_, True)
    End Function

    'Creates a solution object for export.
    Public Function ExportObjects(ByVal view_ As String, ByVal src_ As Boolean) As String
        CheckSuper()
        Return SolutionHelper.ExportObjects(Me, view_, src_, False)
    End Function

    'Creates a solution object for export.
    Public Function ExportObjectBackup(ByVal view_ As String, ByVal src_ As Boolean) As String
        CheckSuper()
        Return SolutionHelper.ExportObjectBackup(Me, view_, src_)
    End Function

    Public Sub RollbackObject(ByVal view_ As String)
        CheckSuper()
        DataHelper.RollbackObject(view_, GetTransaction(), GetLicense(), Auth.Instance, GetTableCache(), GetPageCache(), GetCodeModuleCache)

    End Sub

    Public Function UploadObjects(ByVal name_ As String) As String
        CheckSuper()
        Return SolutionHelper.UploadObjects(Me, name_)
    End Function

    Public Function MergeObjects(ByVal name_ As String) As String
        CheckSuper()
        Return SolutionHelper.MergeObjects(Me, name_)
    End Function

    Public Function SplitObjects(ByVal name_ As String) As String
        CheckSuper()
        Return SolutionHelper.SplitObjects(Me, name_)
    End Function

    Public Function GetDependencies(ByVal view_ As String) As String
        CheckSuper()
        Return SolutionHelper.GetDependencies(Me, view_)
    End Function


    Public Sub ResyncTables(ByVal view_ As String)
        CheckSuper()
        SolutionHelper.ResyncTables(Me, view_)
    End Sub

#End Region

#Region "Extension Management"

    'Uploads an extension and reloads the extensions.
    Public Function UploadExtension(ByVal name_ As String) As String
        CheckSuper()

        Dim extensionsPath As String = Path.GetFullPath(HttpContext.Current.Request.PhysicalApplicationPath & "Extensions\")
        Dim filePath As String = Path.GetFullPath(Path.Combine(extensionsPath, name_))
        If Not filePath.StartsWith(extensionsPath, StringComparison.OrdinalIgnoreCase) OrElse filePath.Length = extensionsPath.Length Then
            Throw New Exception("Invalid Request")
        End If

        Dim chunks As String() = DirectCast(ApplicationHelper.GetFile(name_)(1), String())
        Dim fileData As String = String.Join("", chunks)
        fileData = fileData.Substring(fileData.IndexOf("base64,") + 7)
        Dim bytes() As Byte = Convert.FromBase64String(fileData)


        Dim fileInfo As New FileInfo(filePath)

        If fileInfo.Exists Then fileInfo.Delete()
        Directory.CreateDirectory(extensionsPath)

        Dim fs As New FileStream(filePath, FileMode.OpenOrCreate)
        fs.Write(bytes, 0, bytes.Length)
        fs.Close()

        LoadExtensions(HttpContext.Current.Request.PhysicalApplicationPath)

        Return "Uploaded extension successfully"
    End Function

    Private Sub CheckSuper()
        If IsDBOwner = False Then Throw New Exception("Invalid Request")
    End Sub

#End Region

#Region "Offline"

    Public Function DownloadDataPack(ByVal pack_ As Integer) As String()
        Return OfflineHelper.DownloadDataPack(Auth, pack_)
    End Function

    Public Function GetOfflineCookie() As String
        Return OfflineHelper.GetOfflineCookie(Auth)
    End Function

    Public Function UploadDataPack(ByVal name_ As String) As List(Of String)
        Return OfflineHelper.UploadDataPack(Auth, name_)
    End Function

    Public Sub DownloadedDataPack(ByVal name_ As String)
        OfflineHelper.UpdateDataPackStatus(name_, Me, "Downloaded")
    End Sub

#End Region

#Region "Notifications/Change Logs"

    Public Sub SendNotification(ByVal user_ As String, ByVal message_ As String, ByVal options_ As String, Optional skipUser_ As Boolean = False, Optional sendFromCurrent_ As Boolean = True)
        If m_GUIAllowed = True Then
            Dim sendFrom As String = GetUsername()
            If sendFromCurrent_ = False Then sendFrom = ""
            If user_ = "" Then
                Dim sessions As ArrayList = New ArrayList()
                For i As Integer = 0 To HttpContext.Current.Application.Count - 1
                    If HttpContext.Current.Application(i)(S_OBJECTS.TYPE) = "SESSIONTYPE" Then
                        Dim username As String = CType(HttpContext.Current.Application(i)(S_OBJECTS.USERNAME), String)
                        If sessions.Contains(username) = False Then
                            SyncLock Notifications
                                Notifications.Add(New NotificationInfo(username, message_, options_, sendFrom, Auth.Instance.ToLower(), Now.AddMinutes(5)))
                            End SyncLock
                            sessions.Add(username)
                        End If
                    End If
                Next
            Else
                SyncLock Notifications
                    Notifications.Add(New NotificationInfo(user_, message_, options_, sendFrom, Auth.Instance.ToLower(), Now.AddMinutes(5)))
                End SyncLock
            End If
        End If
    End Sub

    Public Function GetNotifications() As ArrayList
        Dim userNotifications As ArrayList = New ArrayList()
        Dim i As Integer = 0
        SyncLock Me.Notifications
            While i < Me.Notifications.Count
                Dim notification As NotificationInfo = Me.Notifications(i)
                If notification Is Nothing Then
                    Me.Notifications.RemoveAt(i)
                Else
                    If notification.Expires < Now Then
                        Me.Notifications.RemoveAt(i)
                        i -= 1
                    Else
                        Try

                            If notification.SendTo.ToLower() = Auth.Username.ToLower() And notification.Instance = Auth.Instance.ToLower() Then
                                userNotifications.Add(New Object() {notification.SendTo, notification.Message, notification.Options, notification.SendFrom})
                                Me.Notifications.RemoveAt(i)
                                i -= 1
                            End If
                        Catch ex As Exception
                            Me.Notifications.RemoveAt(i)
                            i -= 1
                        End Try

                    End If
                    i += 1
                End If
            End While
        End SyncLock

        Return userNotifications
    End Function

    Public Sub StatusBar(ByVal msg_ As String, Optional ByVal color_ As String = "#FFFFA6")

        SendNotification(GetUsername(), msg_, "statusbar: true, statuscolor: '" & color_ & "'", False, False)

    End Sub
    Public Sub ApplicationMessage(ByVal msg_ As String, Optional ByVal callback_ As String = "", Optional ByVal title_ As String = "Application Message")
        Dim pCallback As String = ""
        If callback_ <> "" Then pCallback = ", messagecallback: '" & callback_ & "'"
        SendNotification(GetUsername(), msg_, "messagebox: true, messagetitle: '" & title_.Replace("'", "\'") & "'" & pCallback, False, False)
    End Sub


    Private Function GetChangeLogSetup() As List(Of RecordInfo)
        Dim rec As New RecordData(CType(GetTransaction(), SqlTransaction), CType(GetLicense(), LicenseInfo))
        Dim info As New RecordSetInfo("Xpress Change Log Setup")
        Return rec.FindSet(info, TableFetch("Xpress Change Log Setup", True), Nothing, False)
    End Function
    Private Function GetChangeLogFields() As List(Of RecordInfo)
        Dim rec As New RecordData(CType(GetTransaction(), SqlTransaction), CType(GetLicense(), LicenseInfo))
        Dim info As New RecordSetInfo("Xpress Change Log Fields")
        Return rec.FindSet(info, TableFetch("Xpress Change Log Fields", True), Nothing, False)
    End Function


#End Region

#Region "Permissions"

    Public Sub ApplyPermissions(ByRef rec_ As RecordSetInfo)
        For Each sd As String() In CType(WebSession(S_OBJECTS.RECORDLEVELSECURITY), IEnumerable)
            If sd(0) = rec_.Table Then
                rec_.Filter(sd(1), sd(2))
            End If
        Next
    End Sub

#End Region

#Region "Record Management"
    Public Function RecordInit(ByVal name_ As String, ByVal view_ As String) As RecordSetInfo

        'RETURN DEFAULT VALUE OF BUILT IN LIBRARY
        Dim builtin As RecordSetInfo = HandleBuiltIn(name_, "RecordInit", view_)
        If builtin IsNot Nothing Then
            Return builtin
        End If

        Dim table As TableInfo = TableFetch(name_, True)

        Dim rec As New RecordData(CType(GetTransaction(), SqlTransaction), CType(GetLicense(), LicenseInfo))
        Dim recInfo As RecordSetInfo = New RecordSetInfo(name_)
        If rec.Init(recInfo, table) = False Then
            Throw New Exception(String.Format(GlobalLanguage("ERR_NOTABLE"), name_))
        End If
        Return recInfo
    End Function

    Public Function Multiset(ByVal multisetargs_ As ArrayList) As List(Of MultiSetRecordInfo)
        Dim arr As List(Of MultiSetRecordInfo) = New List(Of MultiSetRecordInfo)()
        For Each obj As Object In multisetargs_
            Dim arg As MultiSetArgumentInfo = New MultiSetArgumentInfo(obj)
            Dim rec As MultiSetRecordInfo = New MultiSetRecordInfo()
            If arg.Fetchtable Then rec.TableInfo = TableFetch(arg.Table, True)
            If arg.Fetchrecordset = True Then rec.RecordSetInfo = RecordInit(arg.Table, arg.View)
            rec.Obj = RecordSet(arg.Table, arg.View, arg.Reset, arg.Calcfields, arg.GroupFilters, arg.LookupCols, arg.Group)
            arr.Add(rec)
        Next

        Return arr
    End Function

    Public Function RecordSet(ByVal table_ As String, ByVal view_ As String, ByVal reset_ As Boolean, ByVal calcfields_ As ArrayList, ByVal groupFilters_ As ArrayList, ByVal lookupCols_ As ArrayList, ByVal group_ As Boolean) As Object
        If reset_ Then view_ = ""
        Dim rec As New RecordSetInfo(table_)
        rec.Table = table_
        rec.View = view_
        For Each calcField As String In calcfields_
            rec.CalculatedFields.Add(calcField)
        Next
        For Each lookupCol As String In lookupCols_
            rec.LookupFields.Add(lookupCol)
        Next

        For Each filter As Object In groupFilters_
            rec.GroupFilters.Add(New RecordFieldInfo(CType(filter("Name"), String), "", CType(filter("Value"), String), "", True))
        Next

        'Apply permissions
        ApplyPermissions(rec)
        rec.View = ApplicationHelper.ViewSubstitute(Auth, rec.View)

        'RETURN DEFAULT VALUE OF BUILT IN LIBRARY
        Dim builtin As List(Of RecordInfo) = HandleBuiltIn(rec.Table, "RecordSet", rec.View, lookupCols_)
        If builtin IsNot Nothing Then
            Return builtin
        End If

        Dim table As TableInfo = TableFetch(rec.Table, True)

        Dim rd As New RecordData(CType(GetTransaction(), SqlTransaction), CType(GetLicense(), LicenseInfo))

        rd.TraceMode = False

        If Not group_ Then
            Return rd.FindSet(rec, table, lookupCols_, False)
        Else
            rd.FindSet(rec, table, lookupCols_, True)
            Return rec.Count
        End If

    End Function

    'Retrieves a single list of records based on the primary keys
    Public Function RecordGet(ByVal table_ As String, ByVal filters_ As String) As List(Of RecordInfo)
        Dim rec As New RecordSetInfo(table_)
        rec.Table = table_
        Dim filters As New List(Of RecordFieldInfo)

        Dim count As Integer = 0
        Dim filterArray = filters_.Split("|")
        Dim table As TableInfo = TableFetch(table_, True)
        For Each column As ColumnInfo In table.Columns
            If column.PrimaryKey Then
                rec.View = InfoHelper.AddFilter(rec.View, column.Name, filterArray(count))
                count += 1
            End If
        Next

        'Apply permissions
        ApplyPermissions(rec)
        rec.View = ApplicationHelper.ViewSubstitute(Auth, rec.View)

        'RETURN DEFAULT VALUE OF BUILT IN LIBRARY
        Dim builtin As List(Of RecordInfo) = HandleBuiltIn(rec.Table, "RecordSet", rec.View, Nothing)
        If builtin IsNot Nothing Then
            Return builtin
        End If


        Dim rd As New RecordData(CType(GetTransaction(), SqlTransaction), CType(GetLicense(), LicenseInfo))
        Return rd.FindSet(rec, table, Nothing, False)
    End Function

    'Inserts a record into the database
    Public Function RecordInsert(ByVal rec_ As RecordSetInfo, ByVal ignoreExisting_ As Boolean) As RecordInfo

        'First check if this is allowed.
        If Not InfoHelper.CanInsert(CType(WebSession(S_OBJECTS.SECURITY), List(Of SecurityInfo)), "TABL", rec_.Table) Then
            Throw New Exception("You do not have permission to insert into Table " & rec_.Table)
        End If

        'Apply permissions
        ApplyPermissions(rec_)
        rec_.View = ApplicationHelper.ViewSubstitute(Auth, rec_.View)

        'Developer?
        CheckDeveloper(rec_)

        'RETURN DEFAULT VALUE OF BUILT IN LIBRARY
        Dim builtin As Object = HandleBuiltIn(rec_.Table, "RecordInsert", rec_)
        If builtin IsNot Nothing Then
            rec_.Record.NewRecord = False
            Return rec_.Record
        End If


        Dim table As TableInfo = TableFetch(rec_.Table, True)
        Dim rec As New RecordData(CType(GetTransaction(), SqlTransaction), CType(GetLicense(), LicenseInfo))
        rec.Insert(rec_, table, ignoreExisting_, False, True)
        LogEvent(Me, "INS", rec_)
        Return rec_.Record
    End Function

    'Modifies a record into the database
    Public Function RecordModify(ByVal rec_ As RecordSetInfo) As RecordInfo
        'First check if this is allowed.
        If Not InfoHelper.CanModify(CType(WebSession(S_OBJECTS.SECURITY), List(Of SecurityInfo)), "TABL", rec_.Table) Then
            Throw New Exception("You do not have permission to modify Table " & rec_.Table)
        End If

        ApplyPermissions(rec_)
        rec_.View = ApplicationHelper.ViewSubstitute(Auth, rec_.View)

        'Developer?
        CheckDeveloper(rec_)

        LogEvent(Me, "MOD", rec_)

        'RETURN DEFAULT VALUE OF BUILT IN LIBRARY
        Dim builtin As Object = HandleBuiltIn(rec_.Table, "RecordModify", rec_)
        If builtin IsNot Nothing Then
            Return rec_.Record
        End If

        Dim table As TableInfo = TableFetch(rec_.Table, True)
        Dim recData As New RecordData(CType(GetTransaction(), SqlTransaction), CType(GetLicense(), LicenseInfo))

        'Safety. Let's first try update foreign keys before we modify otherwise we'll lose the original record.
        For Each field As RecordFieldInfo In rec_.Record.Fields
            Dim originVal As Object = rec_.GetXValue(field.Name)

            If field.Name.StartsWith("FF$") Or IsDBNull(originVal) Or IsDBNull(field.Value) Or originVal Is Nothing Or field.Value Is Nothing Then Continue For

            'Check if the value has changed.
            If field.Value = originVal Then Continue For

            Try
                'Get foreign keys to this column
                Dim foreignKeyTable As TableInfo = TableFetch("Xpress Foreign Key", True)
                Dim foreignKeyRec As RecordSetInfo = New RecordSetInfo("Xpress Foreign Key")
                recData.Init(foreignKeyRec, foreignKeyTable)
                foreignKeyRec.View = "WHERE(Foreign Table=CONST(" & rec_.Table & "), Foreign Field=CONST(" & field.Name & "))"
                Dim infos As List(Of RecordInfo) = recData.FindSet(foreignKeyRec, foreignKeyTable, Nothing, False)

                'Update the records in other tables.
                For Each info As RecordInfo In infos
                    Try
                        Dim keyTable As TableInfo = TableFetch(CStr(info.GetValue("Table")), True)
                        Dim recFK As New RecordSetInfo(info.GetValue("Table").ToString())
                        recData.Init(recFK, keyTable)
                        recFK.View = "WHERE(" & info.GetValue("Field").ToString() & "=CONST(" & rec_.GetXValue(field.Name).ToString().Replace("(", "LB;").Replace(")", "RB;") & "))"
                        recData.ModifyAll(recFK, info.GetValue("Field").ToString(), field.Value, keyTable)
                    Catch ex As Exception

                    End Try
                Next
            Catch ex As Exception

            End Try

        Next

        recData.Modify(rec_, table, True, True)
        Return rec_.Record
    End Function

    'Deletes a record from the database
    Public Function RecordDelete(ByVal rec_ As RecordSetInfo) As Boolean

        'First check if this is allowed.
        If Not InfoHelper.CanDelete(CType(WebSession(S_OBJECTS.SECURITY), List(Of SecurityInfo)), "TABL", rec_.Table) Then
            Throw New Exception("You do not have permission to delete from Table " & rec_.Table)
        End If

        ApplyPermissions(rec_)
        rec_.View = ApplicationHelper.ViewSubstitute(Auth, rec_.View)

        'Developer?
        CheckDeveloper(rec_)

        LogEvent(Me, "DEL", rec_)

        If rec_.Record.NewRecord Then Return True

        'RETURN DEFAULT VALUE OF BUILT IN LIBRARY
        Dim builtin As Object = HandleBuiltIn(rec_.Table, "RecordDelete", rec_)
        If builtin IsNot Nothing Then
            Return CType(builtin, Boolean)
        End If

        Dim table As TableInfo = TableFetch(rec_.Table, True)
        Dim rec As New RecordData(CType(GetTransaction(), SqlTransaction), CType(GetLicense(), LicenseInfo))
        rec.Delete(rec_, table)
        Return True
    End Function

    Public Function RecordDeleteAll(ByVal rec_ As RecordSetInfo) As Boolean
        'First check if this is allowed.
        If Not InfoHelper.CanDelete(CType(WebSession(S_OBJECTS.SECURITY), List(Of SecurityInfo)), "TABL", rec_.Table) Then
            Throw New Exception("You do not have permission to delete from Table " & rec_.Table)
        End If

        'Apply permissions
        ApplyPermissions(rec_)
        rec_.View = ApplicationHelper.ViewSubstitute(Auth, rec_.View)

        CheckDeveloper(rec_)

        Dim table As TableInfo = TableFetch(rec_.Table, True)
        Dim rec As New RecordData(CType(GetTransaction(), SqlTransaction), CType(GetLicense(), LicenseInfo))
        rec.DeleteAll(rec_, table)
        Return True
    End Function


    Public Function RecordModifyAll(ByVal rec_ As RecordSetInfo, ByVal col_ As String, ByVal value_ As Object) As Boolean
        'First check if this is allowed.
        If Not InfoHelper.CanModify(CType(WebSession(S_OBJECTS.SECURITY), List(Of SecurityInfo)), "TABL", rec_.Table) Then
            Throw New Exception("You do not have permission to modify Table " & rec_.Table)
        End If

        'Apply permissions
        ApplyPermissions(rec_)
        rec_.View = ApplicationHelper.ViewSubstitute(Auth, rec_.View)

        CheckDeveloper(rec_)

        Dim table As TableInfo = TableFetch(rec_.Table, True)
        Dim rec As New RecordData(CType(GetTransaction(), SqlTransaction), CType(GetLicense(), LicenseInfo))
        rec.ModifyAll(rec_, col_, value_, table)
        Return True
    End Function

    Private Sub CheckDeveloper(ByVal rec_ As RecordSetInfo)
        'Developer?
        If rec_.Table = "Xpress Object" Or rec_.Table = "Xpress Solution" Or rec_.Table = "Xpress Solution Setup" Then
            Dim ldv As String
            If rec_.Table = "Xpress Object" Then ldv = "Version"
            If rec_.Table = "Xpress Solution" Then ldv = "License Part"
            If rec_.Table = "Xpress Solution Setup" Then ldv = "License Part"

            Dim otp As String = CStr(rec_.xRecord.GetValue(ldv))
            If otp = "" Then otp = CStr(rec_.GetValue(ldv))

            If otp <> "" Then InfoHelper.CheckDeveloper(otp, CType(GetLicense(), LicenseInfo), True)

        End If
    End Sub

#End Region

#Region "Table Management"

    Public Function TableFetch(ByVal name_ As String, ByVal cache_ As Boolean) As TableInfo

        name_ = name_.Replace("[", "").Replace("]", "")

        'RETURN DEFAULT VALUE OF BUILT IN LIBRARY
        Dim builtin As TableInfo = HandleBuiltIn(name_, "TableFetch")
        If builtin IsNot Nothing Then
            Return builtin
        End If


        'Security Permission Check
        If InfoHelper.CanSelect(CType(WebSession(S_OBJECTS.SECURITY), List(Of SecurityInfo)), "TABL", name_) = False And m_loadedSecurity And Not m_skipErrors Then Throw New Exception("You do not have permission to select Table " & name_)

        'Fetch from cache
        Dim table As TableInfo
        If cache_ = True Then
            table = CheckCacheForTable(Auth.Instance, name_, GetTableCache())
        End If

        If table Is Nothing Then
            TraceHelper.StartTrace(String.Format("TableFetch - {0}", name_), "ServiceLayer")
            Try

                'Get the table.
                table = DataHelper.GetTable(name_, CType(GetLicense(), LicenseInfo), CType(GetTransaction(), SqlTransaction), m_skipErrors)
                If table Is Nothing And m_skipErrors Then Return Nothing
                AddTableToCache(Auth.Instance, table, GetTableCache)
            Catch ex As Exception
                Throw ex
            Finally
                TraceHelper.StopTrace()
            End Try

        End If

        'This needs to be an independent table object.
        Dim newTable As TableInfo = New TableInfo()
        newTable.Copy(table)

        'Filter out Advanced pages
        For Each col As ColumnInfo In newTable.Columns
            If col.LookupAdvanced <> "" Then
                If Not InfoHelper.CanSelect(MyUserSecurity, "PAGE", col.LookupAdvanced) Or Not CheckSolutionActive("PAGE", col.LookupAdvanced, GetTransaction, CType(GetLicense(), LicenseInfo), GetEnabledObjectsTable()) Or Not CheckObjectLicense(col.LookupAdvanced, "PAGE") Then
                    col.LookupAdvanced = ""
                End If
            End If
        Next

        Return newTable
    End Function

    Public Function TableInsert(ByVal table_ As TableInfo) As Boolean
        'Security Permission Check
        If Not IsDBOwner Then Throw New Exception("You do not have permission to insert Table " & table_.Name)

        Dim td As TableData = New TableData(GetTransaction(), GetLicense())
        td.RowVersions = MyInstance.RowVersionEnabledValue()
        Dim rtnVal As Boolean = td.CreateTable(table_)

        'Clear the cache
        RemoveTableFromCache(Auth.Instance, table_.Name, GlobalTableCache)

        'Add the object to the object table
        Dim sourceCode As String = CompileTableInfo(table_, CType(GetLicense(), LicenseInfo))
        DataHelper.UpdateObjectBLOB(CType(GetTransaction(), SqlTransaction), sourceCode, "TABL", table_.Name, table_.LicensePart, False)
        Return rtnVal

    End Function

    Public Function TableModify(ByVal table_ As TableInfo) As Boolean
        'Security Permission Check
        If Not IsDBOwner Then Throw New Exception("You do not have permission to modify Table " & table_.Name)

        Dim td As TableData = New TableData(GetTransaction(), GetLicense())
        td.RowVersions = MyInstance.RowVersionEnabledValue()
        Dim rtnVal As Boolean = td.UpdateTable(table_, False)

        'Clear the cache
        RemoveTableFromCache(Auth.Instance, table_.Name, GlobalTableCache)

        'Add the object to the object table
        Dim sourceCode As String = CompileTableInfo(table_, CType(GetLicense(), LicenseInfo))
        DataHelper.UpdateObjectBLOB(CType(GetTransaction(), SqlTransaction), sourceCode, "TABL", table_.Name, table_.LicensePart, False)
        Return rtnVal

    End Function

    Public Function TableDelete(ByVal table_ As TableInfo) As Boolean
        'Security Permission Check
        If Not IsDBOwner Then Throw New Exception("You do not have permission to delete Table " & table_.Name)

        Dim td As TableData = New TableData(GetTransaction(), GetLicense())
        td.RowVersions = MyInstance.RowVersionEnabledValue()
        Dim rtnVal As Boolean = td.DeleteTable(table_)

        'Clear the cache
        RemoveTableFromCache(Auth.Instance, table_.Name, GlobalTableCache)

        Return rtnVal
    End Function

    Public Function TableRename(ByVal table_ As TableInfo, oldName_ As String) As Boolean
        'Security Permission Check
        If Not IsDBOwner Then Throw New Exception("You do not have permission to rename Table " & table_.Name)

        Dim td As TableData = New TableData(GetTransaction(), GetLicense())
        td.RowVersions = MyInstance.RowVersionEnabledValue()
        Dim rtnVal As Boolean = td.RenameTable(table_, oldName_)

        'Clear the cache
        RemoveTableFromCache(Auth.Instance, oldName_, GlobalTableCache)

        UpdateReferences(table_.Name, oldName_)

        'Add the object to the object table
        Dim sourceCode As String = CompileTableInfo(table_, CType(GetLicense(), LicenseInfo))
        DataHelper.UpdateObjectBLOB(CType(GetTransaction(), SqlTransaction), sourceCode, "TABL", oldName_, table_.LicensePart, False)

        Return rtnVal
    End Function

    Private Sub UpdateReferences(ByVal table_ As String, ByVal oldName_ As String)

        Dim rec As New RecordData(CType(GetTransaction(), SqlTransaction), CType(GetLicense(), LicenseInfo))
        Dim recInfo As New RecordSetInfo("Xpress Foreign Key")
        recInfo.View = "WHERE(Foreign Table=CONST(" & oldName_ & "))"
        Dim infos As List(Of RecordInfo) = rec.FindSet(recInfo, TableFetch("Xpress Foreign Key", True), Nothing, False)

        For Each info As RecordInfo In infos
            Dim fkTable As TableInfo = TableFetch(CStr(info.GetValue("Table")), False)
            fkTable.Column(CStr(info.GetValue("Field"))).LookupTable = table_
            RemoveTableFromCache(Auth.Instance, fkTable.Name, GlobalTableCache)
            Dim fkSource As String = CompileTableInfo(fkTable, CType(GetLicense(), LicenseInfo))
            DataHelper.UpdateObjectBLOB(CType(GetTransaction(), SqlTransaction), fkSource, "TABL", fkTable.Name, fkTable.LicensePart, False)
        Next


        Dim table As TableInfo = TableFetch("Xpress Foreign Key", True)
        recInfo = New RecordSetInfo("Xpress Foreign Key")
        rec.Init(recInfo, table)
        recInfo.View = "WHERE(Table=CONST(" & oldName_ & "))"
        infos = rec.FindSet(recInfo, table, Nothing, False)
        For Each info As RecordInfo In infos
            recInfo.Record = info
            recInfo.xRecord.SetValue("Table", info.GetValue("Table"))
            recInfo.xRecord.SetValue("Field", info.GetValue("Field"))
            recInfo.xRecord.SetValue("Foreign Table", info.GetValue("Foreign Table"))
            recInfo.xRecord.SetValue("Foreign Field", info.GetValue("Foreign Field"))
            recInfo.SetValue("Table", table_)
            rec.Modify(recInfo, table, True, True)
        Next


        recInfo = New RecordSetInfo("Xpress Foreign Key")
        rec.Init(recInfo, table)
        recInfo.View = "WHERE(Foreign Table=CONST(" & oldName_ & "))"
        infos = rec.FindSet(recInfo, table, Nothing, False)
        For Each info As RecordInfo In infos
            recInfo.Record = info
            recInfo.xRecord.SetValue("Table", info.GetValue("Table"))
            recInfo.xRecord.SetValue("Field", info.GetValue("Field"))
            recInfo.xRecord.SetValue("Foreign Table", info.GetValue("Foreign Table"))
            recInfo.xRecord.SetValue("Foreign Field", info.GetValue("Foreign Field"))
            recInfo.SetValue("Foreign Table", table_)
            rec.Modify(recInfo, table, True, True)
        Next

    End Sub

    Private Function GetTableOverride(ByVal name_ As String, ByVal override_ As String) As TableInfo
        m_skipErrors = True
        Dim tinfo As TableInfo = TableFetch(override_, True)
        m_skipErrors = False

        If tinfo Is Nothing Then tinfo = TableFetch(name_, True)
        Return tinfo
    End Function

#End Region

#Region "Page Management"
    'Clears a page from cache
    Public Sub ClearCache(ByVal id_ As String)
        RemovePageFromCache(Auth.Instance, id_, GetPageCache)
        RemovePageFromCache(Auth.Instance, id_, GetLocalPageCache)
    End Sub

    Public Function PageFetch(ByVal id_ As String, ByVal cache_ As Boolean) As PageInfo
        If m_GUIAllowed Then TraceHelper.StartTrace(String.Format("PageFetch - {0}", id_), "ServiceLayer")

        Try
            'RETURN DEFAULT VALUE OF BUILT IN LIBRARY
            Dim builtin As PageInfo = HandleBuiltIn(id_, "PageFetch", id_)
            Dim page As PageInfo
            If builtin Is Nothing Then

                'Fetch from cache
                If cache_ Then
                    page = CheckCacheForPage(Auth.Instance, id_, GetPageCache)
                    If page Is Nothing Then page = CheckCacheForPage(Auth.Instance, id_, GetLocalPageCache)
                End If

                If page Is Nothing Then
                    page = DataHelper.GetPage(id_, CType(GetLicense(), LicenseInfo), CType(GetTransaction(), SqlTransaction))
                    If Not page.NoCache Then
                        If page.GlobalCache Then
                            AddPageToCache(Auth.Instance, page, GetPageCache)
                        Else
                            AddPageToCache(Auth.Instance, page, GetLocalPageCache)
                        End If
                    End If
                End If
            Else
                'Use the builtin page info
                page = builtin
            End If

            'Mask any protected field
            For Each fld As PageFieldInfo In page.Fields
                InfoHelper.CheckProtected(fld)
            Next

            'This needs to be an independent page object.
            Dim newPage As PageInfo = New PageInfo()
            newPage.Copy(page)

            'Validate the page and license part
            ValidatePage(newPage)

            'Add developer action
            If newPage.GetAction("Design Page") Is Nothing And IsDBOwner And IsDesigner And InfoHelper.CheckDeveloper(newPage.LicensePart, CType(GetLicense(), LicenseInfo), False) And builtin Is Nothing Then
                Dim pa As PageActionInfo = New PageActionInfo()
                pa.Name = "Design Page"
                pa.Type = "Open Page"
                pa.Image = "mdi-table-edit"
                pa.ReferencePage = "VP$PageDesigner"
                pa.ActionView = "WHERE(Name=CONST(" & newPage.Name & "))"
                newPage.Actions.Add(pa)
            ElseIf newPage.GetAction("Design Page") Is Nothing And IsCustomizer And builtin Is Nothing Then
                Dim pa As PageActionInfo = New PageActionInfo()
                pa.Name = "Customize Page"
                pa.Type = "Open Page"
                pa.Image = "mdi-table-edit"
                pa.ReferencePage = "VP$PageDesignerCustomizer"
                pa.ActionView = "WHERE(Name=CONST(" & newPage.Name & "))"
                newPage.Actions.Add(pa)
            End If

            Return newPage
        Catch ex As Exception
            Throw ex
        Finally
            TraceHelper.StopTrace()
        End Try
    End Function

    Public Function PageRename(ByVal page_ As PageInfo, ByVal oldName_ As String) As Boolean

        'Clear the cache
        RemovePageFromCache(Auth.Instance, oldName_, GlobalPageCache)

        'Name already set in page_ 
        Dim name As String = page_.Name
        page_ = PageFetch(oldName_, False)
        page_.Name = name

        Dim sourceCode As String = CompilePageInfo(page_, CType(GetLicense(), LicenseInfo))
        DataHelper.UpdateObjectBLOB(CType(GetTransaction(), SqlTransaction), sourceCode, "PAGE", oldName_, page_.LicensePart, False)

        Return True

    End Function
    Public Function PageRunAction(ByVal rec_ As RecordInfo, ByVal page_ As PageInfo, ByVal action_ As PageActionInfo)
        'RETURN DEFAULT VALUE OF BUILT IN LIBRARY
        Return HandleBuiltIn(page_.Name, "PageRunAction", rec_, action_)


    End Function
    'Validates a page
    Private Sub ValidatePage(ByRef page_ As PageInfo)

        TraceHelper.StartTrace(String.Format("ValidatePage - {0}", page_.Name), "ServiceLayer")

        Dim i As Integer

        Try    'Security check of page field
            If page_.LicensePart <> "00050" And Not InfoHelper.CanSelect(MyUserSecurity, "PAGE", page_.Name) Then Throw New Exception(String.Format(GlobalLanguage("ERR_RECORDNOPERMISSION"), GlobalLanguage("ERR_RECORDNOREAD"), page_.Name, GlobalLanguage("S_PAGE")))

            If page_.LicensePart = "" Then Throw New Exception(String.Format(GlobalLanguage("ERR_LICENCEPART"), page_.Name, GlobalLanguage("S_PAGE")))

            If Not CheckObjectVersion(page_.Name, "PAGE", page_.LicensePart, GlobalTableCache) Then Throw New Exception(GlobalLanguage("ERR_LICENCEPARTID"))

            LicenseHelper.CheckPartExpiry(page_.LicensePart, CType(GetLicense(), LicenseInfo))
            LicenseHelper.CheckPageAmountInLicense(page_.LicensePart, ObjectsByVersion(page_.LicensePart, "PAGE", GlobalTableCache), CType(GetLicense(), LicenseInfo))

            If page_.SourceID = "" Then Exit Sub
            Dim tinfo As TableInfo = TableFetch(page_.SourceID, True)

            If tinfo.LicensePart = "" Then Throw New Exception(String.Format(GlobalLanguage("ERR_LICENCEPART"), tinfo.Name, GlobalLanguage("S_TABLE")))

            If Not CheckObjectVersion(tinfo.Name, "TABL", tinfo.LicensePart, GlobalTableCache) Then Throw New Exception(GlobalLanguage("ERR_LICENCEPARTID"))

            LicenseHelper.CheckPartExpiry(tinfo.LicensePart, CType(GetLicense(), LicenseInfo))
            LicenseHelper.CheckTableAmountInLicense(tinfo.LicensePart, ObjectsByVersion(tinfo.LicensePart, "TABL", GlobalTableCache), CType(GetLicense(), LicenseInfo))

            If Not InfoHelper.CanModify(MyUserSecurity, "PAGE", page_.Name) Or Not InfoHelper.CanModify(MyUserSecurity, "TABL", page_.SourceID) Then
                'Disable all editing
                For Each fld As PageFieldInfo In page_.Fields
                    fld.Editable = False
                Next
            End If

            TraceHelper.StartTrace(String.Format("CheckPageActions - {0}", page_.Name), "ServiceLayer")
            i = 0
            Try

                While i < page_.Actions.Count
                    Dim pai As PageActionInfo = page_.Actions.Item(i)
                    If pai.Type = "Open Page" Then
                        If Not InfoHelper.CanSelect(MyUserSecurity, "PAGE", pai.ReferencePage) Or Not CheckSolutionActive("PAGE", pai.ReferencePage, GetTransaction(), GetLicense(), GetEnabledObjectsTable()) Or Not CheckObjectLicense(pai.ReferencePage, "PAGE") Then
                            page_.Actions.RemoveAt(i)
                            i -= 1
                        End If
                    ElseIf pai.Type = "New" Then
                        If Not InfoHelper.CanInsert(MyUserSecurity, "PAGE", page_.Name) Then
                            page_.Actions.RemoveAt(i)
                            i -= 1
                        End If
                    ElseIf pai.Type = "Delete" Then
                        If Not InfoHelper.CanDelete(MyUserSecurity, "PAGE", page_.Name) Then
                            page_.Actions.RemoveAt(i)
                            i -= 1
                        End If
                    End If
                    i += 1
                End While
            Catch ex As Exception
                Throw ex
            Finally
                TraceHelper.StopTrace()
            End Try
            'Tabs


            i = 0
            TraceHelper.StartTrace(String.Format("CheckPageTabs - {0}", page_.Name), "ServiceLayer")
            Try

                While i < page_.TabList.Count
                    Dim pti As PageTabInfo = page_.TabList.Item(i)
                    If pti.ID <> "" Then
                        If Not InfoHelper.CanSelect(MyUserSecurity, "PAGE", pti.ID) Or Not CheckSolutionActive("PAGE", pti.ID, GetTransaction(), GetLicense(), GetEnabledObjectsTable()) Or Not CheckObjectLicense(pti.ID, "PAGE") Then
                            page_.TabList.RemoveAt(i)
                            i -= 1
                        End If
                    End If
                    i += 1
                End While
            Catch ex As Exception
                Throw ex
            Finally
                TraceHelper.StopTrace()
            End Try

            'Fields
            i = 0
            TraceHelper.StartTrace(String.Format("CheckPageFields - {0}", page_.Name), "ServiceLayer")
            Try
                While i < page_.Fields.Count
                    Dim pfi As PageFieldInfo = page_.Fields.Item(i)
                    If pfi.Options <> "" Then
                        Dim options() As String = pfi.Options.Split(";")
                        For Each opt As String In options
                            Dim state As String = ""
                            If opt.Contains(":") Then
                                Dim res() As String = opt.Split(":")
                                If res(0) = "queuepage" Then state = res(1)
                            End If

                            If state <> "" Then
                                If Not InfoHelper.CanSelect(MyUserSecurity, "PAGE", state) Or Not CheckSolutionActive("PAGE", state, GetTransaction(), GetLicense(), GetEnabledObjectsTable()) Or Not CheckObjectLicense(state, "PAGE") Then
                                    page_.Fields.RemoveAt(i)
                                    i -= 1
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                    i += 1
                End While
            Catch ex As Exception
                Throw ex
            Finally
                TraceHelper.StopTrace()
            End Try
        Catch ex As Exception
            Throw ex
        Finally
            TraceHelper.StopTrace()
        End Try
    End Sub

#End Region

#Region "CodeModuleManagement"

    'Code Module Management
    Public Function CodeModuleFetch(ByVal name_ As String, ByVal design_ As Boolean) As CodeModuleInfo
        'RETURN DEFAULT VALUE OF BUILT IN LIBRARY
        Dim builtin As CodeModuleInfo = HandleBuiltIn(name_, "CodeModuleFetch")
        If builtin IsNot Nothing Then
            'Return the builtin code module info
            Return builtin
        Else
            Dim info As CodeModuleInfo = CheckCacheForCodeModule(Auth.Instance, name_, GetCodeModuleCache)
            If info Is Nothing Then
                info = DataHelper.GetCodeModule(name_, CType(GetLicense(), LicenseInfo), CType(GetTransaction(), SqlTransaction))
                AddCodeModuleToCache(Auth.Instance, info, GetCodeModuleCache)
            End If

            Dim newInfo As CodeModuleInfo = New CodeModuleInfo()
            newInfo.Copy(info)
            If Not design_ Then
                Dim jsmin As New JSMinify.JSMinifyHelper
                newInfo.Code = jsmin.Minify(newInfo.Code)
            End If

            Return newInfo
        End If
    End Function

    Public Function CodeModuleRename(ByVal code_ As CodeModuleInfo, oldName_ As String) As Boolean
        'Clear the cache
        RemoveCodeModuleFromCache(Auth.Instance, oldName_, GlobalCodeModuleCache)
        'Name already set in code_
        Dim name As String = code_.Name
        code_ = CodeModuleFetch(oldName_, True)
        code_.Name = name

        Dim sourceCode As String = CompileCodeModuleInfo(code_, CType(GetLicense(), LicenseInfo))
        DataHelper.UpdateObjectBLOB(CType(GetTransaction(), SqlTransaction), sourceCode, "CODE", oldName_, code_.LicensePart, False)

        Return True
    End Function


#End Region

#Region "Security Management"

    'Security check
    Public Function CanSelect(ByVal type_ As String, ByVal name_ As String) As Boolean
        Return InfoHelper.CanSelect(MyUserSecurity, type_, name_)
    End Function
    Public Function CanInsert(ByVal type_ As String, ByVal name_ As String) As Boolean
        Return InfoHelper.CanInsert(MyUserSecurity, type_, name_)
    End Function
    Public Function CanModify(ByVal type_ As String, ByVal name_ As String) As Boolean
        Return InfoHelper.CanModify(MyUserSecurity, type_, name_)
    End Function
    Public Function CanDelete(ByVal type_ As String, ByVal name_ As String) As Boolean
        Return InfoHelper.CanDelete(MyUserSecurity, type_, name_)
    End Function

    'Loads the object security of the user's roles.
    Private Function GetSecurity(ByVal user_ As String) As List(Of SecurityInfo)
        Dim security As List(Of SecurityInfo) = New List(Of SecurityInfo)()
        Dim rd As New RecordData(CType(GetTransaction(), SqlTransaction), CType(GetLicense(), LicenseInfo))
        Dim roleTable As TableInfo = GetTableOverride("Xpress User Security Role", "User Security Role View")
        Dim roles As New RecordSetInfo(roleTable.Name)
        roles.Filter("Username", SanitizeSQL(user_))
        Dim roleRecords As List(Of RecordInfo) = rd.FindSet(roles, roleTable, Nothing, False)

        For Each role As RecordInfo In roleRecords
            roles.Record = role
            Dim lines As New RecordSetInfo("Xpress Security Line")
            lines.Filter("Role", CStr(roles.GetValue("Role")))
            Dim lineRecords As List(Of RecordInfo) = rd.FindSet(lines, TableFetch("Xpress Security Line", True), Nothing, False)

            For Each line As RecordInfo In lineRecords
                lines.Record = line
                Dim sec As New SecurityInfo()
                sec.Type = CStr(lines.GetValue("ObjectType"))
                sec.Name = CStr(lines.GetValue("ObjectName"))
                sec.CanSelect = GetBoolean(lines.GetValue("AllowSelect"))
                sec.CanInsert = GetBoolean(lines.GetValue("AllowInsert"))
                sec.CanDelete = GetBoolean(lines.GetValue("AllowDelete"))
                sec.CanUpdate = GetBoolean(lines.GetValue("AllowModify"))
                security.Add(sec)
            Next
        Next

        Return security
    End Function

    'Loads the record level security of the user's roles.
    Private Function GetRecordSecurity(ByVal user_ As String) As List(Of String())
        Dim security As List(Of String()) = New List(Of String())()
        Dim rd As New RecordData(CType(GetTransaction(), SqlTransaction), CType(GetLicense(), LicenseInfo))
        Dim roleTable As TableInfo = GetTableOverride("Xpress User Security Role", "User Security Role View")
        Dim roles As New RecordSetInfo(roleTable.Name)
        roles.Filter("Username", SanitizeSQL(user_))
        Dim roleRecords As List(Of RecordInfo) = rd.FindSet(roles, roleTable, Nothing, False)

        For Each role As RecordInfo In roleRecords
            roles.Record = role
            Dim lines As New RecordSetInfo("Xpress Record Security")
            lines.Filter("Security Role", CStr(roles.GetValue("Role")))
            Dim lineRecords As List(Of RecordInfo) = rd.FindSet(lines, TableFetch("Xpress Record Security", True), Nothing, False)

            For Each line As RecordInfo In lineRecords
                lines.Record = line
                security.Add(New String() {CStr(lines.GetValue("Table Name")), CStr(lines.GetValue("Column")), CStr(lines.GetValue("Record Filter"))})
            Next
        Next

        Return security
    End Function

    'Checks if the user has any security role.
    Private Function UserHasSecurity(ByVal user_ As String) As Boolean
        Dim tinfo As TableInfo = GetTableOverride("Xpress User Security Role", "User Security Role View")
        Dim rd As New RecordData(CType(GetTransaction(), SqlTransaction), CType(GetLicense(), LicenseInfo))
        Dim rec As New RecordSetInfo(tinfo.Name)
        rec.Filter("Username", SanitizeSQL(user_))
        Return rd.FindSet(rec, tinfo, Nothing, False).Count > 0
    End Function

    Private Function GetBoolean(ByVal object_ As Object) As Boolean
        If IsDBNull(object_) Then
            Return False
        End If

        Return CType(object_, Boolean)
    End Function

    Public Sub SyncSecurity(ByVal user_ As String)
        Dim td As TableData = New TableData(GetTransaction(), GetLicense())
        td.SyncSecurity(user_)
    End Sub

#End Region

#Region "Licensing"

    'License check. Should be run on app start!
    Private Sub CheckLicenseUpdate()
        If m_GUIAllowed Then TraceHelper.StartTrace("License Check", "ServiceLayer")
        Try

            LogDebug("Checking for new license...", 0)
            Dim instance As InstanceInfo = MyInstance
            Dim rtn As String = SendRequest(New Uri(URL_LICENSE & "&p={cust_:""" & instance.LicenseGroup & """,auth_:""" & AuthCode("") & """}"), "", "application/json", "POST", 10000)

            Dim ser As New System.Web.Script.Serialization.JavaScriptSerializer
            ser.MaxJsonLength = Int32.MaxValue
            Dim licenses = ser.Deserialize(Of Object())(rtn)

            For Each ls As String In licenses

                Dim newLicense As LicenseInfo = UnCompileLicenseInfo(ls)

                Dim equal As Boolean = False
                If MyLicense IsNot Nothing Then
                    equal = MyLicense.Equals(newLicense)
                End If

                If Not equal Then
                    LogDebug("Updating license", 0)

                    'Create a new license collection.
                    GlobalWebSession(G_OBJECTS.ALLLICENSES) = New Collection()

                    BeginTransaction()
                    DataHelper.SaveLicense(GetTransaction(), ls, newLicense)
                    CommitTransaction()

                    'Update all licenses
                    UpdateLicense(newLicense)

                    LogDebug("License Updated", 0)
                End If
            Next

        Catch e As Exception
            RollbackTransaction()
            LogException(e, 0)
        Finally
            If m_GUIAllowed Then TraceHelper.StopTrace()
        End Try
    End Sub

    Public Function GetUserLicense() As LicenseInfo
        Return MyLicense
    End Function

    'Getting user's license.
    Private Function License(Optional ByVal base_ As Boolean = False) As LicenseInfo

        Try
            'Check for a license update.
            If m_GUIAllowed Then CheckLicenseUpdate()

            Dim licenses = CType(GlobalWebSession(G_OBJECTS.ALLLICENSES), Collection)

            'Get the license
            Dim luser As String = (Auth.Instance & Auth.Username).ToLower()
            If licenses.Contains(luser) Then
                Return CType(licenses(luser), LicenseInfo)
            End If

            Dim pass As String = ""
            Dim licenseText As String = DataHelper.GetLicense(CType(GetTransaction(), SqlTransaction), GetUsername(), pass, base_)

            If licenseText <> "" Then
                Dim linfo = UnCompileLicenseInfo(licenseText)

                If linfo.AuthCode <> "" AndAlso linfo.AuthCode <> AuthCode("") Then Return Nothing

                'Check password
                If linfo.Password <> "" Then
                    'Check stored password
                    If pass = "" Then Return License(True)

                    pass = InfoHelper.DecryptString(pass, Nothing, Nothing)
                    pass = pass.Replace(GetUsername(), "")
                    pass = InfoHelper.EncryptString(pass, Nothing, Nothing)

                    If linfo.Password <> pass Then Return License(True)
                End If

                licenses.Add(linfo, luser)

                Return linfo
            End If

        Catch e As Exception
            LogException(e, 3004)
            Throw e
        End Try

        Return Nothing
    End Function

    'License check
    Private Function LicenseNoCheck(Optional ByVal base_ As Boolean = False) As LicenseInfo
        Try

            Dim rtn As String
            Dim pass As String = ""
            rtn = DataHelper.GetLicense(CType(GetTransaction(), SqlTransaction), GetUsername(), pass, base_)

            If rtn <> "" Then
                Dim linfo = UnCompileLicenseInfo(rtn)
                If linfo.AuthCode <> "" AndAlso linfo.AuthCode <> AuthCode("") Then Return Nothing
                Return linfo
            End If
        Catch e As Exception
            LogException(e, 3004)
        End Try

        Return Nothing
    End Function

    'Returns the expected onscreen array.
    Private Function ActiveLicenseParts(ByVal useInfo_ As Boolean, ByVal devOnly_ As Boolean) As ArrayList
        Dim parts As ArrayList = New ArrayList()

        If Not useInfo_ Then
            Dim part As ArrayList = New ArrayList()
            part.Add("")
            part.Add("")
            parts.Add(part)
        Else
            Dim part As PartInfo = New PartInfo()
            parts.Add(part)
        End If

        Dim userLicense As LicenseInfo = CType(GetLicense(), LicenseInfo)

        If userLicense Is Nothing Then Return parts
        If userLicense.AvailableParts Is Nothing Then Return parts

        For Each part As PartInfo In userLicense.AvailableParts.AvailableParts
            If devOnly_ And part.Developer.ToLower() <> "true" Then Continue For
            If Not useInfo_ Then
                Dim newPart As ArrayList = New ArrayList()
                newPart.Add(part.ID)
                newPart.Add(part.Name)
                parts.Add(newPart)
            Else
                parts.Add(part)
            End If
        Next

        Return parts
    End Function

    Private Function GetObjectTable() As TableInfo
        Return TableFetch("Xpress Object", True)
    End Function

    Private Function GetEnabledObjectsTable() As TableInfo
        Return TableFetch("Xpress Enabled Objects View", True)
    End Function

    Private Function ObjectsByVersion(ByVal id_ As String, ByVal type_ As String, ByRef cache_ As Collection) As List(Of RecordInfo)
        TraceHelper.StartTrace(String.Format("ObjectsByVersion - {0}", id_), "ServiceLayer")
        Try
            If id_ = "" Then Return New List(Of RecordInfo)()

            Dim rec As New RecordData(CType(GetTransaction(), SqlTransaction), CType(GetLicense(), LicenseInfo))
            Dim table As New RecordSetInfo("Xpress Object")
            table.View = "WHERE(Version=CONST(" & id_ & "),Type=CONST(" & type_ & "))"

            Return rec.FindSet(table, GetObjectTable(), Nothing, False)
        Catch ex As Exception
            Throw ex
        Finally
            TraceHelper.StopTrace()
        End Try

    End Function

    Private Function CheckObjectVersion(ByVal id_ As String, ByVal type_ As String, ByVal version_ As String, ByRef cache_ As Collection) As Boolean
        TraceHelper.StartTrace(String.Format("CheckObjectVersion - {0}", id_), "ServiceLayer")
        Try
            Dim rec As New RecordData(CType(GetTransaction(), SqlTransaction), CType(GetLicense(), LicenseInfo))
            Dim table As New RecordSetInfo("Xpress Object")
            table.View = "WHERE(Name=CONST(" & id_ & "),Version=CONST(" & version_ & "),Type=CONST(" & type_ & "))"

            Return rec.FindSet(table, GetObjectTable(), Nothing, False).Count > 0
        Catch ex As Exception
            Throw ex
        Finally
            TraceHelper.StopTrace()
        End Try

    End Function

    Private Function CheckObjectLicense(ByVal id_ As String, ByVal type_ As String) As Boolean
        TraceHelper.StartTrace(String.Format("CheckObjectLicense - {0}", id_), "ServiceLayer")
        Try

            Dim rec As New RecordData(CType(GetTransaction(), SqlTransaction), CType(GetLicense(), LicenseInfo))
            Dim table As New RecordSetInfo("Xpress Object")
            table.View = "WHERE(Name=CONST(" & id_ & "),Type=CONST(" & type_ & "))"
            Dim recs As List(Of RecordInfo) = rec.FindSet(table, GetObjectTable(), Nothing, False)
            If recs.Count > 0 Then Return LicenseHelper.CheckExpiry(CStr(recs(0).GetValue("Version")), CType(GetLicense(), LicenseInfo))
            Return False
        Catch ex As Exception
            Throw ex
        Finally
            TraceHelper.StopTrace()
        End Try

    End Function


    Private Function CheckLicenseExpiry() As Boolean
        For Each part As PartInfo In MyLicense.AvailableParts.AvailableParts
            Dim dt As Date = New Date()
            If Date.TryParse(part.Expires, dt) Then
                If dt < Today Then
                    Return True
                End If
            End If
        Next

        Return False
    End Function

    'Returns list of active parts onscreen.
    Public Function ActiveParts() As ArrayList
        Return ActiveLicenseParts(False, True)
    End Function
    Public Function AllActiveParts() As ArrayList
        Return ActiveLicenseParts(False, False)
    End Function

    Public Sub LicensePassword(ByVal pass_ As String)

        DataHelper.SaveLicensePassword(GetTransaction(), pass_, GetUsername())

    End Sub


    Public Function LoadMainMenu() As ArrayList

        Dim menuGroups As ArrayList = New ArrayList()

        Dim tbl As TableInfo = GetTableOverride("Xpress User Menu View", "User Menu View")

        Dim rd As New RecordData(CType(GetTransaction(), SqlTransaction), CType(GetLicense(), LicenseInfo))
        Dim rec As RecordSetInfo = New RecordSetInfo(tbl.Name)
        rec.View = "SORTING(Group,Sort) WHERE(Username=CONST(" & SanitizeSQL(Auth.Username) & "))"
        Dim infos As List(Of RecordInfo) = rd.FindSet(rec, tbl, Nothing, False)

        Dim menuGroup As MenuGroupInfo
        For Each info As RecordInfo In infos
            For Each group As MenuGroupInfo In menuGroups
                If group.Name = info.GetValue("Group") Then
                    menuGroup = group
                    Exit For
                End If
            Next

            Dim mi As MenuItemInfo = New MenuItemInfo()
            mi.Type = CType(info.GetValue("Object Type"), String)
            mi.ID = CType(info.GetValue("Object ID"), String)
            mi.Name = CType(info.GetValue("Caption"), String)
            mi.Icon = CType(info.GetValue("Image"), String)
            mi.Options = CType(info.GetValue("Options"), String)

            If InfoHelper.CanSelect(MyUserSecurity, mi.Type, mi.ID) And CheckObjectLicense(mi.ID, "PAGE") Then

                If menuGroup Is Nothing Then
                    menuGroup = New MenuGroupInfo()
                    menuGroup.Name = CType(info.GetValue("Group"), String)
                    menuGroups.Add(menuGroup)
                End If

                menuGroup.AddItem(mi)

            End If

            menuGroup = Nothing

        Next

        Return menuGroups
    End Function


    'If the authcode is empty or not correct. The license will not execute.
    Public Function AuthCode(Optional ByVal instance_ As String = "") As String
        Dim code As String = GetTransaction().Connection.DataSource + New IO.DirectoryInfo(HttpContext.Current.Server.MapPath("~")).CreationTime.ToString("hhmm")
        code = InfoHelper.EncryptString(code, Nothing, Nothing).ToUpper()
        If code.Length > 25 Then
            code = code.Substring(0, 25)
        End If
        Return code
    End Function

    'GetServerInfo - to get the idle time of the server. 
    Public Function GetServerInfo() As Object()

        Dim info As ArrayList = New ArrayList()
        info.Add(GetIdleTime(Auth))
        info.Add(GetServerTimeInMS())

        'MaintenanceMode
        If GlobalWebSession(G_OBJECTS.MAINTENANCEMODE) IsNot Nothing Then
            Dim maintenance As Object() = CType(GlobalWebSession(G_OBJECTS.MAINTENANCEMODE), Object())
            info.Add(maintenance(1))
        Else
            info.Add(Nothing)
        End If

        info.Add(GetNotifications())

        Try
            Dim app = m_application
            If app Is Nothing Then app = HttpContext.Current.Application
            app(Auth.SessionID)((S_OBJECTS.PING)) = Now
        Catch ex As Exception
            'Session has clearly not been accessed yet.
        End Try

        Return info.ToArray()
    End Function

    Public Sub AfterGetServerInfo()

    End Sub
#End Region
End Class
