Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.Collections
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Security.Cryptography
Imports System.Web
Imports System.Xml
Imports System.Globalization
Imports System.Web.UI.WebControls
Imports System.Web.HttpContext
Imports Bravovo.Framework.LoggingLayer

''' <summary>
''' Holds framework-wide constants and shared helper routines, and cannot be instantiated or
''' inherited, so every member is reached through the class name. Most of the code turns the textual
''' view language (SORTING(..), ORDER(..), TOP(..), OFFSET(..), FETCH(..), DISTINCT, RECORDLOCK and
''' WHERE(Field=FILTER(..),Field=CONST(..))) into T-SQL pieces: the Get* routines pull each part out
''' by regex, AddFilter rebuilds a view around one changed filter, GetFilters parses filters into
''' RecordFieldInfo, and GetSQLFilterString turns them into a WHERE condition using a TableInfo's
''' column types. Special characters in filter values travel between these routines as tokens (LB;,
''' RB;, AS;, PI;, ST;, LA;, RA;, EQ;) and are restored only after GetSQLFilterString has split and
''' classified the value. ConvertObjectToString renders single values as SQL literals, the Rijndael
''' routines share a default key and IV that the connection-string helpers rely on, and the
''' permission routines evaluate SecurityInfo lists.
''' </summary>
Public NotInheritable Class InfoHelper

#Region "Constants"

    Public Const FLAG_TRACEMODE As Boolean = False

    Public Const STR_APPLICATION_NAME As String = "Bravovo"
    Public Const STR_COMPANY_NAME As String = "Contoso Labs"
    Public Const STR_COPYRIGHT_NOTICE As String = "Copyright © Contoso Labs 2009-2020"
    Public Const STR_VERSION As String = "5.24.0"
    Public Const STR_DLL_VERSION As String = "4.0.0"

    Public Const STR_CODEBASE As String = "Baconnaise"
    Public Const STR_DATABASE_IDENTIFIER As String = "Xpress"

    Public Const INT_GZIP_LIMIT As Integer = 10000000

    ''' <summary>
    ''' Namespace prefix ending in a dot so a type name can be appended directly; the two following
    ''' constants also end in a dot so they can be chained after it.
    ''' </summary>
    Public Const STR_NAMESPACE As String = "Bravovo.Framework."
    Public Const STR_NAMESPACE_EXTEND As String = "Extend."
    Public Const STR_NAMESPACE_ENDPOINT As String = "EndPoint."

    Public Const URL_SERVER As String = "q/?e=Server"

    ''' <summary>
    ''' Comma-separated list shaped for TextIn, e.g. TextIn(STR_TYPES, "text") is True because
    ''' TextIn ignores case by default, while TextIn(STR_TYPES, "Tex") is False because only whole
    ''' items match.
    ''' </summary>
    Public Const STR_TYPES As String = "BigBlob,BigText,Blob,Boolean,Char,Code,Date,Decimal,Integer,Option,Text,Time,Image,DateTime,GUID"
    ''' <summary>
    ''' Every entry here also appears in STR_TYPES, so membership tests against this list only
    ''' narrow a type already known to be valid.
    ''' </summary>
    Public Const STR_TYPES_WITH_SIZE As String = "Blob,Char,Code,Text"
    Public Const STR_TYPES_WITH_SMALL As String = "Integer,DateTime,Time,Date"
    ''' <summary>
    ''' GetSQLFilterString tests this with String.Contains rather than TextIn, so it is a plain
    ''' substring check; column types Date, Time and DateTime all match.
    ''' </summary>
    Public Const STR_DATE_FILTER_TYPES As String = "DateTime,Time,Date"

#End Region

    'The AuthInfo that Virtual.Tables.VirtualTableCollection hands to the virtual tables it builds
    Public Shared Property VirtualTableAuth As AuthInfo

#Region "Private Members"

    'Placeholder key material (32 byte key, 16 byte IV); supply the real values before use
    Shared m_genericKey() As Byte = New Byte(31) {}

    ''' <summary>
    ''' Default IV used with the key array above whenever EncryptString or DecryptString get no IV;
    ''' RijndaelManaged's default block size is 128 bits, so the IV must be exactly 16 bytes, just
    ''' as the key array's 32 bytes give a 256-bit key.
    ''' </summary>
    Shared m_ivb() As Byte = New Byte(15) {}

    ''' <summary>
    ''' Reserved field names checked by CheckProtected with Array.IndexOf, which is an exact,
    ''' case-sensitive match: "Count" is rejected but "count" is accepted.
    ''' </summary>
    Shared m_protectedFields() As String = New String() {
        "Count",
        "Filters",
        "Position",
        "Record",
        "Temp",
        "View",
        "xRecord",
        "Table",
        "Blank",
        "Functions",
        "RecID",
        "DelayInsert",
        "GroupFilters",
        "Validate",
        "LookupFields",
        "rowversion"
    }

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Private constructor; together with NotInheritable this keeps the class a pure holder of
    ''' shared members.
    ''' </summary>
    Private Sub New()
    End Sub

#End Region

#Region "Protected Names"

    ''' <summary>
    ''' Raises the localized error ERR_PROTECTEDNAME through ThrowError with the offending name as
    ''' the first argument when the name is reserved; otherwise returns silently.
    ''' </summary>
    Public Shared Sub CheckProtected(ByVal field_ As String)
        If (Array.IndexOf(m_protectedFields, field_) >= 0) Then
            ThrowError("ERR_PROTECTEDNAME", field_, "", "", "")
        End If
    End Sub

    ''' <summary>
    ''' Overloads for record and page fields only forward the field's Name, so the same exact-match
    ''' rule applies to both.
    ''' </summary>
    Public Shared Sub CheckProtected(ByVal field_ As RecordFieldInfo)
        CheckProtected(field_.Name)
    End Sub

    Public Shared Sub CheckProtected(ByVal field_ As PageFieldInfo)
        CheckProtected(field_.Name)
    End Sub

#End Region

#Region "String Util"

    'Checks if a value is contained in a separated list
    Public Shared Function TextIn(ByVal str_ As String, ByVal search_ As String, Optional ByVal seperator_ As String = ",", Optional ByVal case_ As Boolean = False) As Boolean

        ' Both the list and the search text are wrapped in separators so only complete items
        ' match: for "Integer,Text", searching "Text" tests ",Integer,Text," for ",Text," and
        ' succeeds, while "Tex" fails. Items are not trimmed, so "A, B" does not contain "B".
        ' Passing case_ True makes the test case-sensitive.
        search_ = seperator_ & search_ & seperator_
        str_ = seperator_ & str_ & seperator_

        If case_ Then
            Return str_.Contains(search_)
        Else
            Return str_.ToLower().Contains(search_.ToLower())
        End If

    End Function

    'Removes the element at the given index from the array
    Public Shared Sub DeleteElementAt(Of T)(ByRef arr() As Object, ByVal index As Integer)

        ' Shifts every element after index down one place, e.g. {a,b,c} with index 1 becomes
        ' {a,c,c}, and the resize below then cuts the array to {a,c}.
        For i As Integer = index + 1 To UBound(arr)
            arr(i - 1) = arr(i)
        Next

        ' The Object() reference is cast to T() so Array.Resize allocates a new array of the
        ' element type; the cast succeeds only when the array's runtime type is T(), and the
        ' resized array is handed back through the ByRef parameter.
        Dim resized() As T = CType(CObj(arr), T())
        Array.Resize(resized, arr.Length - 1)
        arr = CType(CObj(resized), Object())

    End Sub

    ''' <summary>
    ''' Makes a name usable as an identifier by turning dots into underscores and dropping square
    ''' brackets, e.g. "Table.Field[1]" becomes "Table_Field1".
    ''' </summary>
    Public Shared Function FriendifyName(ByVal name_ As String) As String
        Return name_.Replace(".", "_").Replace("[", "").Replace("]", "")
    End Function

    Public Shared Function DeFriendifyName(ByVal name_ As String) As String
        ' Only dots are restored, so brackets removed by FriendifyName stay removed and any
        ' underscore that was already in the name also becomes a dot, e.g. "My_Field" becomes
        ' "My.Field".
        Return name_.Replace("_", ".")
    End Function

    'Returns the default if the value is empty
    Public Shared Function DefaultValue(ByVal val_ As Object, ByVal def_ As Object) As Object

        ' Nothing and the empty string both yield the default; every other value is returned as
        ' passed.
        If val_ Is Nothing Then Return def_

        Try
            ' Late-bound comparison: for a number such as 0, converting "" to a number throws, the
            ' exception is swallowed, and the value is returned instead of the default.
            If val_ = "" Then Return def_
        Catch ex As Exception
        End Try

        Return val_

    End Function

#End Region

#Region "Error Util"

    'Translates SQL Exceptions into user friendly exceptions
    Public Shared Function CheckError(ByVal error_ As String) As String

        ' The raw message is tested against marker texts fetched from GlobalLanguage, branch by
        ' branch, and the first branch whose marker appears wins, so the order of the branches
        ' decides the outcome when a message contains several markers.
        Dim errorMsg As String = ""

        If error_.Contains(GlobalLanguage("SYS_SERVERNOTFOUND")) Then
            errorMsg = GlobalLanguage("ERR_DBNODATABASE")

        ElseIf error_.Contains(GlobalLanguage("SYS_CONNSTR")) Then
            errorMsg = String.Format(GlobalLanguage("ERR_DBLOSTCONNECTION"), GlobalLanguage("APP_NAME"))

        ElseIf error_.Contains(GlobalLanguage("SYS_REFERENCEDELETE")) Then
            errorMsg = GlobalLanguage("ERR_RECORDNODELETEREF")

        ElseIf error_.Contains(GlobalLanguage("SYS_SECURITYSELECT")) Then
            Dim Table As String = ""

            Try
                ' Takes text from the first single quote up to, but not including, the second, so
                ' "... object 'Customer' ..." gives "'Customer" with the opening quote kept; with
                ' fewer than two quotes Substring throws and Table stays empty.
                Table = error_.Substring(error_.IndexOf("'"), error_.IndexOf("'", error_.IndexOf("'") + 1) - error_.IndexOf("'"))
            Catch ex As Exception
            End Try

            ' Format arguments are the localized action word, the table text cut from the message,
            ' and the localized word for table.
            errorMsg = String.Format(GlobalLanguage("ERR_RECORDNOPERMISSION"), GlobalLanguage("ERR_RECORDNOREAD"), Table, GlobalLanguage("S_TABLE"))

        ElseIf error_.Contains(GlobalLanguage("SYS_SECURITYUPDATE")) Then
            Dim Table As String = ""

            Try
                Table = error_.Substring(error_.IndexOf("'"), error_.IndexOf("'", error_.IndexOf("'") + 1) - error_.IndexOf("'"))
            Catch ex As Exception
            End Try

            errorMsg = String.Format(GlobalLanguage("ERR_RECORDNOPERMISSION"), GlobalLanguage("ERR_RECORDNOMODIFY"), Table, GlobalLanguage("S_TABLE"))

        ElseIf error_.Contains(GlobalLanguage("SYS_SECURITYINSERT")) Then
            Dim Table As String = ""

            Try
                Table = error_.Substring(error_.IndexOf("'"), error_.IndexOf("'", error_.IndexOf("'") + 1) - error_.IndexOf("'"))
            Catch ex As Exception
            End Try

            errorMsg = String.Format(GlobalLanguage("ERR_RECORDNOPERMISSION"), GlobalLanguage("ERR_RECORDNOINSERT"), Table, GlobalLanguage("S_TABLE"))

        ElseIf error_.Contains(GlobalLanguage("SYS_SECURITYDELETE")) Then
            Dim Table As String = ""

            Try
                Table = error_.Substring(error_.IndexOf("'"), error_.IndexOf("'", error_.IndexOf("'") + 1) - error_.IndexOf("'"))
            Catch ex As Exception
            End Try

            errorMsg = String.Format(GlobalLanguage("ERR_RECORDNOPERMISSION"), GlobalLanguage("ERR_RECORDNODELETE"), Table, GlobalLanguage("S_TABLE"))

        ElseIf error_.Contains(GlobalLanguage("SYS_TRANSROLL")) Then
            errorMsg = GlobalLanguage("ERR_DBNOCONNECTION")

        ElseIf error_.Contains(GlobalLanguage("SYS_LOGINERR")) Then
            errorMsg = GlobalLanguage("ERR_DBBADLOGIN")

        Else
            ' Messages matching no known marker pass through unchanged.
            errorMsg = error_
        End If

        Return errorMsg

    End Function

#End Region

#Region "Connection Util"

    'Decrypts connection string
    Public Shared Function ProcessConnectionString(ByVal conn_ As String) As String

        'Allow both encrypted and plain text connections
        If Not conn_.ToLower().Contains("user id=") And Not conn_.ToLower().Contains("trusted_connection") Then
            ' A string containing neither "user id=" nor "trusted_connection" is taken to be
            ' Base64 ciphertext and decrypted; if decryption throws, including a FormatException
            ' for text that is not Base64, the input is kept as it was.
            Try
                conn_ = DecryptString(conn_)
            Catch ex As Exception

            End Try
        End If

        ' After the optional decryption every non-empty result must name a user or use a trusted
        ' connection, otherwise it is rejected; an empty string passes through unchanged.
        If conn_ <> "" And Not conn_.ToLower().Contains("user id") And Not conn_.ToLower().Contains("trusted_connection") Then
            Throw New Exception("Invalid connection string")
        End If

        Return conn_

    End Function

    'Extracts the user from the connection string
    Public Shared Function GetUserFromConnection(ByVal conn_ As String, Optional ByVal user_ As String = "") As String

        ' Returns the caller's user_ for trusted connections, otherwise the value of a leading
        ' "User Id=" segment; any exception while reading it leaves the result empty.
        Dim userName As String = ""

        conn_ = ProcessConnectionString(conn_)

        'Grab from string
        Try

            ' This test is case-sensitive, unlike ProcessConnectionString, so
            ' "trusted_connection=yes" in lower case goes to the User Id branch.
            If conn_.Contains("Trusted_Connection") Then
                userName = user_
            Else
                ' Only the first ";"-separated segment is read, so "User Id=sa;Password=x" gives
                ' "sa", while "Server=x;User Id=sa" gives "Server=x".
                userName = conn_.Split(";"c)(0).Replace("User Id=", "")
            End If

        Catch ex As Exception
        End Try

        Return userName

    End Function

    'Calculates the connection info for the passed in user
    Public Shared Sub GetUserRoleDetails(ByVal user_ As String, ByRef name_ As String, ByRef pass_ As String)

        'Get the data username and password
        name_ = EncryptString("ROLE" & user_.Replace("\", "").ToUpper).Substring(0, 10).ToUpper

        'Set the password string
        pass_ = EncryptString(user_.Replace("\", "").ToUpper)

    End Sub

    'Validates that the current license allows development of the part
    Public Shared Function CheckDeveloper(ByVal part_ As String, ByVal lic_ As LicenseInfo, Optional ByVal error_ As Boolean = True) As Boolean

        ' An empty part ID returns False even when error_ asks for an exception.
        If part_ = "" Then Return False

        ' The first part whose ID equals part_ decides the answer; its Developer text must be
        ' "true" in any case. Finding no matching part is treated like a refusal.
        For Each part As PartInfo In lic_.AvailableParts.AvailableParts

            If part.ID = part_ Then
                If part.Developer.ToLower <> "true" Then
                    If Not error_ Then
                        Return False
                    End If

                    Throw New Exception("You are not authorized to develop this solution.")
                Else
                    Return True
                End If
            End If

        Next

        If Not error_ Then
            Return False
        End If

        Throw New Exception("You are not authorized to develop this solution.")

    End Function

#End Region

#Region "Compare Version"

    ''' <summary>
    ''' Uses STR_VERSION as the current version, e.g. CompareVersion("5.24.1") returns 1 and
    ''' CompareVersion("5.3") returns -1.
    ''' </summary>
    Public Shared Function CompareVersion(ByVal strVersion As String) As Integer
        'Compares the checked version to the current version
        'If checked version is higher return 1
        'If checked version is lower return -1
        'If versions are the same return 0

        Return CompareVersion(STR_VERSION, strVersion)

    End Function

    Public Shared Function CompareVersion(ByVal curr_ As String, ByVal new_ As String) As Integer
        'Compares the checked version to the current version
        'If checked version is higher return 1
        'If checked version is lower return -1
        'If versions are the same return 0

        Dim versionNew() As String = new_.Split("."c)
        ' Each version is split on dots and compared part by part as integers, so "5.3" is lower
        ' than "5.24", which a plain string comparison would get wrong.
        Dim versionCurr() As String = curr_.Split("."c)

        If (versionNew.Length > versionCurr.Length) Then
            ' The shorter array is padded with Nothing, and CInt(Nothing) is 0, so "5.24" and
            ' "5.24.0" compare as equal.
            ReDim Preserve versionCurr(versionNew.Length - 1)
        ElseIf (versionCurr.Length > versionNew.Length) Then
            ReDim Preserve versionNew(versionCurr.Length - 1)
        End If

        Dim intResults As Integer = 0

        For i As Integer = 0 To versionNew.Length - 1
            ' The first differing part decides the result and ends the loop; a part that is not a
            ' number makes CInt throw, and that exception reaches the caller.
            If CInt(versionNew(i)) > CInt(versionCurr(i)) Then
                intResults = 1
                Exit For
            ElseIf CInt(versionNew(i)) < CInt(versionCurr(i)) Then
                intResults = -1
                Exit For
            End If
        Next

        Return intResults

    End Function

#End Region

#Region "String Encrypt / Decrypt"

    ''' <summary>
    ''' Encodes the text as ASCII, so characters outside ASCII become "?" and do not come back from
    ''' DecryptString. The default key and IV make the output deterministic: the same text always
    ''' encrypts to the same Base64 string.
    ''' </summary>
    Public Shared Function EncryptString(ByVal src_ As String, Optional ByVal key_() As Byte = Nothing, Optional ByVal iv_() As Byte = Nothing) As String

        If key_ Is Nothing Then key_ = m_genericKey
        If iv_ Is Nothing Then iv_ = m_ivb

        If src_ = "" Then Return ""

        Dim field_() As Byte

        field_ = Encoding.ASCII.GetBytes(src_.ToCharArray)

        Dim target() As Byte = New Byte() {}

        Dim ms As New MemoryStream
        ' RijndaelManaged defaults to a 128-bit block with PKCS7 padding, so the ciphertext is
        ' always a whole number of 16-byte blocks; "abc" becomes 16 bytes, which is 24 Base64
        ' characters.
        Dim alg As New RijndaelManaged

        Dim cs As New CryptoStream(ms, alg.CreateEncryptor(key_, iv_), CryptoStreamMode.Write)

        Try

            cs.Write(field_, 0, field_.Length)
            ' FlushFinalBlock writes the padded last block; without it the memory stream would
            ' lack the final block and the output could not be decrypted.
            cs.FlushFinalBlock()

            target = ms.ToArray

        Catch ex As Exception

        Finally
            ms.Close()
            cs.Close()

        End Try

        ' If encryption failed, target is still the empty array, whose Base64 form is "".
        Return Convert.ToBase64String(target)

    End Function

    Public Shared Function DecryptString(ByVal src_ As String, Optional ByVal key_() As Byte = Nothing, Optional ByVal iv_() As Byte = Nothing) As String

        If key_ Is Nothing Then key_ = m_genericKey
        If iv_ Is Nothing Then iv_ = m_ivb

        Dim de_ As String

        If src_ = "" Then Return ""

        ' This conversion is outside the Try, so text that is not Base64 throws FormatException to
        ' the caller, which ProcessConnectionString catches.
        Dim field_() As Byte = Convert.FromBase64String(src_)

        Dim target() As Byte

        Dim alg As New RijndaelManaged
        Dim ms As New MemoryStream(field_)

        Dim cs As New CryptoStream(ms, alg.CreateDecryptor(key_, iv_), CryptoStreamMode.Read)

        Try
            ' The buffer has field_.Length + 1 bytes because ReDim takes an upper bound; plaintext
            ' is never longer than its ciphertext, so it fits, and the unused bytes stay zero.
            ReDim target(field_.Length)
            cs.Read(target, 0, target.Length)
            cs.FlushFinalBlock()

        Catch ex As Exception

        Finally
            ms.Close()
            cs.Close()

        End Try

        Dim sb As New System.Text.StringBuilder

        ' Zero bytes are skipped, which drops the unused tail of the buffer; any zero bytes in the
        ' plaintext itself are dropped too. Each byte is turned straight into a char, which
        ' matches the ASCII encoding used by EncryptString.
        For count As Integer = 0 To target.Length - 1
            If target(count) <> 0 Then
                sb.Append(Convert.ToChar(target(count)))
            End If
        Next

        de_ = sb.ToString()

        Return de_

    End Function

#End Region

#Region "Type Conversion"

    ''' <summary>
    ''' Gives the empty value for a column type. Select Case compares the type text exactly as
    ''' written, so only the spellings listed match, and any other type yields "".
    ''' </summary>
    Public Shared Function ConvertColumnInfoTypeToObject(ByVal value As ColumnInfo) As Object

        Select Case value.Type

            Case "Integer"
                Return 0
            Case "Decimal"
                Return 0.0
            Case "Text"
                Return ""
            Case "Char"
                Return ""
            Case "Code"
                Return ""
            Case "Date"
                Return Nothing
            Case "DateTime"
                Return Nothing
            Case "Time"
                Return Nothing
            Case "BLOB"
                Return Nothing
            Case "BigBlob"
                Return Nothing
            Case "Image"
                Return Nothing
            Case "Boolean"
                Return False
            Case "GUID"
                Return ""

        End Select

        Return ""

    End Function

    Public Shared Function ConvertObjectToString(ByVal obj_ As Object, Optional ByVal type_ As String = "", Optional ByVal skipSanitize_ As Boolean = False) As String

        'Skip sanitizing when security mode is off
        If GlobalConstants.SECURITY_MODE = False Then skipSanitize_ = True

        'Handle NULL value
        If obj_ Is Nothing Then
            ' Nothing and the empty string both become the unquoted keyword NULL, so callers can
            ' place the result directly in an SQL statement.
            Return "NULL"
        End If

        Try
            ' Late-bound comparison; for numbers, converting "" throws and is swallowed, so 0 is
            ' rendered as 0 and not as NULL.
            If obj_ = "" Then Return "NULL"
        Catch ex As Exception
        End Try

        'Sync time/dates
        Try
            ' Only strings that look like dates or times are parsed, and only when the type is
            ' unknown or a date type. A value with an untyped "-" that parses as a date becomes a
            ' DateTime; values that fail to parse keep their original form.
            If (type_ = "" Or type_ = "Date" Or type_ = "DateTime" Or type_ = "Time") And (obj_.ToString().Contains("/") Or obj_.ToString().Contains(":") Or obj_.ToString().Contains("-")) Then

                obj_ = DateTime.Parse(obj_.ToString(), AppCulture)

                If type_ = "Date" Then
                    ' Date values are cut to midnight and Time values moved onto 1900-01-01, the
                    ' same base date that the Time branches of GetSQLFilterString and
                    ' ConvertDateFilter compare against.
                    obj_ = New DateTime(obj_.Year, obj_.Month, obj_.Day, 0, 0, 0)
                End If

                If type_ = "Time" Then
                    obj_ = New DateTime(1900, 1, 1, obj_.Hour, obj_.Minute, obj_.Second)
                End If

            End If
        Catch ex As Exception
        End Try

        ' Dispatches on the runtime type name; any type not listed here, such as Char or Single,
        ' falls through to the empty string at the end.
        Select Case obj_.GetType().ToString()

            Case "System.Boolean"

                ' Booleans become the bare digits 1 and 0, with no quotes.
                If obj_ = True Then Return 1.ToString Else Return 0.ToString

            Case "System.Byte", "System.Int16", "System.Int32", "System.Int64", "System.Decimal", "System.Double"

                Return obj_.ToString

            Case "System.String"

                'Access value
                Dim value As String = obj_.ToString()

                ' HTML entity and literal en and em dashes are normalized to a plain hyphen before
                ' any other processing.
                value = value.Replace("&#8211;", "-").Replace("&#8212;", "-").Replace("—", "-").Replace("–", "-")

                If type_ = "BigText" Then
                    ' BigText returns early: it is only SQL-sanitized and gets the N prefix for a
                    ' Unicode literal; it is neither trimmed nor HTML-sanitized.
                    Return "N'" + SecurityHelper.SanitizeSQL(value) + "'"
                End If

                'Trim string
                value = value.TrimEnd()

                'Check for HTML
                If Not value.StartsWith("http") And type_ <> "BLOB" And type_ <> "Image" And type_ <> "BigBlob" And Not skipSanitize_ Then

                    'Sanitize HTML
                    value = SecurityHelper.SanitizeString(value)

                    ' Entities in the sanitized text are decoded back to characters only when a
                    ' request context exists; outside a request the text keeps whatever
                    ' SanitizeString produced.
                    If HttpContext.Current IsNot Nothing Then
                        value = HttpContext.Current.Server.HtmlDecode(value)
                    End If

                End If

                If type_ = "Code" Then
                    ' Code values are stored in upper case after SQL sanitizing.
                    Return "'" + SecurityHelper.SanitizeSQL(value).ToUpper() + "'"

                ElseIf type_ = "BLOB" Or type_ = "Image" Or type_ = "BigBlob" Then
                    ' Binary types expect Base64 text and are converted to VARBINARY(MAX) by SQL
                    ' Server's xs:base64Binary XQuery cast; single quotes are doubled because the
                    ' text sits inside an SQL string literal, and SanitizeSQL is not applied here.
                    Return "CAST(N'' AS XML).value('xs:base64Binary(""" + value.Replace("'", "''") + """)','VARBINARY(MAX)')"

                Else

                    Return "'" + SecurityHelper.SanitizeSQL(value) + "'"
                End If

            Case "System.DateTime"

                Dim value As Date = CType(obj_, DateTime)
                ' Dates are written in a fixed year-month-day order, whatever AppCulture is.
                Return "'" + value.ToString("yyyy-MM-dd HH:mm:ss") + "'"

            Case "System.Guid"

                Return "'" + obj_.ToString() + "'"

        End Select

        'Return blank for unknown type
        Return ""

    End Function

#End Region

#Region "SQL Filters"

    ''' <summary>
    ''' The value is split on "." so range bounds are checked one by one: "&lt;=10..20" becomes
    ''' "&lt;=10", "" and "20", operators are removed, and the empty piece is skipped. A decimal
    ''' such as 1.5 is checked as "1" and "5". Only Integer, Decimal, Date and Time columns are
    ''' validated.
    ''' </summary>
    Public Shared Sub CheckSQLFilterValue(ByVal col_ As ColumnInfo, ByVal value_ As String)

        Dim values() As String = value_.Split("."c)

        For Each val As String In values

            'Remove operands
            val = val.Replace("<", "").Replace(">", "").Replace("=", "").Replace("*", "")

            If val <> "" Then

                'If number is given make sure that it's the correct format
                Try

                    Select Case col_.Type

                        Case "Integer"
                            Integer.Parse(val, AppCulture)

                        Case "Decimal"
                            Decimal.Parse(val, AppCulture)

                        Case "Date"
                            DateTime.Parse(val, AppCulture)

                        Case "Time"
                            DateTime.Parse(val, AppCulture)

                    End Select

                Catch ex As Exception
                    ' Any parse failure is reported as ERR_RECORDBADFILTERVALUE with the offending
                    ' piece, not with the whole filter.
                    Throw New Exception(String.Format(GlobalLanguage("ERR_RECORDBADFILTERVALUE"), val))
                End Try

            End If

        Next

    End Sub

    'Converts a list of filters into an SQL filter string
    Public Shared Function GetSQLFilterString(ByVal filters_ As List(Of RecordFieldInfo), ByVal table_ As TableInfo, Optional ByVal addNulls_ As Boolean = False) As String

        ' Each filter becomes one parenthesized group, and groups are joined with AND. Inside a
        ' group the value's parts are joined with OR or AND; e.g. 1|>=5 on column F yields (([F] =
        ' '1') OR ([F] >= '5')), provided SanitizeSQL leaves those characters intact.
        Dim strFilter As String = ""

        For Each filter As RecordFieldInfo In filters_

            'Locate the column in the table
            Dim col As ColumnInfo = Nothing

            For Each column As ColumnInfo In table_.Columns
                ' The column is found by the filter name with the "FF$" and "OR " prefixes
                ' removed, compared case-sensitively; a missing column stops the whole build with
                ' an exception.
                If column.Name = filter.Name.Replace("FF$", "").Replace("OR ", "") Then
                    col = column
                    Exit For
                End If
            Next

            If col Is Nothing Then
                Throw New Exception("Column " & filter.Name & " does not exist in table " & table_.Name)
            End If

            'Update the name if it's a flow field
            If filter.Name.StartsWith("FF$") Then
                ' A name already carrying the FF$ prefix is treated as text, whatever the column's
                ' declared type.
                col.Type = "Text"
            End If

            If Not col.FlowField = "" Then
                ' Columns with a flow field definition get the FF$ prefix after any "OR " prefix,
                ' so "OR Total" becomes "OR FF$Total".
                If filter.Name.StartsWith("OR ") Then
                    filter.Name = "OR FF$" & filter.Name.Replace("OR ", "")
                Else
                    filter.Name = "FF$" & filter.Name
                End If
            End If

            ' The Boolean, Integer and Decimal checks below read the type from the filter, so it
            ' must be copied from the column first.
            filter.Type = col.Type

            Dim value As String = CType(filter.Value, String)
            Dim strFilterSub As String = ""
            ' Parts are split on "|" and joined with OR unless the value contains "&", in which
            ' case it is split on "&" and joined with AND; "1|2&3" gives the parts "1|2" and "3".
            Dim strOp As String = " OR "

            'Handle pipes (OR)
            Dim arrValues() As String = value.Split("|"c)

            'Handle ampersands (AND)
            If value.Contains("&") Then
                strOp = " AND "
                arrValues = value.Split("&"c)
            End If

            For Each filterVal As String In arrValues

                filterVal = filterVal.Trim(" "c)

                ' An empty part stands for NULL: it becomes "null", is rendered as = 'null', and
                ' the replacement after the loop turns that into IS NULL.
                If filterVal.ToString() = "" Then filterVal = "null"

                'Handle prefix
                Dim trimmedVal As String = filterVal.Replace(">", "").Replace("=", "").Replace("<", "").Replace("..", "").Replace("|", "").Replace("&", "")

                Dim preFilter As String = ""
                Dim appFilter As String = ""

                'Prepare NULL option
                If addNulls_ Or (filter.Type = "Boolean" And trimmedVal.ToLower = "false") Then
                    ' With addNulls_, or for a Boolean false, the condition also accepts NULL,
                    ' e.g. (([F] = '0') OR ([F] IS NULL)), so unset booleans count as false.
                    preFilter = "("
                    appFilter = " OR ([" & filter.FriendlyName & "] IS NULL))"
                End If

                'Fix boolean (no conditional operators)
                If filter.Type = "Boolean" And trimmedVal <> "null" Then

                    If trimmedVal.ToLower <> "true" And trimmedVal.ToLower <> "false" And trimmedVal <> "0" And trimmedVal <> "1" Then
                        Throw New Exception("Invalid " & filter.Type & " filter: " & filterVal)
                    End If

                    ' Boolean words are turned into the bit values 1 and 0 after validation, so
                    ' the comparison below works on a bit column.
                    filterVal = filterVal.ToLower.Replace("true", "1").Replace("false", "0")
                End If

                'Check default type format
                If filter.Type = "Integer" And trimmedVal <> "null" Then
                    Dim intValue As Integer = 0
                    ' Checks trimmedVal, from which operators and ".." are removed, so a range
                    ' such as 1..5 is validated as the single number 15.
                    If Integer.TryParse(trimmedVal, NumberStyles.Integer, AppCulture, intValue) = False Then
                        Throw New Exception("Invalid " & filter.Type & " filter: " & filterVal)
                    End If
                End If

                If filter.Type = "Decimal" And trimmedVal <> "null" Then
                    Dim decimalValue As Decimal = 0.0
                    ' Decimal bounds are split on ".." before parsing because removing ".." would
                    ' merge them; "1.5..2.5" is checked as 1.5 and 2.5, and an empty bound such as
                    ' in "..5" is rejected.
                    For Each bound As String In filterVal.Replace(">", "").Replace("=", "").Replace("<", "").Split(New String() {".."}, StringSplitOptions.None)
                        If Decimal.TryParse(bound, NumberStyles.AllowDecimalPoint Or NumberStyles.Float, AppCulture, decimalValue) = False Then
                            Throw New Exception("Invalid " & filter.Type & " filter: " & filterVal)
                        End If
                    Next
                End If

                Try

                    'Sanitize filter value
                    filterVal = SecurityHelper.SanitizeSQL(filterVal)
                    ' Tokens are decoded only here, after splitting and validation, so literal
                    ' brackets, ampersands and pipes from AddFilter or CONST values neither split
                    ' the value nor break the checks above.
                    filterVal = filterVal.Replace("LB;", "(").Replace("RB;", ")").Replace("AS;", "&").Replace("PI;", "|")

                    ' The order of these tests matters: "*" makes a LIKE; ">=" and "<=" must come
                    ' before "=" and "<>" before "<" and ">", otherwise ">=5" would be read as
                    ' "=". Characters still encoded as ST;, LA;, RA; or EQ; are invisible to these
                    ' tests.
                    If filterVal.Contains("*") Then
                        If strFilterSub <> "" Then strFilterSub += strOp
                        ' Wildcards become SQL's %, e.g. AB* gives ([F] LIKE 'AB%').
                        strFilterSub += preFilter & "([" & filter.FriendlyName & "] LIKE '" & filterVal.Replace("*", "%") & "')" & appFilter
                    ElseIf filterVal.Contains(">=") Then
                        If strFilterSub <> "" Then strFilterSub += strOp
                        ' Date, Time and DateTime columns are compared through ConvertDateFilter,
                        ' which parses the value with AppCulture and writes it in a fixed format.
                        If STR_DATE_FILTER_TYPES.Contains(col.Type) Then
                            strFilterSub += preFilter & ConvertDateFilter(filter, filterVal, ">=") & appFilter
                        Else
                            strFilterSub += preFilter & "([" & filter.FriendlyName & "] >= '" & filterVal.Replace(">=", "") & "')" & appFilter
                        End If

                    ElseIf filterVal.Contains("<=") Then
                        If strFilterSub <> "" Then strFilterSub += strOp
                        If STR_DATE_FILTER_TYPES.Contains(col.Type) Then
                            strFilterSub += preFilter & ConvertDateFilter(filter, filterVal, "<=") & appFilter
                        Else
                            strFilterSub += preFilter & "([" & filter.FriendlyName & "] <= '" & filterVal.Replace("<=", "") & "')" & appFilter
                        End If

                    ElseIf filterVal.Contains("=") Then
                        If strFilterSub <> "" Then strFilterSub += strOp
                        If STR_DATE_FILTER_TYPES.Contains(col.Type) Then
                            strFilterSub += preFilter & ConvertDateFilter(filter, filterVal, "=") & appFilter
                        Else
                            ' Every "=" is removed, so "=5" gives ([F] = '5'); the value is quoted
                            ' even for numeric columns.
                            strFilterSub += preFilter & "([" & filter.FriendlyName & "] = '" & filterVal.Replace("=", "") & "')" & appFilter
                        End If

                    ElseIf filterVal.Contains("<>") Then
                        ' "<>null" gives <> 'null', which the replacement after the loop turns
                        ' into IS NOT NULL.
                        If strFilterSub <> "" Then strFilterSub += strOp

                        If STR_DATE_FILTER_TYPES.Contains(col.Type) Then
                            strFilterSub += preFilter & ConvertDateFilter(filter, filterVal, "<>") & appFilter
                        Else
                            strFilterSub += preFilter & "([" & filter.FriendlyName & "] <> '" & filterVal.Replace("<>", "") & "')" & appFilter
                        End If
                    ElseIf filterVal.Contains("<") Then
                        If strFilterSub <> "" Then strFilterSub += strOp

                        If STR_DATE_FILTER_TYPES.Contains(col.Type) Then
                            strFilterSub += preFilter & ConvertDateFilter(filter, filterVal, "<") & appFilter
                        Else
                            strFilterSub += preFilter & "([" & filter.FriendlyName & "] < '" & filterVal.Replace("<", "") & "')" & appFilter
                        End If

                    ElseIf filterVal.Contains(">") Then
                        If strFilterSub <> "" Then strFilterSub += strOp

                        If STR_DATE_FILTER_TYPES.Contains(col.Type) Then
                            strFilterSub += preFilter & ConvertDateFilter(filter, filterVal, ">") & appFilter
                        Else
                            strFilterSub += preFilter & "([" & filter.FriendlyName & "] > '" & filterVal.Replace(">", "") & "')" & appFilter
                        End If

                    ElseIf filterVal.Contains("..") Then
                        ' A range needs two non-empty bounds after empty pieces are dropped; "5.."
                        ' has only one, so indexing the second fails and is reported as an invalid
                        ' filter.
                        If strFilterSub <> "" Then strFilterSub += strOp

                        Dim filters() As String = filterVal.Split(New String() {".."}, StringSplitOptions.None)
                        Dim sanitizedFilters As New ArrayList

                        For Each bound As String In filters
                            If bound <> "" Then sanitizedFilters.Add(bound)
                        Next

                        If col.Type = "Date" Then
                            ' Date ranges cast the column to Date and compare it against both
                            ' bounds at midnight, with the bounds reformatted from AppCulture into
                            ' fixed year/month/day text.
                            strFilterSub += preFilter & "(CAST([" & filter.FriendlyName & "] AS Date) BETWEEN CONVERT(DATETIME, '" & DateTime.Parse(sanitizedFilters(0), AppCulture).ToString("yyyy/MM/dd") & " 00:00:00', 102) AND CONVERT(DATETIME, '" & DateTime.Parse(sanitizedFilters(1), AppCulture).ToString("yyyy/MM/dd") & " 00:00:00', 102))" & appFilter

                        ElseIf col.Type = "DateTime" Then
                            strFilterSub += preFilter & "([" & filter.FriendlyName & "] BETWEEN CONVERT(DATETIME, '" & DateTime.Parse(sanitizedFilters(0), AppCulture).ToString("yyyy/MM/dd HH:mm:ss") & "', 102) AND CONVERT(DATETIME, '" & DateTime.Parse(sanitizedFilters(1), AppCulture).ToString("yyyy/MM/dd HH:mm:ss") & "', 102))" & appFilter

                        ElseIf col.Type = "Time" Then
                            ' Time bounds are placed on 1900/01/01, the date part
                            ' ConvertObjectToString gives stored Time values.
                            strFilterSub += preFilter & "([" & filter.FriendlyName & "] BETWEEN CONVERT(DATETIME, '1900/01/01 " & DateTime.Parse(sanitizedFilters(0), AppCulture).ToString("HH:mm:ss") & "', 102) AND CONVERT(DATETIME, '1900/01/01 " & DateTime.Parse(sanitizedFilters(1), AppCulture).ToString("HH:mm:ss") & "', 102))" & appFilter
                        Else
                            ' Other types use a quoted BETWEEN on the raw bounds, e.g. 10..20
                            ' gives ([F] BETWEEN '10' AND '20').
                            strFilterSub += preFilter & "([" & filter.FriendlyName & "] BETWEEN '" & sanitizedFilters(0) & "' AND '" & sanitizedFilters(1) & "')" & appFilter
                        End If
                    Else
                        ' A value with no operator is an equality test; for date types it goes
                        ' through ConvertDateFilter like "=".
                        If strFilterSub <> "" Then strFilterSub += strOp

                        If STR_DATE_FILTER_TYPES.Contains(col.Type) Then
                            strFilterSub += preFilter & ConvertDateFilter(filter, filterVal, "=") & appFilter
                        Else
                            strFilterSub += preFilter & "([" & filter.FriendlyName & "] = '" & filterVal & "')" & appFilter
                        End If

                    End If
                Catch ex As Exception
                    ' Any failure while building the part, including date parsing and missing
                    ' range bounds, is logged and replaced by one generic message naming the type
                    ' and the value.
                    LoggingHelper.LogException(ex, 0)
                    Throw New Exception("Invalid " & filter.Type & " filter: " & filterVal)
                End Try

            Next

            'Remove empty
            If strFilterSub <> "" Then

                If strFilter <> "" Then
                    strFilter += " AND "
                End If

                'Replace things that aren't needed
                strFilter += "(" & strFilterSub.Replace("<> 'null'", "IS NOT NULL").Replace("= 'null'", "IS NULL") & ")"

            End If

        Next

        ' The remaining tokens are decoded only after every operator test has run, so a CONST
        ' value containing *, <, > or = is compared literally.
        strFilter = strFilter.Replace("ST;", "*").Replace("LA;", "<").Replace("RA;", ">").Replace("EQ;", "=")

        Return strFilter

    End Function

    ''' <summary>
    ''' Builds the condition for one date-like column with the given operator; filter.Type was set
    ''' from the column by the caller.
    ''' </summary>
    Private Shared Function ConvertDateFilter(ByVal filter As RecordFieldInfo, ByVal value As String, ByVal type As String) As String

        If value = "null" Then
            ' Plain "null" is left as = 'null' so the caller's later replacement turns it into IS
            ' NULL.
            Return "([" & filter.FriendlyName & "] = '" & value & "')"
        ElseIf value = "<>null" Then
            Return "([" & filter.FriendlyName & "] IS NOT NULL)"
        ElseIf filter.Type = "Date" Then
            ' The operator text is removed before parsing, and the column is cast to Date so any
            ' time part in the stored value does not affect the comparison.
            Return "(CAST([" & filter.FriendlyName & "] AS Date) " & type & " CONVERT(DATETIME, '" & DateTime.Parse(value.Replace(type, ""), AppCulture).ToString("yyyy/MM/dd") & " 00:00:00', 102))"
        ElseIf filter.Type = "Time" Then
            Return "([" & filter.FriendlyName & "] " & type & " CONVERT(DATETIME, '1900/01/01 " & DateTime.Parse(value.Replace(type, ""), AppCulture).ToString("HH:mm:ss") & "', 102))"
        Else
            Return "([" & filter.FriendlyName & "] " & type & " CONVERT(DATETIME, '" & DateTime.Parse(value.Replace(type, ""), AppCulture).ToString("yyyy/MM/dd HH:mm:ss") & "', 102))"
        End If

    End Function

    ''' <summary>
    ''' The case-sensitive Contains acts as a quick gate before the case-insensitive regex; only the
    ''' first TOP(...) is used, and its text runs up to the first ")", e.g. "TOP(10)" gives "TOP(10)
    ''' ".
    ''' </summary>
    Public Shared Function GetTop(ByVal view_ As String) As String

        Dim strTopQry As String = ""

        If view_.Contains("TOP") Then

            Dim regTop As Regex = New Regex("TOP\s*\((.*?)\)", RegexOptions.IgnoreCase)

            Dim matchesTop As MatchCollection = regTop.Matches(view_)

            If matchesTop.Count > 0 Then

                strTopQry = "TOP(" + matchesTop(0).Groups(1).Value + ") "

            End If
        End If

        Return strTopQry

    End Function

    ''' <summary>
    ''' Returns the OFFSET and FETCH parts in view syntax, e.g. "OFFSET(20) FETCH(10) ", so
    ''' AddFilter can put them back into a rebuilt view; GetOffset and GetFetch give the T-SQL form
    ''' instead.
    ''' </summary>
    Public Shared Function GetOffsetAndFetch(ByVal view_ As String) As String

        Dim strOffsetQry As String = ""

        If view_.Contains("OFFSET") Then

            Dim regOffset As Regex = New Regex("OFFSET\s*\((.*?)\)", RegexOptions.IgnoreCase)

            Dim matchesOffset As MatchCollection = regOffset.Matches(view_)

            If matchesOffset.Count > 0 Then

                strOffsetQry += "OFFSET(" + matchesOffset(0).Groups(1).Value + ") "

            End If
        End If

        If view_.Contains("FETCH") Then

            Dim regFetch As Regex = New Regex("FETCH\s*\((.*?)\)", RegexOptions.IgnoreCase)

            Dim matchesFetch As MatchCollection = regFetch.Matches(view_)

            If matchesFetch.Count > 0 Then

                strOffsetQry += "FETCH(" + matchesFetch(0).Groups(1).Value + ") "

            End If
        End If


        Return strOffsetQry

    End Function

    ''' <summary>
    ''' Turns OFFSET(20) into " OFFSET 20 ROWS"; the leading space lets it be appended straight
    ''' after an ORDER BY clause.
    ''' </summary>
    Public Shared Function GetOffset(ByVal view_ As String) As String

        Dim strOffsetQry As String = ""
        If view_.Contains("OFFSET") Then

            Dim regOffset As Regex = New Regex("OFFSET\s*\((.*?)\)", RegexOptions.IgnoreCase)

            Dim matchesOffset As MatchCollection = regOffset.Matches(view_)

            If matchesOffset.Count > 0 Then

                strOffsetQry = " OFFSET " + matchesOffset(0).Groups(1).Value + " ROWS"

            End If
        End If

        Return strOffsetQry

    End Function

    ''' <summary>
    ''' Turns FETCH(10) into " FETCH NEXT 10 ROWS ONLY", which follows the OFFSET text from
    ''' GetOffset.
    ''' </summary>
    Public Shared Function GetFetch(ByVal view_ As String) As String

        Dim strFetchQry As String = ""
        If view_.Contains("FETCH") Then

            Dim regFetch As Regex = New Regex("FETCH\s*\((.*?)\)", RegexOptions.IgnoreCase)

            Dim matchesFetch As MatchCollection = regFetch.Matches(view_)

            If matchesFetch.Count > 0 Then

                strFetchQry = " FETCH NEXT " + matchesFetch(0).Groups(1).Value + " ROWS ONLY"

            End If
        End If

        Return strFetchQry

    End Function

    ''' <summary>
    ''' A case-sensitive substring test anywhere in the view.
    ''' </summary>
    Public Shared Function GetDistinct(ByVal view_ As String) As String

        If view_.Contains("DISTINCT") Then
            Return "DISTINCT "
        Else
            Return ""
        End If

    End Function

    Public Shared Function GetRecordLock(ByVal view_ As String) As String

        If view_.Contains("RECORDLOCK") Then
            ' RECORDLOCK becomes row-level exclusive lock hints; AddFilter turns the non-empty
            ' result back into the RECORDLOCK keyword when it rebuilds a view.
            Return " WITH (ROWLOCK XLOCK)"
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Returns sorting in view syntax for rebuilding views: "SORTING(Name) ... ORDER(Descending)"
    ''' gives "SORTING(Name)  ORDER(Descending) ", with the doubled space coming from the separator
    ''' before ORDER.
    ''' </summary>
    Public Shared Function GetSorting(ByVal view_ As String) As String

        Dim strOrderBy As String = ""

        If view_.Contains("SORTING") Then

            Dim regSortBy As Regex = New Regex("SORTING\s*\((.*?)\)", RegexOptions.IgnoreCase)

            Dim matchesSortBy As MatchCollection = regSortBy.Matches(view_)

            If matchesSortBy.Count > 0 Then

                strOrderBy += "SORTING(" + matchesSortBy(0).Groups(1).Value + ") "

            End If

        End If

        If view_.Contains("ORDER") Then

            Dim regOrderBy As Regex = New Regex("ORDER\s*\((.*?)\)", RegexOptions.IgnoreCase)

            Dim matchesOrderBy As MatchCollection = regOrderBy.Matches(view_)

            If matchesOrderBy.Count > 0 Then

                strOrderBy += " ORDER(" + matchesOrderBy(0).Groups(1).Value + ") "

            End If

        End If

        Return strOrderBy

    End Function

    Public Shared Function GetFilters(ByVal view_ As String) As List(Of RecordFieldInfo)

        Dim listFilters As New List(Of RecordFieldInfo)

        If view_.Contains("WHERE") Then

            ' Normalizes "WHERE (" so the parse can start right after the six characters of
            ' "WHERE(".
            view_ = view_.Replace("WHERE (", "WHERE(")

            'Find filter defs
            Dim regFilters As Regex = New Regex("\,*(.*?)\=\s*(\w+)\s*\((.*?)\)", RegexOptions.IgnoreCase)

            ' Group 1 is the field name after any leading commas, group 2 the filter kind such as
            ' FILTER or CONST, and group 3 the value up to the first ")", so a ")" inside a value
            ' must be encoded as RB; (which AddFilter does).
            Dim matchesFilters As MatchCollection = regFilters.Matches(view_.Substring(view_.IndexOf("WHERE(") + 6))

            For Each match As Match In matchesFilters

                Dim filterInfo As New RecordFieldInfo

                filterInfo.Name = match.Groups(1).Value.TrimStart(" "c)
                filterInfo.Value = match.Groups(3).Value

                If match.Groups(2).Value = "CONST" Then
                    ' CONST values are literals, so their operator characters are encoded:
                    ' Type=CONST(A|B) gives the value "API;B", which GetSQLFilterString compares
                    ' as the literal A|B instead of splitting it. FILTER values keep their
                    ' operators.
                    filterInfo.Value = filterInfo.Value.ToString.Replace("&", "AS;").Replace("|", "PI;").Replace("*", "ST;").Replace("<", "LA;").Replace(">", "RA;").Replace("=", "EQ;")
                End If

                listFilters.Add(filterInfo)

            Next

        End If

        Return listFilters

    End Function

    ''' <summary>
    ''' Same scan as GetFilters, but each match is returned as its raw "Name=KIND(value)" text with
    ''' nothing encoded, so AddFilter can copy the other filters verbatim.
    ''' </summary>
    Public Shared Function GetFilterStrings(ByVal view_ As String) As List(Of String)

        Dim listFilters As New List(Of String)

        If view_.Contains("WHERE") Then

            view_ = view_.Replace("WHERE (", "WHERE(")

            'Find filter defs
            Dim regFilters As Regex = New Regex("\,*(.*?\=\s*\w+\s*\(.*?\))", RegexOptions.IgnoreCase)

            Dim matchesFilters As MatchCollection = regFilters.Matches(view_.Substring(view_.IndexOf("WHERE(") + 6))

            For Each match As Match In matchesFilters
                listFilters.Add(match.Groups(1).Value.TrimStart(" "c))
            Next

        End If

        Return listFilters

    End Function

    ''' <summary>
    ''' Rebuilds the whole view with field_'s filter replaced, e.g. view "WHERE(A=FILTER(1))" with
    ''' field B and filter 2 gives "WHERE(A=FILTER(1), B=FILTER(2))". An empty filter_ removes
    ''' field_'s filter, and WHERE is left out when no filters remain. Only the parts found by the
    ''' Get* helpers are carried into the result.
    ''' </summary>
    Public Shared Function AddFilter(ByVal view_ As String, ByVal field_ As String, ByVal filter_ As String) As Object

        'Define format
        Dim strFilter As String = "{0}=FILTER({1})"
        ' Parentheses in the new value are encoded so the regexes in GetFilters and
        ' GetFilterStrings, which stop at the first ")", keep the value whole.
        filter_ = filter_.Replace("(", "LB;").Replace(")", "RB;")

        strFilter = String.Format(strFilter, field_, filter_)

        Dim doClear As Boolean = (filter_ = "")
        ' Placeholders order the result as DISTINCT, RECORDLOCK, OFFSET/FETCH, TOP, SORTING/ORDER,
        ' then WHERE( filters ).
        Dim format As String = "{6}{7}{5}{4}{0}{1}{2}{3}"

        Dim strOffsetQry As String = GetOffsetAndFetch(view_)
        Dim strTopQry As String = GetTop(view_)
        Dim strOrderQry As String = GetSorting(view_)
        Dim strFilterQry As String = ""
        Dim strWhereQry As String = ""
        Dim strEndQry As String = ""
        Dim strDistinctQry As String = GetDistinct(view_)
        Dim strLockQry As String = If(GetRecordLock(view_) = "", "", "RECORDLOCK ")

        If Not doClear Then
            strFilterQry = "WHERE("
            strEndQry = ")"
        End If

        Dim filters As List(Of String) = GetFilterStrings(view_)

        For Each currFilter As String In filters

            ' An existing filter is replaced when its text starts with field_ followed by "=", so
            ' a filter on "Nos" stays when field_ is "No".
            If Not currFilter.StartsWith(field_ & "=") Then
                strFilterQry = "WHERE("
                strEndQry = ")"

                If strWhereQry = "" Then
                    strWhereQry = currFilter
                Else
                    strWhereQry = strWhereQry & "," & currFilter
                End If

            End If

        Next

        'Add latest filter def
        If Not doClear Then
            If strWhereQry = "" Then
                strWhereQry = strFilter
            Else
                strWhereQry = strWhereQry & ", " & strFilter
            End If
        End If

        'Create and return the updated view statement
        Return String.Format(format, strOrderQry, strFilterQry, strWhereQry, strEndQry, strTopQry, strOffsetQry, strDistinctQry, strLockQry)

    End Function

    ''' <summary>
    ''' Returns the value of the first filter whose name matches exactly, or "" when there is none;
    ''' CONST values come back still encoded.
    ''' </summary>
    Public Shared Function GetFilter(ByVal name_ As String, ByVal view_ As String) As String

        Dim filters As List(Of RecordFieldInfo) = GetFilters(view_)

        For Each filter As RecordFieldInfo In filters
            If filter.Name = name_ Then Return CType(filter.Value, String)
        Next

        Return ""

    End Function

    ''' <summary>
    ''' Splits a flow field definition into type, table, field and filter: "Sum(Ledger.Amount
    ''' WHERE(No=FIELD(No)))" gives "Sum", "Ledger", "Amount" and "WHERE(No=FIELD(No))".
    ''' </summary>
    Public Shared Function SplitFlowFieldDefinition(flowfielddef As String) As String()

        'Get the parts
        Dim FlowType As String = flowfielddef.Substring(0, flowfielddef.IndexOf("("))
        Dim FlowTables As String = flowfielddef.Substring(flowfielddef.IndexOf("(") + 1)
        ' Drops the closing bracket of the outer call so only its argument remains.
        FlowTables = FlowTables.Substring(0, FlowTables.Length - 1)

        Dim tables() As String

        If FlowTables.IndexOf("WHERE") > 0 Then
            ' The table part stops one character before WHERE, dropping the separating space.
            tables = New String() {FlowTables.Substring(0, FlowTables.IndexOf("WHERE") - 1), FlowTables.Substring(FlowTables.IndexOf("WHERE"))}
        Else
            tables = New String() {FlowTables}
        End If

        ' The table part must be "Table.Field"; without a dot there is no second element and the
        ' return below throws.
        Dim details() As String = tables(0).Split("."c)

        Dim filter As String = ""

        If tables.Length > 1 Then
            filter = tables(1)
        End If

        Return New String() {FlowType, details(0), details(1), filter}

    End Function

#End Region

#Region "Permissions"

    ''' <summary>
    ''' Maps a permission type to the matching flag of one entry; an unknown type gives False.
    ''' </summary>
    Private Shared Function CheckPermission(ByVal sec_ As SecurityInfo, ByVal permtype_ As Integer) As Boolean
        If permtype_ = PermissionTypeInfo.Select Then Return sec_.CanSelect
        If permtype_ = PermissionTypeInfo.Insert Then Return sec_.CanInsert
        If permtype_ = PermissionTypeInfo.Modify Then Return sec_.CanUpdate
        If permtype_ = PermissionTypeInfo.Delete Then Return sec_.CanDelete
        Return False
    End Function

    Private Shared Function CheckPermissions(ByVal security_ As List(Of SecurityInfo), ByVal type_ As String, ByVal id_ As String, ByVal permtype_ As Integer) As Boolean

        ' No security list means no restrictions, so every check passes.
        If security_ Is Nothing Then Return True

        Dim hasperm As Boolean = False

        ' Every entry is scanned without stopping, so when several entries match (type exactly,
        ' name in any case) the last one decides; no match gives False.
        For Each sec As SecurityInfo In security_
            If sec.Type = type_ And sec.Name.ToUpper = id_.ToUpper Then
                hasperm = CheckPermission(sec, permtype_)
            End If
        Next

        Return hasperm

    End Function

    ''' <summary>
    ''' These four wrappers differ only in the permission type passed to CheckPermissions.
    ''' </summary>
    Public Shared Function CanSelect(ByVal security_ As List(Of SecurityInfo), ByVal type_ As String, ByVal id_ As String) As Boolean
        Return CheckPermissions(security_, type_, id_, PermissionTypeInfo.Select)
    End Function

    Public Shared Function CanInsert(ByVal security_ As List(Of SecurityInfo), ByVal type_ As String, ByVal id_ As String) As Boolean
        Return CheckPermissions(security_, type_, id_, PermissionTypeInfo.Insert)
    End Function

    Public Shared Function CanModify(ByVal security_ As List(Of SecurityInfo), ByVal type_ As String, ByVal id_ As String) As Boolean
        Return CheckPermissions(security_, type_, id_, PermissionTypeInfo.Modify)
    End Function

    Public Shared Function CanDelete(ByVal security_ As List(Of SecurityInfo), ByVal type_ As String, ByVal id_ As String) As Boolean
        Return CheckPermissions(security_, type_, id_, PermissionTypeInfo.Delete)
    End Function

#End Region

End Class
