''' <summary>
''' The URLInterface class contains URL constants for the Bravovo Platform.
''' </summary>
''' <remarks>
''' While the Bravovo Platform is open source and can be used by only including the Framework assemblies,
''' using the platform through the official channels requires that the URL constants remain unchanged.
''' </remarks>
Public MustInherit Class URLInterface

  ''' <summary>
  ''' Gets the Saas license provisioning URL for the Bravovo Platform.
  ''' </summary>
  ''' <value>String</value>
  ''' <returns>String</returns>
  Public Shared ReadOnly Property URL_LICENSE As String
    Get
      ' These are Shared members of a MustInherit class. They are read through the class name,
      ' and a derived class cannot override them.
      Return ""
    End Get
  End Property

  ''' <summary>
  ''' Gets the Saas System API for remote systems of the Bravovo Platform.
  ''' </summary>
  ''' <value>String</value>
  ''' <returns>String</returns>
  Public Shared ReadOnly Property URL_SYSTEM As String
    Get
      ' Every read returns the same fixed value. Nothing here checks or builds the address.
      Return ""
    End Get
  End Property
  ''' <summary>
  ''' Gets the Saas URL for the Bravovo Platform.
  ''' </summary>
  ''' <value>String</value>
  ''' <returns>String</returns>
  Public Shared ReadOnly Property URL_PLATFORM As String
    Get
      Return ""
    End Get
  End Property

  ''' <summary>
  ''' Gets the Saas Update URL for the Bravovo Platform.
  ''' </summary>
  ''' <value>String</value>
  ''' <returns>String</returns>
  Public Shared ReadOnly Property URL_UPDATER As String
    Get
      Return ""
    End Get
  End Property



End Class
