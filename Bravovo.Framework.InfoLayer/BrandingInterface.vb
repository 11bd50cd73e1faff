''' <summary>
''' The BrandingInterface class contains branding constants for the Bravovo Platform.
''' </summary>
''' <remarks>
''' While the Bravovo Platform is open source and can be used by only including the Framework assemblies,
''' distributing the platform through the official channels requires that the branding constants remain unchanged.
''' </remarks>
Public MustInherit Class BrandingInterface

  ''' <summary>
  ''' Gets the branded application name for the Bravovo Platform.
  ''' </summary>
  ''' <value>String</value>
  ''' <returns>String</returns>
  Public Shared ReadOnly Property APP_NAME As String
    Get
      ' These are Shared members of a MustInherit class. They are read through the class name,
      ' and a derived class cannot override them.
      Return ""
    End Get
  End Property
  ''' <summary>
  ''' Gets the branded company name for the Bravovo Platform.
  ''' </summary>
  ''' <value>String</value>
  ''' <returns>String</returns>
  Public Shared ReadOnly Property COMPANY_NAME As String
    Get
      ' Every read returns the same fixed value.
      Return ""
    End Get
  End Property
  ''' <summary>
  ''' Gets the branded copyright info for the Bravovo Platform.
  ''' </summary>
  ''' <value>String</value>
  ''' <returns>String</returns>
  Public Shared ReadOnly Property COPYRIGHT_INFO As String
    Get
      Return ""
    End Get
  End Property

End Class
