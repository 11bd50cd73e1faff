Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization

''' <summary>
''' Turns tables, pages and code modules into the text stored in [Xpress Object].[MetaData] (their
''' unindented XmlSerializer form) and back, and reads the licence text stored in [Xpress License].[License].
''' </summary>
Public NotInheritable Class CompilationHelper

    Private Sub New()
    End Sub

    Public Shared Function CompileTableInfo(ByVal table_ As TableInfo, ByVal license_ As LicenseInfo) As String
        Return Compile(table_)
    End Function

    Public Shared Function CompilePageInfo(ByVal page_ As PageInfo, ByVal license_ As LicenseInfo) As String
        Return Compile(page_)
    End Function

    Public Shared Function CompileCodeModuleInfo(ByVal code_ As CodeModuleInfo, ByVal license_ As LicenseInfo) As String
        Return Compile(code_)
    End Function

    Public Shared Function UnCompileTableInfo(ByVal text_ As String, ByVal license_ As LicenseInfo) As TableInfo
        Return UnCompile(Of TableInfo)(text_)
    End Function

    Public Shared Function UnCompilePageInfo(ByVal text_ As String, ByVal license_ As LicenseInfo) As PageInfo
        Return UnCompile(Of PageInfo)(text_)
    End Function

    Public Shared Function UnCompileCodeModuleInfo(ByVal text_ As String, ByVal license_ As LicenseInfo) As CodeModuleInfo
        Return UnCompile(Of CodeModuleInfo)(text_)
    End Function

    ''' <summary>
    ''' The licence is stored encrypted with the application key; a text that does not decrypt to a
    ''' licence throws.
    ''' </summary>
    Public Shared Function UnCompileLicenseInfo(ByVal text_ As String) As LicenseInfo
        Return UnCompile(Of LicenseInfo)(InfoHelper.DecryptString(text_))
    End Function

    Private Shared Function Compile(ByVal obj_ As Object) As String
        Using writer As New Utf8StringWriter, xml_ As XmlWriter = XmlWriter.Create(writer)
            Call New XmlSerializer(obj_.GetType).Serialize(xml_, obj_)
            xml_.Flush()
            Return writer.ToString
        End Using
    End Function

    Private Shared Function UnCompile(Of T)(ByVal text_ As String) As T
        Using reader As New StringReader(text_)
            Return CType(New XmlSerializer(GetType(T)).Deserialize(reader), T)
        End Using
    End Function

End Class
