' Defines the XML-serializable license model. LicenseInfo carries client and program details plus
' a PartsInfo wrapper, whose array holds PartInfo entries that each serialize as a Part element.
' Each part carries an ID, limits, expiry, developer flags and an image, and limits, flags and
' dates are all kept as text for the reading code to parse. GetPart looks up a part by ID, and the
' Copy methods build a fresh part array by copying each part, optionally leaving out its Key.
' PartInfoComparer orders parts by ID for sorting routines that take an IComparer.
Option Explicit On
Option Compare Binary

Imports System
Imports System.Xml.Serialization

''' <summary>
''' AnonymousType keeps the type from appearing as a named schema type. IsNullable True lets a null
''' root be written as a nil element.
''' </summary>
<Serializable()> _
<System.Diagnostics.DebuggerStepThrough()> _
<System.ComponentModel.DesignerCategory("code")> _
<System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)> _
<System.Xml.Serialization.XmlRootAttribute([Namespace]:="", IsNullable:=True)> _
Public Class LicenseInfo
  ''' <summary>
  ''' All string fields start empty, so a fresh instance returns "" rather than Nothing from each
  ''' property.
  ''' </summary>
  Private m_code As String = ""
  Private m_licenseDate As String = ""
  Private m_program As String = ""
  Private m_programVersion As String = ""
  Private m_clientName As String = ""
  Private m_resellName As String = ""
  Private m_authCode As String = ""
  Private m_address1 As String = ""
  Private m_address2 As String = ""
  Private m_address3 As String = ""
  Private m_address4 As String = ""
  Private m_address5 As String = ""
  Private m_address6 As String = ""
  Private m_address7 As String = ""
  Private m_address8 As String = ""
  Private m_developer As String = ""
  Private m_password As String = ""
  Private m_userCount As String = ""
  Private m_mobileAllowed As String = ""
  Private m_preSales As String = ""
  Private m_joinDate As String = ""
  ''' <summary>
  ''' The wrapper is created eagerly, but its inner array stays Nothing until it is set or
  ''' deserialized. For Each over AvailableParts.AvailableParts therefore needs parts loaded first.
  ''' </summary>
  Private m_availableParts As New PartsInfo

  ''' <summary>
  ''' XmlElement with DataType string maps each property to a child element of the same name holding
  ''' plain text.
  ''' </summary>
  <XmlElement(DataType:="string")> _
  Public Property Code() As String
    Get
      Return Me.m_code
    End Get
    Set(ByVal Value As String)
      Me.m_code = Value
    End Set
  End Property

  <XmlElement(DataType:="string")> _
  Public Property LicenseDate() As String
    Get
      Return Me.m_licenseDate
    End Get
    Set(ByVal Value As String)
      Me.m_licenseDate = Value
    End Set
  End Property

  <XmlElement(DataType:="string")> _
  Public Property Program() As String
    Get
      Return Me.m_program
    End Get
    Set(ByVal items_ As String)
      Me.m_program = items_
    End Set
  End Property

  <XmlElement(DataType:="string")> _
  Public Property ProgramVersion() As String
    Get
      Return Me.m_programVersion
    End Get
    Set(ByVal Value As String)
      Me.m_programVersion = Value
    End Set
  End Property

  <XmlElement(DataType:="string")> _
  Public Property ClientName() As String
    Get
      Return Me.m_clientName
    End Get
    Set(ByVal Value As String)
      Me.m_clientName = Value
    End Set
  End Property

  <XmlElement(DataType:="string")> _
  Public Property ResellName() As String
    Get
      Return Me.m_resellName
    End Get
    Set(ByVal Value As String)
      Me.m_resellName = Value
    End Set
  End Property

  <XmlElement(DataType:="string")> _
  Public Property AuthCode() As String
    Get
      Return Me.m_authCode
    End Get
    Set(ByVal Value As String)
      Me.m_authCode = Value
    End Set
  End Property

  <XmlElement(DataType:="string")> _
  Public Property Address1() As String
    Get
      Return Me.m_address1
    End Get
    Set(ByVal Value As String)
      Me.m_address1 = Value
    End Set
  End Property

  <XmlElement(DataType:="string")> _
  Public Property Address2() As String
    Get
      Return Me.m_address2
    End Get
    Set(ByVal Value As String)
      Me.m_address2 = Value
    End Set
  End Property

  <XmlElement(DataType:="string")> _
  Public Property Address3() As String
    Get
      Return Me.m_address3
    End Get
    Set(ByVal Value As String)
      Me.m_address3 = Value
    End Set
  End Property

  <XmlElement(DataType:="string")> _
  Public Property Address4() As String
    Get
      Return Me.m_address4
    End Get
    Set(ByVal Value As String)
      Me.m_address4 = Value
    End Set
  End Property

  <XmlElement(DataType:="string")> _
  Public Property Address5() As String
    Get
      Return Me.m_address5
    End Get
    Set(ByVal Value As String)
      Me.m_address5 = Value
    End Set
  End Property

  <XmlElement(DataType:="string")> _
  Public Property Address6() As String
    Get
      Return Me.m_address6
    End Get
    Set(ByVal Value As String)
      Me.m_address6 = Value
    End Set
  End Property

  <XmlElement(DataType:="string")> _
  Public Property Address7() As String
    Get
      Return Me.m_address7
    End Get
    Set(ByVal Value As String)
      Me.m_address7 = Value
    End Set
  End Property

  <XmlElement(DataType:="string")> _
  Public Property Address8() As String
    Get
      Return Me.m_address8
    End Get
    Set(ByVal Value As String)
      Me.m_address8 = Value
    End Set
  End Property

  <XmlElement(DataType:="string")> _
  Public Property Developer() As String
    Get
      Return Me.m_developer
    End Get
    Set(ByVal Value As String)
      Me.m_developer = Value
    End Set
  End Property

  <XmlElement(DataType:="string")> _
  Public Property Password() As String
    Get
      Return Me.m_password
    End Get
    Set(ByVal Value As String)
      Me.m_password = Value
    End Set
  End Property

  <XmlElement(DataType:="string")> _
  Public Property UserCount() As String
    Get
      Return Me.m_userCount
    End Get
    Set(ByVal Value As String)
      Me.m_userCount = Value
    End Set
  End Property

  <XmlElement(DataType:="string")> _
  Public Property MobileAllowed() As String
    Get
      Return Me.m_mobileAllowed
    End Get
    Set(ByVal Value As String)
      Me.m_mobileAllowed = Value
    End Set
  End Property

  <XmlElement(DataType:="string")> _
  Public Property PreSales() As String
    Get
      Return Me.m_preSales
    End Get
    Set(ByVal Value As String)
      Me.m_preSales = Value
    End Set
  End Property

  <XmlElement(DataType:="string")> _
  Public Property JoinDate() As String
    Get
      Return Me.m_joinDate
    End Get
    Set(ByVal Value As String)
      Me.m_joinDate = Value
    End Set
  End Property

  ''' <summary>
  ''' Without an XmlElement attribute, this property serializes under its own name, and PartsInfo
  ''' supplies the Part children.
  ''' </summary>
  Public Property AvailableParts() As PartsInfo
    Get
      Return Me.m_availableParts
    End Get
    Set(ByVal items_ As PartsInfo)
      Me.m_availableParts = items_
    End Set
  End Property

  ''' <summary>
  ''' Returns the first part whose ID matches exactly, case-sensitive under Option Compare Binary.
  ''' Later parts with the same ID are never reached. With dev_ True, a matching part whose
  ''' Developer is not "true" in any case yields Nothing, which looks the same as a missing ID.
  ''' </summary>
  Public Function GetPart(ByVal id_ As String, Optional ByVal dev_ As Boolean = False) As PartInfo
    If Me.m_availableParts Is Nothing Then Return Nothing

    For Each part As PartInfo In Me.m_availableParts.AvailableParts
      If part.ID = id_ Then
        If dev_ And part.Developer.ToLower <> "true" Then
          Return Nothing
        End If
        Return part
      End If
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' Copies every string field, including Password and AuthCode, whatever confidential_ says; that
  ''' flag only reaches the parts, where it drops each Key. The source's part array must not be
  ''' Nothing, since it is iterated directly.
  ''' </summary>
  Public Sub Copy(ByVal license_ As LicenseInfo, Optional ByVal confidential_ As Boolean = False)
    'globaly licensing information (confidential)
    Me.m_address1 = license_.Address1
    Me.m_address2 = license_.Address2
    Me.m_address3 = license_.Address3
    Me.m_address4 = license_.Address4
    Me.m_address5 = license_.Address5
    Me.m_address6 = license_.Address6
    Me.m_address7 = license_.Address7
    Me.m_address8 = license_.Address8
    Me.m_authCode = license_.AuthCode
    Me.m_clientName = license_.ClientName
    Me.m_code = license_.Code
    Me.m_developer = license_.Developer
    Me.m_licenseDate = license_.LicenseDate
    Me.m_password = license_.Password
    Me.m_program = license_.Program
    Me.m_programVersion = license_.ProgramVersion
    Me.m_resellName = license_.ResellName
    Me.m_userCount = license_.UserCount
    Me.m_mobileAllowed = license_.MobileAllowed
    Me.m_preSales = license_.PreSales
    Me.m_joinDate = license_.JoinDate


    ' A new PartsInfo and new PartInfo objects are built, so later edits to this license's parts
    ' leave the source's parts unchanged. The byte arrays are assigned by reference, though, so
    ' images stay shared.
    Me.m_availableParts = New PartsInfo
    Dim parts_ As New List(Of PartInfo)
    For Each p_ As PartInfo In license_.AvailableParts.AvailableParts
      Dim part_ As New PartInfo
      part_.Copy(p_, confidential_)
      parts_.Add(part_)
    Next
    Me.m_availableParts.AvailableParts = parts_.ToArray
  End Sub

End Class

''' <summary>
''' PartsInfo only wraps the part array, so the array serializes as its own element under
''' LicenseInfo.
''' </summary>
<Serializable()> _
<System.Diagnostics.DebuggerStepThrough()> _
<System.ComponentModel.DesignerCategory("code")> _
Public Class PartsInfo
  Private m_availableParts() As PartInfo

  ''' <summary>
  ''' Because of XmlElement("Part") on an array, each item is written as a repeated Part element
  ''' directly inside the AvailableParts element, with no extra wrapper.
  ''' </summary>
  <XmlElement("Part")> _
  Public Property AvailableParts() As PartInfo()
    Get
      Return Me.m_availableParts
    End Get
    Set(ByVal items_ As PartInfo())
      Me.m_availableParts = items_
    End Set
  End Property

End Class

<Serializable()> _
<System.Diagnostics.DebuggerStepThrough()> _
<System.ComponentModel.DesignerCategory("code")> _
<System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)> _
Public Class PartInfo
  Private m_id As String = ""
  Private m_key As String = ""
  Private m_name As String = ""
  ''' <summary>
  ''' Amount and PageAmount cap how many table and page records the part allows, and LicenseHelper
  ''' parses them as integers.
  ''' </summary>
  Private m_amount As String = ""
  Private m_pageAmount As String = ""
  ''' <summary>
  ''' Expires defaults to "Never", which does not parse as a date, so LicenseHelper's expiry checks
  ''' treat a part without an expiry as never expiring. Both developer flags start as "False".
  ''' </summary>
  Private m_expires As String = "Never"
  Private m_developer As String = "False"
  Private m_addOnDeveloper As String = "False"
  ''' <summary>
  ''' Image stays Nothing until set, and ImageBase64 covers that case.
  ''' </summary>
  Private m_image As Byte() = Nothing

  <XmlElement(DataType:="string")> _
  Public Property ID() As String
    Get
      Return Me.m_id
    End Get
    Set(ByVal Value As String)
      Me.m_id = Value
    End Set
  End Property

  <XmlElement(DataType:="string")> _
  Public Property Key() As String
    Get
      Return Me.m_key
    End Get
    Set(ByVal Value As String)
      Me.m_key = Value
    End Set
  End Property

  <XmlElement(DataType:="string")> _
  Public Property Name() As String
    Get
      Return Me.m_name
    End Get
    Set(ByVal Value As String)
      Me.m_name = Value
    End Set
  End Property

  <XmlElement(DataType:="string")> _
  Public Property Amount() As String
    Get
      Return Me.m_amount
    End Get
    Set(ByVal Value As String)
      Me.m_amount = Value
    End Set
  End Property


  <XmlElement(DataType:="string")> _
  Public Property PageAmount() As String
    Get
      Return Me.m_pageAmount
    End Get
    Set(ByVal Value As String)
      Me.m_pageAmount = Value
    End Set
  End Property


  <XmlElement(DataType:="string")> _
  Public Property Expires() As String
    Get
      Return Me.m_expires
    End Get
    Set(ByVal Value As String)
      Me.m_expires = Value
    End Set
  End Property

  <XmlElement(DataType:="string")> _
  Public Property Developer() As String
    Get
      Return Me.m_developer
    End Get
    Set(ByVal Value As String)
      Me.m_developer = Value
    End Set
  End Property

  <XmlElement(DataType:="string")> _
  Public Property AddOnDeveloper() As String
    Get
      Return Me.m_addOnDeveloper
    End Get
    Set(ByVal Value As String)
      Me.m_addOnDeveloper = Value
    End Set
  End Property

  ''' <summary>
  ''' hexBinary writes the image bytes as hexadecimal text in the XML.
  ''' </summary>
  <XmlElement(DataType:="hexBinary")> _
  Public Property Image() As Byte()
    Get
      Return Me.m_image
    End Get
    Set(ByVal items_ As Byte())
      Me.m_image = items_
    End Set
  End Property

  ''' <summary>
  ''' A null image makes ToBase64String throw; the exception is caught, so "" is returned.
  ''' </summary>
  <XmlElement(DataType:="string")> _
  Public ReadOnly Property ImageBase64() As String
    Get
      Try
        Return Convert.ToBase64String(Me.m_image)
      Catch ex As Exception

      End Try
      Return ""
    End Get
  End Property

  ''' <summary>
  ''' Copies every field except Key, which is copied only when confidential_ is False. Otherwise
  ''' this instance keeps its current Key, which is empty on a new PartInfo.
  ''' </summary>
  Public Sub Copy(ByVal license_ As PartInfo, Optional ByVal confidential_ As Boolean = False)
    'globally part information with image (non confidential)
    Me.m_id = license_.ID
    Me.m_name = license_.Name
    Me.m_developer = license_.Developer
    Me.m_addOnDeveloper = license_.AddOnDeveloper
    Me.m_expires = license_.Expires
    Me.m_amount = license_.Amount
    Me.m_pageAmount = license_.PageAmount
    Me.m_image = license_.Image
    'globally part information (confidential)
    If confidential_ = False Then Me.m_key = license_.Key
  End Sub

End Class

Public Class PartInfoComparer
  Implements System.Collections.IComparer

  ''' <summary>
  ''' ID is accessed late-bound, so both arguments must expose an ID. The comparison is ordinal, so
  ''' "10" sorts before "9" and "a" sorts after "B".
  ''' </summary>
  Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
    If x.ID = y.ID Then
      Return 0
    End If

    If x.ID > y.ID Then
      Return 1
    End If

    Return -1
  End Function
End Class
