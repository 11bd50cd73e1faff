''' <summary>
''' The TokenInfo class contains token, autorization, and session information.
''' </summary>
Public Class TokenInfo

  ''' <summary>
  ''' TokenInfo constructor.
  ''' </summary>
  ''' <param name="userName_">User name.</param>
  ''' <param name="expires_">Expiration (Optional). Default: 5 minutes.</param>
  ''' <param name="token_">Token ID (Optional).</param>
  Public Sub New(ByVal userName_ As String, Optional ByVal expires_ As TimeSpan = Nothing, Optional ByVal token_ As String = "")
    m_userName = userName_
    ' Nothing for a TimeSpan is zero, so an explicit zero also gets the five-minute default.
    If expires_ = Nothing Then expires_ = New TimeSpan(0, 5, 0)
    ' Expiry is fixed at construction from local time. Nothing in this class extends it.
    m_expires = Now + expires_
    m_token = token_
  End Sub

  Private m_userName As String = ""
  ''' <summary>
  ''' Gets the user name for this TokenInfo object.
  ''' </summary>
  ''' <value>String</value>
  ''' <returns>String</returns>
  Public ReadOnly Property Username As String
    Get
      Return m_userName
    End Get
  End Property

  Private m_expires As Date = Nothing
  ''' <summary>
  ''' Gets the expiration for this TokenInfo object.
  ''' </summary>
  ''' <value>Date</value>
  ''' <returns>Date</returns>
  Public ReadOnly Property Expires As Date
    Get
      Return m_expires
    End Get
  End Property

  ''' <summary>
  ''' The list starts empty, so Security is only Nothing if a caller sets it so.
  ''' </summary>
  Private m_security As New ArrayList

  Private m_token As String = ""
  ''' <summary>
  ''' Gets the Token ID for this TokenInfo object.
  ''' </summary>
  ''' <value>String</value>
  ''' <returns>String</returns>
  Public ReadOnly Property Token As String
    Get
      Return m_token
    End Get
  End Property

  ''' <summary>
  ''' Gets or sets security information for this TokenInfo object.
  ''' </summary>
  ''' <value>ArrayList</value>
  ''' <returns>ArrayList</returns>
  ''' <remarks>
  ''' This property is set by the Authenticate function.
  '''  </remarks>
  Public Property Security As ArrayList
    Get
      Return m_security
    End Get
    Set(ByVal value As ArrayList)
      m_security = value
    End Set
  End Property


End Class
