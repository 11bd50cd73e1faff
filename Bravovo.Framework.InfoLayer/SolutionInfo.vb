''' <summary>
''' The SolutionInfo object contains information about a framework or application solution release.
''' </summary>
<Serializable()>
Public Class SolutionInfo

  ''' <summary>
  ''' Name serves as the solution's key, but nothing here enforces uniqueness.
  ''' </summary>
  Private m_name As String = ""
  ''' <summary>
  ''' Solution name, primary key
  ''' </summary>
  ''' <value>String</value>
  ''' <returns>String</returns>
  Public Property Name As String
    Get
      Return m_name
    End Get
    Set(ByVal value As String)
      m_name = value
    End Set
  End Property

  ''' <summary>
  ''' Both lists exist from construction, so the getters return empty lists rather than Nothing
  ''' until a setter replaces them.
  ''' </summary>
  Private m_objects As New List(Of SolutionObjectInfo)
  Private m_records As New List(Of RecordInfo)

  ''' <summary>
  ''' The part is stored as given, and no comparison happens in this class.
  ''' </summary>
  Private m_licensePart As String = ""
  ''' <summary>
  ''' Gets or sets the license part for the solution.
  ''' </summary>
  ''' <value>String</value>
  ''' <returns>String</returns>
  ''' <remarks>
  ''' License parts are collected at runtime and compared against a master license key.
  ''' </remarks>
  Public Property LicensePart As String
    Get
      Return m_licensePart
    End Get
    Set(ByVal value As String)
      m_licensePart = value
    End Set
  End Property

  ''' <summary>
  ''' Collection of objects in the SolutionInfo.
  ''' </summary>
  ''' <value>List(Of SolutionObjectInfo)</value>
  ''' <returns>List(Of SolutionObjectInfo)</returns>
  Public Property Objects As List(Of SolutionObjectInfo)
    Get
      Return m_objects
    End Get
    Set(ByVal value As List(Of SolutionObjectInfo))
      ' The setter keeps the caller's list, not a copy, and the same holds for Records.
      m_objects = value
    End Set
  End Property
  ''' <summary>
  ''' Gets or sets record objects for the SolutionInfo.
  ''' </summary>
  ''' <value>List(Of RecordInfo)</value>
  ''' <returns>List(Of RecordInfo)</returns>
  Public Property Records As List(Of RecordInfo)
    Get
      Return m_records
    End Get
    Set(ByVal value As List(Of RecordInfo))
      m_records = value
    End Set
  End Property

  ''' <summary>
  ''' The version is text, so no numeric ordering applies.
  ''' </summary>
  Private m_version As String = ""
  ''' <summary>
  ''' Gets or sets release version of the solution.
  ''' </summary>
  ''' <value>String</value>
  ''' <returns>String</returns>
  Public Property Version As String
    Get
      Return m_version
    End Get
    Set(ByVal value As String)
      m_version = value
    End Set
  End Property

  ''' <summary>
  ''' The URL is stored as given and not validated.
  ''' </summary>
  Private m_url As String = ""
  ''' <summary>
  ''' Gets or sets the URL (web page address) for the solution.
  ''' </summary>
  ''' <value>String</value>
  ''' <returns>String</returns>
  Public Property URL As String
    Get
      Return m_url
    End Get
    Set(ByVal value As String)
      m_url = value
    End Set
  End Property

  Private m_description As String = ""
  ''' <summary>
  ''' Gets or sets the description for the solution.
  ''' </summary>
  ''' <value>String</value>
  ''' <returns>String</returns>
  Public Property Description As String
    Get
      Return m_description
    End Get
    Set(ByVal value As String)
      m_description = value
    End Set
  End Property

  ''' <summary>
  ''' The address is stored as given and not validated.
  ''' </summary>
  Private m_supportEmail As String = ""
  ''' <summary>
  ''' Gets or sets the support email address for the solution.
  ''' </summary>
  ''' <value>String</value>
  ''' <returns>String</returns>
  Public Property SupportEmail As String
    Get
      Return m_supportEmail
    End Get
    Set(ByVal value As String)
      m_supportEmail = value
    End Set
  End Property

  Private m_partner As String = ""
  ''' <summary>
  ''' Gets or sets the partner or company name (if different from the Bravovo Platform) for the solution.
  ''' </summary>
  ''' <value>String</value>
  ''' <returns>String</returns>
  Public Property Partner As String
    Get
      Return m_partner
    End Get
    Set(ByVal value As String)
      m_partner = value
    End Set
  End Property

  Private m_updateText As String = ""
  ''' <summary>
  ''' Gets or sets the update text for the solution.
  ''' </summary>
  ''' <value>String</value>
  ''' <returns>String</returns>
  ''' <remarks>
  ''' This is displayed to the user upon import.
  ''' </remarks>
  Public Property UpdateText As String
    Get
      Return m_updateText
    End Get
    Set(ByVal value As String)
      m_updateText = value
    End Set
  End Property

  ''' <summary>
  ''' Gets a list of SolutionObjectInfo objects in this SolutionInfo object based on object type.
  ''' </summary>
  ''' <returns>List(Of SolutionObjectInfo)</returns>
  ''' <param name="type_">Object type.</param>
  Public Function GetObjectsByType(ByVal type_ As String) As List(Of SolutionObjectInfo)

    ' A new list is returned even when nothing matches. The items are the shared instances.
    Dim objs As New List(Of SolutionObjectInfo)

    For Each obj In m_objects
      If obj.Type = type_ Then
        objs.Add(obj)
      End If
    Next
    Return objs

  End Function

  ''' <summary>
  ''' Gets a List of RecordInfo objects in this SolutionInfo object based on table name.
  ''' </summary>
  ''' <returns>List(Of RecordInfo)</returns>
  ''' <param name="table_">Table name.</param>
  Public Function GetRecordsByTable(ByVal table_ As String) As List(Of RecordInfo)

    Dim recs As New List(Of RecordInfo)

    ' Records come back in stored order.
    For Each rec In m_records
      ' A RecID is the table name, ": " and the key values, so "Order" does not match "OrderLine".
      If rec.RecID.StartsWith(table_ & ": ") Then
        recs.Add(rec)
      End If
    Next
    Return recs

  End Function

End Class

''' <summary>
''' The SolutionObjectInfo class contains information about an object within a solution release.
''' </summary>
''' <remarks>
''' This is primarily for use in an updater program that releases solutions and checks for the proper versions.
''' </remarks>
<Serializable()>
Public Class SolutionObjectInfo

  ''' <summary>
  ''' The members mirror ObjectInfo, without Solution.
  ''' </summary>
  Private m_name As String = ""
  ''' <summary>
  ''' Gets or sets name, unique to type, of the object within the solution.
  ''' </summary>
  ''' <value>String</value>
  ''' <returns>String</returns>
  Public Property Name As String
    Get
      Return m_name
    End Get
    Set(ByVal value As String)
      m_name = value
    End Set
  End Property

  Private m_type As String = ""
  ''' <summary>
  ''' Gets or sets object type within the solution
  ''' </summary>
  ''' <value>String</value>
  ''' <returns>String</returns>
  Public Property Type As String
    Get
      Return m_type
    End Get
    Set(ByVal value As String)
      m_type = value
    End Set
  End Property

  ''' <summary>
  ''' Version is text, so "1.10" and "1.1" are different values here.
  ''' </summary>
  Private m_version As String = ""
  ''' <summary>
  ''' Gets or sets version of this object relative to the solution.  
  ''' Examples: 
  ''' Col "ordercol" 1.1
  ''' Filter "exit" 2.0
  ''' Sort "speedo" 1.4
  ''' Index "order" 1.1
  ''' </summary>
  ''' <value>String</value>
  ''' <returns>String</returns>
  Public Property Version As String
    Get
      Return m_version
    End Get
    Set(ByVal value As String)
      m_version = value
    End Set
  End Property

  ''' <summary>
  ''' With no initializer, an unset Modified is Date.MinValue.
  ''' </summary>
  Private m_modified As Date
  ''' <summary>
  ''' Gets or sets Modified date and time of the object in this solution.  
  ''' </summary>
  ''' <value>Date</value>
  ''' <returns>Date</returns>
  Public Property Modified As Date
    Get
      Return m_modified
    End Get
    Set(ByVal value As Date)
      m_modified = value
    End Set
  End Property

  ''' <summary>
  ''' The default is 0.
  ''' </summary>
  Private m_id As Integer = 0
  ''' <summary>
  ''' Gets or sets the auto-number ID of the object, typically used in older solutions.
  ''' </summary>
  ''' <value>Integer</value>
  ''' <returns>Integer</returns>
  ''' <remarks>
  ''' This exists to manage updates inside past solutions. It may no longer be needed. 
  ''' </remarks>
  Public Property ID As Integer
    Get
      Return m_id
    End Get
    Set(ByVal value As Integer)
      m_id = value
    End Set
  End Property

  ''' <summary>
  ''' The list is kept as one delimited string. This class neither splits nor checks it.
  ''' </summary>
  Private m_versionList As String = ""
  ''' <summary>
  ''' Gets or set the delimited list of the object's versions, most recent to oldest.
  ''' Example: 1.1|1.0
  ''' Used to validate object version numbers.  
  ''' </summary>
  ''' <value>String</value>
  ''' <returns>String</returns>
  ''' <remarks>
  ''' At update generation, the object's current version number is stored. During the update cycle, the version number
  ''' will be checked against the list of previous versions to ensure upgrade compatability. If the version number is
  ''' not in the list, this indicates a previous version that may not be upgradable.
  ''' </remarks>
  Public Property VersionList As String
    Get
      Return m_versionList
    End Get
    Set(ByVal value As String)
      m_versionList = value
    End Set
  End Property

  ''' <summary>
  ''' The markers are stored as given and not parsed here.
  ''' </summary>
  Private m_metaData As String = ""
  ''' <summary>
  ''' Gets or sets token markers for an object. Exampls:
  ''' --- flag for tables with auto-numbering
  ''' --- flag for hidden objects
  ''' </summary>
  ''' <value>String</value>
  ''' <returns>String</returns>
  Public Property MetaData As String
    Get
      Return m_metaData
    End Get
    Set(ByVal value As String)
      m_metaData = value
    End Set
  End Property

  Private m_virtual As Boolean = False
  ''' <summary>
  ''' Gets or sets if the object is a virtual object. Examples of virtual objects: system files, views, etc.
  ''' </summary>
  ''' <value>Boolean</value>
  ''' <returns>Boolean</returns>
  Public Property [Virtual] As Boolean
    Get
      Return m_virtual
    End Get
    Set(ByVal value As Boolean)
      m_virtual = value
    End Set
  End Property

  Private m_protected As Boolean = False
  ''' <summary>
  ''' Gets or sets if an object is protected against modificaiton.
  ''' </summary>
  ''' <value>Boolean</value>
  ''' <returns>Boolean</returns>
  ''' <remarks>
  ''' Used for license protection.
  ''' </remarks>
  Public Property ProtectedObject As Boolean
    Get
      Return m_protected
    End Get
    Set(ByVal value As Boolean)
      m_protected = value
    End Set
  End Property

  Private m_startup As Boolean = False
  ''' <summary>
  ''' Gets or sets if the object is a startup object for the solution.
  ''' </summary>
  ''' <value>Boolean</value>
  ''' <returns>Boolean</returns>
  ''' <remarks>
  ''' Startup objects may be used to run initialization code when the solution is imported.
  ''' </remarks>
  Public Property Startup As Boolean
    Get
      Return m_startup
    End Get
    Set(ByVal value As Boolean)
      m_startup = value
    End Set
  End Property

End Class
