''' <summary>
''' The PageParameter object defines a parameter to pass to a Page object.
''' </summary>
''' <remarks> 
''' PageParameters are passed to Pages when displayed through the Platform.
''' </remarks>
Public Class PageParameter

  ''' <summary>
  ''' PageParameter constructor for a key-value pair.   
  ''' </summary>
  ''' <param name="key_">The object name.</param>
  ''' <param name="value_">The subref (if applicable).</param>
  Public Sub New(ByVal key_ As String, ByVal value_ As String)
    ' Key and value are fixed here, and no member changes them later.
    m_keyval = New KeyValuePair(Of String, String)(key_, value_)
  End Sub

  ''' <summary>
  ''' KeyValuePair is a structure, so this field is never Nothing.
  ''' </summary>
  Private m_keyval As KeyValuePair(Of String, String)

  ''' <summary>
  ''' Gets the key part of the key-value pair.
  ''' </summary>
  ''' <value>String</value>
  ''' <returns>String</returns>
  Public ReadOnly Property Key As String
    Get
      Return m_keyval.Key
    End Get
  End Property
  ''' <summary>
  ''' Gets the value part of the key-value pair.
  ''' </summary>
  ''' <value>String</value>
  ''' <returns>String</returns>
  Public ReadOnly Property Value As String
    Get
      Return m_keyval.Value
    End Get
  End Property

End Class
