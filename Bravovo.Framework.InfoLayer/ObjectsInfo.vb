''' <summary>
''' The ObjectsInfo class contains a collection of objects that may represent a download or Solution.
''' </summary>
<Serializable()>
Public Class ObjectsInfo

  ''' <summary>
  ''' Each list is created with the instance, so getters return an empty list rather than Nothing
  ''' until a setter replaces it.
  ''' </summary>
  Private m_tables As New List(Of TableInfo)
  Private m_pages As New List(Of PageInfo)
  Private m_codemodules As New List(Of CodeModuleInfo)
  ''' <summary>
  ''' Only this list is searched by GetObjectsByType and GetObjectByName. Tables, pages and code
  ''' modules are not looked at.
  ''' </summary>
  Private m_objects As New List(Of ObjectInfo)

  ''' <summary>
  ''' Collection of TableInfo objects in the ObjectsInfo.
  ''' </summary>
  ''' <value>List(Of TableInfo)</value>
  ''' <returns>List(Of TableInfo)</returns>
  Public Property Tables As List(Of TableInfo)
    Get
      Return m_tables
    End Get
    Set(ByVal value As List(Of TableInfo))
      ' The setter keeps the caller's list itself, so later changes to that list show up here.
      ' The same holds for the other list setters.
      m_tables = value
    End Set
  End Property
  ''' <summary>
  ''' Collection of PageInfo objects in the ObjectsInfo.
  ''' </summary>
  ''' <value>List(Of PageInfo)</value>
  ''' <returns>List(Of PageInfo)</returns>
  Public Property Pages As List(Of PageInfo)
    Get
      Return m_pages
    End Get
    Set(ByVal value As List(Of PageInfo))
      m_pages = value
    End Set
  End Property
  ''' <summary>
  ''' Collection of CodeModuleInfo objects in the ObjectsInfo.
  ''' </summary>
  ''' <value>List(Of CodeModuleInfo)</value>
  ''' <returns>List(Of CodeModuleInfo)</returns>
  Public Property CodeModules As List(Of CodeModuleInfo)
    Get
      Return m_codemodules
    End Get
    Set(ByVal value As List(Of CodeModuleInfo))
      m_codemodules = value
    End Set
  End Property
  ''' <summary>
  ''' Collection of ObjectInfo objects in the ObjectsInfo.
  ''' </summary>
  ''' <value>List(Of ObjectInfo)</value>
  ''' <returns>List(Of ObjectInfo)</returns>
  Public Property Objects As List(Of ObjectInfo)
    Get
      Return m_objects
    End Get
    Set(ByVal value As List(Of ObjectInfo))
      m_objects = value
    End Set
  End Property

  ''' <summary>
  ''' The default is False.
  ''' </summary>
  Private m_importAll As Boolean = False
  Public Property ImportAll As Boolean
    Get
      Return m_importAll
    End Get
    Set(ByVal value As Boolean)
      m_importAll = value
    End Set
  End Property

  ''' <summary>
  ''' Gets a list of ObjectInfo objects in this ObjectsInfo object based on object type.
  ''' </summary>
  ''' <returns>List(Of ObjectInfo)</returns>
  ''' <param name="type_">Object type.</param>
  Public Function GetObjectsByType(ByVal type_ As String) As List(Of ObjectInfo)

    ' A new list is always returned, empty when no type matches. The items are the same
    ' instances held here.
    Dim objs As New List(Of ObjectInfo)

    For Each obj In m_objects
      If obj.Type = type_ Then
        objs.Add(obj)
      End If
    Next
    Return objs

  End Function
  ''' <summary>
  ''' Gets an ObjectInfo object in this ObjectsInfo object based on object name and type.
  ''' </summary>
  ''' <returns>ObjectInfo</returns>
  ''' <param name="name_">Object name.</param>
  ''' <param name="type_">Object type.</param>
  Public Function GetObjectByName(ByVal type_ As String, ByVal name_ As String) As ObjectInfo

    ' The type comes first, then the name.
    For Each obj In m_objects
      ' The first match wins, and a later object with the same type and name is never returned.
      ' Nothing is returned when none match.
      If obj.Type = type_ And obj.Name = name_ Then
        Return obj
      End If
    Next
    Return Nothing

  End Function

End Class

''' <summary>
''' The ObjectInfo class contains information about an object within a release.
''' </summary>
<Serializable()>
Public Class ObjectInfo

  ''' <summary>
  ''' Name is unique only within its Type, so a lookup needs both.
  ''' </summary>
  Private m_name As String = ""
  ''' <summary>
  ''' Name, unique to type, of the object.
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
  ''' Object type.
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
  ''' Version is text, so no numeric ordering applies, and "1.10" and "1.1" are different values.
  ''' </summary>
  Private m_version As String = ""
  ''' <summary>
  ''' Version of this object relative to the solution.  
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
  ''' Geets or sets the Modified date and time of the object in this release.  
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
  ''' The list is kept as one string. This class neither splits nor checks it.
  ''' </summary>
  Private m_versionList As String = ""
  ''' <summary>
  ''' Gets or sets the delimited list of the object's versions, most recent to oldest.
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
  ''' The markers are stored as given. This class does not parse them.
  ''' </summary>
  Private m_metaData As String = ""
  ''' <summary>
  ''' Defines token markers for an object. Examples:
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
  ''' Determines if the object is a virtual object. Examples of virtual objects: system files, views, etc.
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
  ''' Determines if the object is a startup object for the solution.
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

  ''' <summary>
  ''' Only ObjectInfo carries Solution. SolutionObjectInfo has no such member.
  ''' </summary>
  Private m_solution As String = ""
  ''' <summary>
  ''' Gets/Sets the parent solution name.
  ''' </summary>
  ''' <value>String</value>
  ''' <returns>String</returns>
  Public Property Solution As String
    Get
      Return m_solution
    End Get
    Set(ByVal value As String)
      m_solution = value
    End Set
  End Property

End Class
