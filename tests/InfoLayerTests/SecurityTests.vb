''' <summary>
''' Covers permission lookups on SecurityInfo lines, string hashing, HTML and SQL sanitizing, and
''' encryption with connection-string handling. SanitizeString depends on
''' GlobalConstants.SECURITY_MODE, so the test that turns it off restores it in Finally.
''' </summary>
Public Class SecurityTests

    <Fact>
    Public Sub PermissionsFollowSecurityLines()
        ' The four permission functions share one signature, so one loop runs each against the
        ' same lines. Index 2 is CanModify, which is granted by the CanUpdate flag.
        Dim checks As New List(Of Func(Of List(Of SecurityInfo), String, String, Boolean)) From {
            AddressOf InfoHelper.CanSelect, AddressOf InfoHelper.CanInsert, AddressOf InfoHelper.CanModify, AddressOf InfoHelper.CanDelete}
        Dim lines As New List(Of SecurityInfo) From {
            New SecurityInfo With {.Type = "Table", .Name = "Customer", .CanSelect = True, .CanUpdate = True},
            New SecurityInfo With {.Type = "Table", .Name = "Vendor", .CanInsert = True, .CanDelete = True}}
        For i As Integer = 0 To 3
            ' A Nothing list grants every permission. Otherwise the name matches without regard to
            ' case (CUSTOMER finds Customer), while an unlisted name or a different Type grants
            ' nothing.
            Assert.True(checks(i)(Nothing, "Table", "Anything"))
            Assert.Equal(i = 0 Or i = 2, checks(i)(lines, "Table", "CUSTOMER"))
            Assert.Equal(i = 1 Or i = 3, checks(i)(lines, "Table", "Vendor"))
            Assert.False(checks(i)(lines, "Table", "Item"))
            Assert.False(checks(i)(lines, "Page", "Vendor"))
        Next
    End Sub

    <Fact>
    Public Sub HashIsStableAndDistinct()
        ' Pins the exact hex output for a fixed input, so any change to the hashing fails here.
        ' Equal inputs hash equally, and case changes the result.
        Assert.Equal("ddaf35a193617abacc417349ae20413112e6fa4e89a97ea20a9eeee64b55d39a2192992a274fc1a836ba3c23a3feebbd454d4423643ce80e2a9ac94fa54ca49f", SecurityHelper.HashString("abc"))
        Assert.Equal(SecurityHelper.HashString("secret"), SecurityHelper.HashString("secret"))
        Assert.NotEqual(SecurityHelper.HashString("secret"), SecurityHelper.HashString("Secret"))
        Assert.Null(SecurityHelper.HashString(Nothing))
    End Sub

    <Fact>
    Public Sub SanitizeRemovesScript()
        ' Script elements are dropped whole, and event-handler attributes are removed. Unquoted
        ' attribute values are quoted, and SanitizeSQL doubles single quotes.
        Assert.Equal("<b>hi</b>", SecurityHelper.SanitizeString("<script>alert(1)</script><b>hi</b>"))
        Assert.Equal("<img src=""x"">", SecurityHelper.SanitizeString("<img src=x onerror=alert(1)>"))
        Assert.Equal("it''s", SecurityHelper.SanitizeSQL("it's"))
        GlobalConstants.SECURITY_MODE = False
        Try
            Assert.Equal("<script>x</script>", SecurityHelper.SanitizeString("<script>x</script>"))
        Finally
            GlobalConstants.SECURITY_MODE = True
        End Try
    End Sub

    <Fact>
    Public Sub EncryptedStringsRoundTrip()
        Dim plain As String = "User Id=sa;Password=p;Data Source=127.0.0.1,1433;Initial Catalog=Demo;Encrypt=False"
        Dim cipher As String = InfoHelper.EncryptString(plain)
        Assert.NotEqual(plain, cipher)
        ' Different plaintexts give different ciphertexts, and an empty string maps to empty in
        ' both directions.
        Assert.NotEqual(cipher, InfoHelper.EncryptString(plain & "x"))
        Assert.Equal(plain, InfoHelper.DecryptString(cipher))
        Assert.Equal("", InfoHelper.EncryptString(""))
        Assert.Equal("", InfoHelper.DecryptString(""))
        ' ProcessConnectionString accepts the encrypted or the plain form and returns plain text.
        ' GetUserFromConnection reads User Id from the encrypted form.
        Assert.Equal(plain, InfoHelper.ProcessConnectionString(cipher))
        Assert.Equal(plain, InfoHelper.ProcessConnectionString(plain))
        Assert.Equal("sa", InfoHelper.GetUserFromConnection(cipher))
        ' An encrypted connection string holding only a Data Source is refused with an exception.
        Assert.Throws(Of Exception)(Function() InfoHelper.ProcessConnectionString(InfoHelper.EncryptString("Data Source=x")))
    End Sub

End Class
