''' <summary>
''' Holds the SQL text that the data layer fills in with String.Format before running it against the
''' Xpress tables. Placeholders inside quotes take raw values. Bare placeholders must receive
''' complete SQL literal text, such as a quoted string or NULL. Each constant is independent, so the
''' module keeps no state and needs no call order.
''' </summary>
Friend Module SQLScripts

    ''' <summary>
    ''' Joins each user license row to its license by name, returning the license text and that
    ''' user's stored password for user {0}.
    ''' </summary>
    Public Const SQL_GETUSERLICENSE As String = "SELECT [Xpress License].License,UserLicense.Password FROM [Xpress License] INNER JOIN [Xpress User License] AS UserLicense ON [Xpress License].Name = UserLicense.License WHERE (UserLicense.[User] = '{0}')"
    Public Const SQL_GETBASELICENSE As String = "SELECT License FROM [Xpress License] WHERE Name = 'BASE'"

    Public Const SQL_SETAPPROLE As String = "DECLARE @cookie varbinary(8000); EXEC sp_setapprole '{0}', '{1}', @fCreateCookie = true, @cookie = @cookie OUTPUT; SELECT @cookie;"
    Public Const SQL_GETUSER As String = "SELECT USER_NAME();"

    Public Const SQL_GETSPID As String = "SELECT @@SPID;"

    ''' <summary>
    ''' Only the presence of a row matters; N'' keeps the username comparison in Unicode.
    ''' </summary>
    Public Const SQL_CHECKDBOWNER As String = "SELECT * FROM [Xpress User Security Role] WHERE Username = N'{0}' AND Role = N'SUPER'"
    Public Const SQL_CHECKDESIGNER As String = "SELECT * FROM [Xpress User Role] WHERE Username = N'{0}' AND Role = N'DESIGNER'"
    Public Const SQL_CHECKCUSTOMIZER As String = "SELECT * FROM [Xpress User Role] WHERE Username = N'{0}' AND Role = N'CUSTOMIZER'"

    Public Const SQL_CHECKLICENSE As String = "SELECT [Name] FROM [Xpress License] WHERE [Name] = '{0}'"
    ''' <summary>
    ''' {2} and {4} are bare, so the caller passes finished literals, for example NULL for no
    ''' password.
    ''' </summary>
    Public Const SQL_INSERTLICENSE As String = "INSERT INTO [Xpress License] ([License],[Name],[Date],[Licensed To],[Password]) VALUES ('{0}','{1}',{2},'{3}',{4});"
    ''' <summary>
    ''' Uses the same numbering as SQL_INSERTLICENSE, with {1} moved into the WHERE clause, so one
    ''' argument list can serve either statement.
    ''' </summary>
    Public Const SQL_UPDATELICENSE As String = "UPDATE [Xpress License] SET [License]='{0}', [Date]={2}, [Licensed To]='{3}', [Password]={4} WHERE [Name]='{1}';"
    Public Const SQL_SAVELICENSEPASSWORD As String = "UPDATE [Xpress User License] SET [Password]='{0}' WHERE [User]='{1}';"

    Public Const SQL_UPDATEOBJBLOB As String =
        "UPDATE [Xpress Object] SET [MetaData]='{0}', Version='{3}', Startup={4}, [Modified]={5} WHERE [Type]='{1}' AND [Name]='{2}';"

    ''' <summary>
    ''' All placeholders are bare; type and name ({0},{1}) sit in the WHERE clause here and come
    ''' first in SQL_INSERTOBJBLOB, so one argument list fits both.
    ''' </summary>
    Public Const SQL_UPDATEOBJBLOB2 As String =
        "UPDATE [Xpress Object] SET [Version]={2},[Modified]={3},[ID]={4},[VersionList]={5},[MetaData]={6},[Solution]={7},[Virtual]={8},[Protected]={9},[Startup]={10} WHERE [Type]={0} AND [Name]={1};"

    Public Const SQL_INSERTOBJBLOB As String =
        "INSERT INTO [Xpress Object] (Type,Name,Version,Modified,ID,VersionList,MetaData,Solution,Virtual,Protected,Startup) VALUES ({0},{1},{2},{3},{4},{5},{6},{7},{8},{9},{10});"

    Public Const SQL_SELECTOBJBLOB As String =
        "SELECT [MetaData] FROM [Xpress Object] WHERE [Type]='{0}' AND [Name]='{1}';"

    Public Const SQL_CHECKHOST As String = "SELECT [Host] FROM [Xpress Hosts] WHERE [Host] = '{0}'"

    Public Const SQL_GETAPIKEY As String = "SELECT [API Key] FROM [Xpress Database Information] WHERE [Primary Key] = 1"

    ''' <summary>
    ''' IS_SRVROLEMEMBER returns 1 for a member, 0 for a non-member, and NULL for an unknown login.
    ''' </summary>
    Public Const SQL_ISSUPER As String = "SELECT IS_SRVROLEMEMBER('sysadmin', '{0}')"

    Public Const SQL_UPDATELAYOUT As String =
        "UPDATE [Xpress User Layout] SET [Layout]='{2}' WHERE [Username]='{0}' AND [Page Name]='{1}';"
    ''' <summary>
    ''' Unlike the update and select, {0} is bare, so the username must arrive already quoted.
    ''' </summary>
    Public Const SQL_INSERTLAYOUT As String =
        "INSERT INTO [Xpress User Layout] ([Username],[Page Name],[Layout]) VALUES ({0},'{1}','{2}');"
    Public Const SQL_SELECTLAYOUT As String =
        "SELECT [Layout] FROM [Xpress User Layout] WHERE [Username]='{0}' AND [Page Name]='{1}';"

    Public Const SQL_DELTELAYOUT As String =
        "DELETE FROM [Xpress User Layout] WHERE [Username]={0} AND [Page Name]={1};"

    Public Const SQL_UPDATECUSTOMIZED As String = "UPDATE [Xpress Object] SET [Customized]=1 WHERE [Type]='{0}' AND [Name]='{1}';"

    Public Const SQL_INSERTSESSIONEVENT As String = "INSERT INTO [Xpress Session Event] ([Username],[Event],[Event Date],[Event Time],[Instance],[Seats Used],[Reason],[Screen Type]) VALUES ({0},{1},{2},{3},{4},{5},{6},{7});"

    ''' <summary>
    ''' Deletes a backup only if its solution and solution version still equal the live object's
    ''' current ones.
    ''' </summary>
    Public Const SQL_DELETEBACKUPOBJECT As String = "DELETE FROM [dbo].[Xpress Object Backup] WHERE Type='{0}' AND [Name]='{1}' AND [Modified]={2} AND [Solution]=(SELECT Solution FROM [Xpress Object] WHERE Type='{0}' AND [Name]='{1}') AND [Solution Version]=(SELECT [Version] FROM [Xpress Solution] WHERE Name=(SELECT Solution FROM [Xpress Object] WHERE Type='{0}' AND [Name]='{1}'));"
    ''' <summary>
    ''' Copies the live row into the backup table, replacing Modified with {2} and Time with '{3}'
    ''' and stamping the solution's current version.
    ''' </summary>
    Public Const SQL_BACKUPOBJECT As String = "INSERT INTO [dbo].[Xpress Object Backup] ([Type],[Name],[Version],[Modified],[ID],[VersionList],[MetaData],[Solution],[Virtual],[Protected],[Startup],[Linked],[Customized],[Time],[Solution Version]) (SELECT [Type],[Name],[Version],{2},[ID],[VersionList],[MetaData],[Solution],[Virtual],[Protected],[Startup],[Linked],[Customized],'{3}',(SELECT [Version] FROM [Xpress Solution] WHERE Name=[Xpress Object].Solution) FROM [Xpress Object] WHERE Type='{0}' AND [Name]='{1}');"
    ''' <summary>
    ''' ISNULL reads a missing flag as 0 (enabled); no row comes back if the object has no solution
    ''' setup.
    ''' </summary>
    Public Const SQL_BACKUPENABLED As String = "SELECT ISNULL([Disable Backups],0) FROM [Xpress Solution Setup] INNER JOIN [Xpress Object] ON [Xpress Solution Setup].[Name]=[Solution] WHERE Type='{0}' AND [Xpress Object].[Name]='{1}'"

End Module
