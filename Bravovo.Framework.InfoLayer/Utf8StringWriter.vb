' A StringWriter whose Encoding property reports UTF-8 instead of UTF-16.
Imports System.IO
Imports System.Text

Public Class Utf8StringWriter
    Inherits StringWriter

    Public Overrides ReadOnly Property Encoding As Encoding
        Get
            Return Text.Encoding.UTF8
        End Get
    End Property

End Class
