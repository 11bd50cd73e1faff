''' <summary>
''' The FailedLoginInfo class contains login failure information.
''' </summary>
Public Class FailedLoginInfo

  ''' <summary>
  ''' FailedLoginInfo constructor.
  ''' </summary>
  ''' <param name="userName_">User name.</param>
  Public Sub New(ByVal userName_ As String)
    m_userName = userName_
  End Sub

  Private m_userName As String = ""
  ''' <summary>
  ''' Gets the user name for this FailedLoginInfo object.
  ''' </summary>
  ''' <value>String</value>
  ''' <returns>String</returns>
  Public ReadOnly Property Username As String
    Get
      Return m_userName
    End Get
  End Property

  Private m_count As Integer = 0
  ''' <summary>
  ''' Gets the failed login attempt count for this FailedLoginInfo object.
  ''' </summary>
  ''' <value>Integer</value>
  ''' <returns>Integer</returns>
  Public ReadOnly Property Count As Integer
    Get
      Return m_count
    End Get
  End Property
  ''' <summary>
  ''' Increases the failed login attempt count for this FailedLoginInfo object.
  ''' </summary>
  ''' <remarks>
  ''' When 5 login failures are reached, the account is locked for 20 minutes.
  '''  </remarks>
  Public Sub Increase()
    m_count += 1
    ' The lock is set only when the count reaches exactly 5. Further failures do not extend it.
    If m_count = 5 Then
      m_lockedUntil = Now.AddMinutes(20)
    End If
  End Sub

  Private m_lockedUntil As Date = Nothing
  ''' <summary>
  ''' Gets the account locked time for this FailedLoginInfo object.
  ''' </summary>
  ''' <value>Date</value>
  ''' <returns>Date</returns>
  Public ReadOnly Property LockedUntil As Date
    Get
      Return m_lockedUntil
    End Get
  End Property

  ''' <summary>
  ''' Gets account locked status.
  ''' </summary>
  ''' <value>Boolean</value>
  ''' <returns>Boolean</returns>
  Public ReadOnly Property Locked As Boolean
    Get
      ' Nothing for a Date is DateTime.MinValue, which here means never locked.
      If m_lockedUntil = Nothing Then
        Return False
      End If
      ' Reading Locked after the lock has passed clears it and resets the count, so the next
      ' five failures lock the account again.
      If m_lockedUntil < Now Then
        m_lockedUntil = Nothing
        m_count = 0
        Return False
      End If
      Return True
    End Get
  End Property

End Class
