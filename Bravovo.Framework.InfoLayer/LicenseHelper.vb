' Enforces license limits against the parts of a LicenseInfo. LicensePart finds a part by ID, and
' every check is built on it. The checks throw exceptions built from GlobalLanguage templates when
' a page or table needs developer rights, when a part has expired, or when a record count exceeds
' the part's allowance. A missing license, part list or part lets the Check subs pass silently,
' while CheckExpiry reports False in that case.
Imports System
Imports Microsoft.VisualBasic
Imports System.Web

Public Class LicenseHelper

  ''' <summary>
  ''' The private constructor leaves only the shared members to use.
  ''' </summary>
  Private Sub New()
  End Sub

  Public Shared Sub CheckDeveloperInLicense(ByVal page_ As PageInfo, ByVal license_ As LicenseInfo)
    ' An empty LicensePart or an unknown part means no restriction. Only a found part whose
    ' Developer is not "true", in any letter case, throws.
    If page_.LicensePart <> "" Then
      Dim part_ As PartInfo = LicensePart(license_, page_.LicensePart)
      If part_ IsNot Nothing Then
        If part_.Developer.ToLower <> "true" Then Throw New Exception(String.Format(GlobalLanguage("ERR_RECORDNOPERMISSION"), GlobalLanguage("ERR_RECORDNOEDIT"), page_.Name, GlobalLanguage("S_PAGE")))
      End If
    End If
  End Sub

  Public Shared Sub CheckDeveloperInLicense(ByVal table_ As TableInfo, ByVal license_ As LicenseInfo)
    If table_.LicensePart <> "" Then
      Dim part_ As PartInfo = LicensePart(license_, table_.LicensePart)
      If part_ IsNot Nothing Then
        If part_.Developer.ToLower <> "true" Then Throw New Exception(String.Format(GlobalLanguage("ERR_RECORDNOPERMISSION"), GlobalLanguage("ERR_RECORDNOEDIT"), table_.Name, GlobalLanguage("S_TABLE")))
      End If
    End If
  End Sub

  Public Shared Sub CheckPartExpiry(ByVal id_ As String, ByVal license_ As LicenseInfo)
    Dim part_ As PartInfo = LicensePart(license_, id_)
    If part_ IsNot Nothing Then
      ' Starting at tomorrow means an unparsable Expires, such as the default "Never", leaves the
      ' part valid. An Expires equal to today already counts as expired.
      Dim expires_ As Date = Today.AddDays(1)
      Try
        expires_ = Date.Parse(part_.Expires)
      Catch ex As Exception

      End Try
      If expires_ <= Today = True Then Throw New Exception(String.Format(GlobalLanguage("ERR_LICENCEPARTEXPIRED"), part_.Name))
    End If
  End Sub
  Public Shared Function CheckExpiry(ByVal id_ As String, ByVal license_ As LicenseInfo) As Boolean
    Dim part_ As PartInfo = LicensePart(license_, id_)
    If part_ Is Nothing Then Return False
    Dim expires_ As Date = Today.AddDays(1)
    Try
      expires_ = Date.Parse(part_.Expires)
    Catch ex As Exception

    End Try
    If expires_ <= Today = True Then Return False
    Return True
  End Function
  Public Shared Sub CheckTableAmountInLicense(ByVal partid_ As String, ByVal objects_ As List(Of RecordInfo), ByVal license_ As LicenseInfo)
    If partid_ <> "" Then
      Dim part_ As PartInfo = LicensePart(license_, partid_)
      If part_ IsNot Nothing Then
        If objects_ IsNot Nothing Then
          ' Amount must parse as an integer, or Integer.Parse throws. With Amount "5", five
          ' records pass and six throw.
          If objects_.Count > Integer.Parse(part_.Amount) Then Throw New Exception(String.Format(GlobalLanguage("ERR_LICENSEEXCEEDED"), GlobalLanguage("S_TABLE"), part_.Name))
        End If
      End If
    End If
  End Sub

  Public Shared Sub CheckPageAmountInLicense(ByVal partid_ As String, ByVal objects_ As List(Of RecordInfo), ByVal license_ As LicenseInfo)
    If partid_ <> "" Then
      Dim part_ As PartInfo = LicensePart(license_, partid_)
      If part_ IsNot Nothing Then
        If objects_ IsNot Nothing Then
          If objects_.Count > Integer.Parse(part_.PageAmount) Then Throw New Exception(String.Format(GlobalLanguage("ERR_LICENSEEXCEEDED"), GlobalLanguage("S_PAGE"), part_.Name))
        End If
      End If
    End If
  End Sub

  Public Shared Function GetPartFromXML(ByVal source_ As String, ByVal license_ As LicenseInfo) As PartInfo
    ' source_ must hold at least five characters, or Substring throws; its first five characters
    ' are taken as the part ID.
    Dim id_ As String = source_.Substring(0, 5)
    Return LicensePart(license_, id_)
  End Function

  Public Shared Function LicensePart(ByVal license_ As LicenseInfo, ByVal id_ As String) As PartInfo
    If license_ Is Nothing OrElse license_.AvailableParts Is Nothing Then Return Nothing
    For Each part As PartInfo In license_.AvailableParts.AvailableParts
      If part.ID = id_ Then Return part
    Next
    Return Nothing
  End Function

End Class
