''' <summary>
''' Holds descriptive data about a file: the name and length passed to the constructor, plus an
''' expiry time and MIME type that callers set afterwards through read-write properties that accept
''' any value unchecked.
''' </summary>
Public Class ApplicationFileInfo

    Private m_name As String = ""

    Private m_length As Long = 0

    ''' <summary>
    ''' Now is evaluated per instance at construction, so Expires defaults to the creation time
    ''' rather than an empty date.
    ''' </summary>
    Private m_expires As Date = Now

    Private m_mimeType As String = ""

    Sub New(name_ As String, length_ As Long)
        m_name = name_
        m_length = length_
    End Sub

    Property Name As String
        Get
            Return m_name
        End Get
        Set(value As String)
            m_name = value
        End Set
    End Property

    Property Length As Long
        Get
            Return m_length
        End Get
        Set(value As Long)
            m_length = value
        End Set
    End Property
    
    Property Expires As Date
        Get
            Return m_expires
        End Get
        Set(value As Date)
            m_expires = value
        End Set
    End Property
    
    Property MimeType As String
        Get
            Return m_mimeType
        End Get
        Set(value As String)
            m_mimeType = value
        End Set
    End Property

End Class
