' Holds the working state of one table's record set: table and view names, a current record and a
' second xRecord, position, count and blank flags, plus lists of functions, calculated fields,
' lookup fields, keys and group filters. GetValue, GetXValue and SetValue read and write field
' values by case-insensitive name, searching a record's Fields. Filter extends the view text.
' Clear empties both records, the view and the position, but leaves the table and the lists
' intact.
Option Explicit On
Option Compare Binary
Imports System
Imports Microsoft.VisualBasic
Imports System.Collections.Generic

<Serializable()> _
Public Class RecordSetInfo

  Private m_table As String = ""
  Private m_view As String = ""
  ''' <summary>
  ''' Both records start as empty RecordInfo objects, so the value accessors work before any load.
  ''' </summary>
  Private m_record As New RecordInfo
  Private m_xRecord As New RecordInfo
  Private m_position As Integer = 0
  Private m_blank As Boolean = True
  Private m_count As Integer = 0
  Private m_functions As New ArrayList
  Private m_temp As Boolean = False
  Private m_calculatedFields As New List(Of String)
  Private m_lookupColumns As New ArrayList
  Private m_keys As New List(Of String)
  Private m_delayInsert As Boolean = False
  Private m_groupFilters As New List(Of RecordFieldInfo)

  Public Sub New()
  End Sub

  ''' <summary>
  ''' rec_ is indexed late-bound, so it must answer "Table" and an enumerable "LookupFields". Each
  ''' lookup entry is appended to the list.
  ''' </summary>
  Public Sub New(ByVal rec_ As Object)
    m_table = CType(rec_("Table"), String)
    For Each field As Object In rec_("LookupFields")
      m_lookupColumns.Add(field)
    Next
  End Sub

  Public Sub New(ByVal table_ As String)
    ' Square brackets are stripped, so "[Orders]" and "Orders" give the same table name.
    m_table = table_.Replace("[", "").Replace("]", "")
  End Sub

#Region "Functions"
  ''' <summary>
  ''' Returns the first field whose name matches, ignoring case. A missing name, or a failure while
  ''' scanning such as Fields being Nothing, returns Nothing, so callers cannot tell a missing field
  ''' from a null value.
  ''' </summary>
  Public Function GetValue(ByVal name_ As String) As Object
    Try
      For Each field_ As RecordFieldInfo In m_record.Fields
        If field_.Name.ToLower = name_.ToLower Then
          Return field_.Value
        End If
      Next
    Catch ex As Exception
      Return Nothing
    End Try
    Return Nothing
  End Function
  Public Function GetXValue(ByVal name_ As String) As Object
    Try
      For Each field_ As RecordFieldInfo In m_xRecord.Fields
        If field_.Name.ToLower = name_.ToLower Then
          Return field_.Value
        End If
      Next
    Catch ex As Exception
      Return Nothing
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' Unlike GetValue, this updates every field with a matching name. An unknown name or a failure
  ''' is ignored without notice.
  ''' </summary>
  Public Sub SetValue(ByVal name_ As String, ByVal value_ As Object)
    Try
      For Each field_ As RecordFieldInfo In m_record.Fields
        If field_.Name.ToLower = name_.ToLower Then
          field_.Value = value_
        End If
      Next
    Catch ex As Exception

    End Try
  End Sub

  Public Property Table() As String
    Get
      Return Me.m_table
    End Get
    Set(ByVal Value As String)
      Me.m_table = Value
    End Set
  End Property

  Public Property View() As String
    Get
      Return Me.m_view
    End Get
    Set(ByVal Value As String)
      Me.m_view = Value
    End Set
  End Property

  Public Property Position() As Integer
    Get
      Return Me.m_position
    End Get
    Set(ByVal Value As Integer)
      Me.m_position = Value
    End Set
  End Property

  Public Property Record() As RecordInfo
    Get
      Return Me.m_record
    End Get
    Set(ByVal items_ As RecordInfo)
      Me.m_record = items_
    End Set
  End Property

  Public Property xRecord() As RecordInfo
    Get
      Return Me.m_xRecord
    End Get
    Set(ByVal items_ As RecordInfo)
      Me.m_xRecord = items_
    End Set
  End Property

  Public Property Blank() As Boolean
    Get
      Return Me.m_blank
    End Get
    Set(ByVal Value As Boolean)
      Me.m_blank = Value
    End Set
  End Property

  Public Property Count() As Integer
    Get
      Return Me.m_count
    End Get
    Set(ByVal Value As Integer)
      Me.m_count = Value
    End Set
  End Property

  Public Property Temp() As Boolean
    Get
      Return Me.m_temp
    End Get
    Set(ByVal Value As Boolean)
      Me.m_temp = Value
    End Set
  End Property
  ''' <summary>
  ''' Table, Count, Blank, Temp and the list properties are kept; only the two records, the view and
  ''' the position reset.
  ''' </summary>
  Public Sub Clear()
    Me.m_record = New RecordInfo
    Me.m_xRecord = New RecordInfo
    Me.m_view = ""
    Me.m_position = 0
  End Sub

  Public Sub Filter(ByVal col_ As String, ByVal value_ As String)
    ' The view is replaced by the result of InfoHelper.AddFilter, so repeated calls build on the
    ' previous view.
    Me.m_view = InfoHelper.AddFilter(Me.m_view, col_, value_)
  End Sub

  ReadOnly Property FriendlyTableName() As String
    Get
      ' The friendly name is computed on each read from the current table name.
      Return InfoHelper.FriendifyName(Me.m_table)
    End Get
  End Property

#End Region

  Public Property Functions() As ArrayList
    Get
      Return Me.m_functions
    End Get
    Set(ByVal items_ As ArrayList)
      Me.m_functions = items_
    End Set
  End Property

  Public Property CalculatedFields() As List(Of String)
    Get
      Return Me.m_calculatedFields
    End Get
    Set(ByVal items_ As List(Of String))
      Me.m_calculatedFields = items_
    End Set
  End Property

  Public Property LookupFields() As ArrayList
    Get
      Return Me.m_lookupColumns
    End Get
    Set(ByVal items_ As ArrayList)
      Me.m_lookupColumns = items_
    End Set
  End Property

  Public Property Keys() As List(Of String)
    Get
      Return Me.m_keys
    End Get
    Set(ByVal items_ As List(Of String))
      Me.m_keys = items_
    End Set
  End Property

  Public Property DelayInsert() As Boolean
    Get
      Return Me.m_delayInsert
    End Get
    Set(ByVal Value As Boolean)
      Me.m_delayInsert = Value
    End Set
  End Property


  Public Property GroupFilters() As List(Of RecordFieldInfo)
    Get
      Return Me.m_groupFilters
    End Get
    Set(ByVal items_ As List(Of RecordFieldInfo))
      Me.m_groupFilters = items_
    End Set
  End Property

End Class
