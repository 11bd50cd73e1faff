Imports System.ComponentModel

''' <summary>
''' The UserLayoutInfo object contains meta data about a particular user layout profile for a system.
''' </summary>
<Serializable(),
 DebuggerStepThrough(),
 DesignerCategory("code")>
Public Class UserLayoutInfo

  ''' <summary>
  ''' There is no initializer, so PageLayouts is Nothing on a new instance until assigned. Callers
  ''' must check before iterating.
  ''' </summary>
  Private m_pageLayout As PageLayoutInfo()

  ''' <summary>
  ''' Gets or sets the collections of page layouts for the layout profile.  
  ''' </summary>
  ''' <value>Array of PageLayoutInfo objects</value>
  ''' <returns>Array of PageLayoutInfo objects</returns>
  ''' <remarks>
  ''' <seealso cref="PageLayoutInfo"/> object.
  ''' </remarks>
  Public Property PageLayouts As PageLayoutInfo()
    Get
      Return m_pageLayout
    End Get
    Set(ByVal value As PageLayoutInfo())
      m_pageLayout = value
    End Set
  End Property

End Class
