Public Class CompilationTests

    <Fact>
    Public Sub TableInfoRoundTrip()
        Dim table As New TableInfo With {.Name = "Customer", .LicensePart = "00002"}
        Dim text As String = CompilationHelper.CompileTableInfo(table, New LicenseInfo)
        Dim back As TableInfo = CompilationHelper.UnCompileTableInfo(text, New LicenseInfo)
        Assert.Equal("Customer", back.Name)
    End Sub

End Class
