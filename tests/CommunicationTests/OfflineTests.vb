Imports System.Web.Script.Serialization

''' <summary>Issue 9: offline data packs behind the licence check.</summary>
<Collection("Installed")>
Public Class OfflineTests

    Private ReadOnly m_f As Installed
    Private ReadOnly m_js As New JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}

    Public Sub New(ByVal f As Installed)
        m_f = f
    End Sub

    ''' <summary>
    ''' The download runs inside a client-begun transaction that is then committed. The result is a
    ''' pair: the pack's file name and the pack's JSON.
    ''' </summary>
    Private Function Download(ByVal pack As Integer) As Object()
        Assert.Equal("true", m_f.Query("BeginTransaction", "SA"))
        Dim r As String = m_f.Query("DownloadDataPack", "SA", """pack_"":" & pack)
        Assert.Equal("true", m_f.Query("CommitTransaction", "SA"))
        Return m_js.Deserialize(Of Object())(r)
    End Function

    Private Function Status(ByVal name As String) As String
        ' The data pack ID is the number inside the file name, so "DataPack12.pak" looks up ID 12.
        Return CStr(m_f.Scalar("SELECT [Status] FROM [Xpress Offline Data Pack] WHERE [ID]=@p0", CInt(name.Replace("DataPack", "").Replace(".pak", ""))))
    End Function

    Private Shared Function AddPage(ByVal sid As String) As String
        Sql.AddPage(Installed.Service(sid, "SA"), "Offline Page", "")
        Return Nothing
    End Function

    <Fact>
    Public Sub DownloadDataPackZeroHoldsPagesTablesRecordsAndTheUser()
        m_f.Site.Run(AddressOf AddPage, m_f.Session("SA"))
        m_f.Insert("Xpress Offline Object|Type=TABL|Name=Xpress Hosts|Pack=0;Xpress Offline Object|Type=PAGE|Name=Offline Page|Pack=0")
        Dim r As Object() = Download(0)
        Assert.Matches("^DataPack[0-9]+\.pak$", CStr(r(0)))
        Assert.Equal("Created", Status(r(0)))
        ' Pages come first, then tables. The records of the packed table, which include localhost,
        ' are at index 3, and the username, encrypted under the user hash, is at index 4.
        Dim pack As Object() = m_js.Deserialize(Of Object())(r(1))
        Assert.Equal("Offline Page", pack(0)(0)("Name"))
        Assert.Equal("Xpress Hosts", pack(1)(0)("Name"))
        Assert.Contains("localhost", m_js.Serialize(pack(3)))
        'The user hash is the one Authorize keeps in the session: the hash of the lower-case username.
        Dim hash As String = SecurityHelper.HashString("sa")
        ' The offline cookie is the username and that hash joined by "|".
        Assert.Equal("""SA|" & hash & """", m_f.Query("GetOfflineCookie", "SA"))
        Assert.Equal("SA", New Crypto(hash).Decrypt(pack(4)))
    End Sub

    Private Shared Function Rec(ByVal id As Integer, ByVal host As String) As String
        ' Timestamp reuses the ID value.
        Return "{""Table"":""Xpress Hosts"",""RecID"":""Xpress Hosts: " & id & """,""NewRecord"":false,""UnAssigned"":false,""Timestamp"":" & id &
            ",""Fields"":[{""Name"":""ID"",""Type"":""Integer"",""Caption"":"""",""Value"":" & id & "},{""Name"":""Host"",""Type"":""Text"",""Caption"":"""",""Value"":""" & host & """}]}"
    End Function

    Private Function Upload(ByVal name As String, ByVal content As String) As String
        ' A chunk size larger than the content means chunk 0 carries the whole text, which is
        ' serialized as a JSON string.
        m_f.Query("CreateFileForUpload", "SA", """name_"":""" & name & """,""length_"":" & content.Length & ",""chunkSize_"":100000,""mime_"":""application/json""")
        m_f.Query("UploadChunk", "SA", """name_"":""" & name & """,""chunk_"":0,""chunkData_"":" & m_js.Serialize(content))
        Return m_f.Query("UploadDataPack", "SA", """name_"":""" & name & """")
    End Function

    <Fact>
    Public Sub PackGoesCreatedDownloadedUploadedAppliedAndUploadAppliesTheChanges()
        m_f.Insert("Xpress Hosts|ID=60|Host=offline.modify;Xpress Hosts|ID=61|Host=offline.delete")
        Dim name As String = Download(1)(0)
        Assert.Equal("Created", Status(name))
        Assert.Equal("null", m_f.Query("DownloadedDataPack", "SA", """name_"":""" & name & """"))
        Assert.Equal("Downloaded", Status(name))
        ' A malformed pack is answered with an error, but the status still moves to Uploaded, and
        ' the same name can be uploaded again.
        Assert.StartsWith("{""Message"":", Upload(name, "[[{"))
        Assert.Equal("Uploaded", Status(name))
        ' The three groups insert ID 62, change ID 60 and remove ID 61. The removal is why the
        ' third value in the result is empty.
        Assert.Equal("[]", Upload(name, "[[" & Rec(62, "offline.insert") & "],[" & Rec(60, "offline.modified") & "],[" & Rec(61, "") & "]]"))
        Assert.Equal("Applied", Status(name))
        Assert.Equal("offline.insert|offline.modified|", String.Join("|", {62, 60, 61}.Select(Function(i) CStr(m_f.Scalar("SELECT [Host] FROM [Xpress Hosts] WHERE [ID]=@p0", i)))))
        ' An unknown pack name gives a fixed error message.
        Assert.Equal("{""Message"":""Cannot find data pack on server""}", m_f.Query("DownloadedDataPack", "SA", """name_"":""DataPack999999.pak"""))
    End Sub

End Class
