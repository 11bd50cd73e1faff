' Describes a named code module with its source text, a license part and a startup flag. It is
' marked serializable, so instances can be persisted or passed across boundaries with all four
' fields.
Imports Bravovo.Framework.LoggingLayer


<Serializable()> Public Class CodeModuleInfo
    Private m_name As String = ""
    Private m_licensePart As String = ""
    Private m_code As String = ""
    Private m_startup As Boolean = False

    Property Name() As String
        Get
            Return m_name
        End Get
        Set(ByVal Value As String)
            m_name = Value
        End Set
    End Property

    Public Property LicensePart() As String
        Get
            Return m_licensePart
        End Get
        Set(ByVal Value As String)
            m_licensePart = Value
        End Set
    End Property

    Property Code() As String
        Get
            Return m_code
        End Get
        Set(ByVal Value As String)
            m_code = Value
        End Set
    End Property

    Property Startup() As Boolean
        Get
            Return m_startup
        End Get
        Set(ByVal Value As Boolean)
            m_startup = Value
        End Set
    End Property

    ''' <summary>
    ''' Overwrites all four fields from the given module; a Nothing argument raises a
    ''' NullReferenceException on the first property read.
    ''' </summary>
    Public Sub Copy(ByVal code_ As CodeModuleInfo)
        m_name = code_.Name
        m_licensePart = code_.LicensePart
        m_code = code_.Code
        m_startup = code_.Startup
    End Sub
End Class
