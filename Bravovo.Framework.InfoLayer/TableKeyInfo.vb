''' <summary>
''' The TableKeyInfo object contains meta information about an indexed key.
''' </summary>
''' <remarks> 
''' TableKeyInfo objects are port of the <see cref="TableInfo"/> object collection. Keys will determine access
''' to database information.
''' </remarks>
<Serializable()>
Public Class TableKeyInfo

  ''' <summary>
  ''' A parameterless constructor lets serializers build an empty key, whose Columns then starts
  ''' as "".
  ''' </summary>
  Public Sub New()
  End Sub

  ''' <summary>
  ''' TableKeyInfo constructor.   
  ''' </summary>
  ''' <param name="cols_">Column(s) for the key.</param>
  Public Sub New(ByVal cols_ As String)
    ' cols_ is stored as given, delimiters included. Nothing here splits or checks it.
    m_columns = cols_
  End Sub

  Private m_columns As String = ""

  ''' <summary>
  ''' Gets or sets column(s) in this key instance. If multiple columns ar used, they are delimited.   
  ''' </summary>
  ''' <value>String</value>
  ''' <returns>String</returns>
  Public Property Columns As String
    Get
      Return m_columns
    End Get
    Set(ByVal value As String)
      m_columns = value
    End Set
  End Property

  Private m_included As String = ""
  ''' <summary>
  ''' Gets or set included column(s) in this key instance. If multiple columns are used, they are delimited.   
  ''' </summary>
  ''' <value>String</value>
  ''' <returns>String</returns>
  Public Property Included As String
    Get
      Return m_included
    End Get
    Set(ByVal value As String)
      m_included = value
    End Set
  End Property

  ''' <summary>
  ''' A new key is non-unique unless set.
  ''' </summary>
  Private m_unique As Boolean = False
  ''' <summary>
  ''' Gets or sets if this key instance is unique.   
  ''' </summary>
  ''' <value>Boolean</value>
  ''' <returns>Boolean</returns>
  ''' <remarks>
  ''' Unique keys only allow one record to be assigned a key value.
  ''' </remarks>
  Public Property Unique As Boolean
    Get
      Return m_unique
    End Get
    Set(ByVal value As Boolean)
      m_unique = value
    End Set
  End Property

  ''' <summary>
  ''' The filter text is stored as given. Nothing here validates or applies it.
  ''' </summary>
  Private m_filter As String = ""
  ''' <summary>
  ''' Gets or sets the filter field for this key instance (WHERE). Only records that pass the filter will be indexes in this key.  
  ''' </summary>
  ''' <value>String</value>
  ''' <returns>String</returns>
  Public Property Filter As String
    Get
      Return m_filter
    End Get
    Set(ByVal value As String)
      m_filter = value
    End Set
  End Property

  Private m_hideSort As Boolean = False
  ''' <summary>
  ''' Gets or sets if this key's sort direction is displayed in the UI.  
  ''' </summary>
  ''' <value>Boolean</value>
  ''' <returns>Boolean</returns>
  Public Property HideSort As Boolean
    Get
      Return m_hideSort
    End Get
    Set(ByVal value As Boolean)
      m_hideSort = value
    End Set
  End Property

  ''' <summary>
  ''' The sort text is only stored. No direction logic runs here.
  ''' </summary>
  Private m_sorting As String = ""
  ''' <summary>
  ''' Gets or set this key's sort direction in list.
  ''' </summary>
  ''' <value>String</value>
  ''' <returns>String</returns>
  ''' <remarks>
  ''' The sorting for this key is based on normal sort direction (asc/desc). If multiple contigous columns
  ''' exist in the key, their sort direction will reverse for each successive column change.
  ''' </remarks>
  Public Property Sorting As String
    Get
      Return m_sorting
    End Get
    Set(ByVal value As String)
      m_sorting = value
    End Set
  End Property

  ''' <summary>
  ''' Copies the value of another TableKeyInfo into this one.   
  ''' </summary>
  ''' <param name="key_">TableKeyInfo object</param>
  ''' <remarks>
  ''' This does not copy the name of the key.
  ''' </remarks>
  Public Sub Copy(ByVal key_ As TableKeyInfo)

    ' Copy has to list every property. One added later stays at its default on the copy unless
    ' it is added here too.
    Columns = key_.Columns
    Included = key_.Included
    Unique = key_.Unique
    Filter = key_.Filter
    HideSort = key_.HideSort
    Sorting = key_.Sorting

  End Sub

End Class
