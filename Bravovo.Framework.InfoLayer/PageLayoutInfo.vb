Imports System.ComponentModel
Imports System.Xml.Serialization

''' <summary>
''' The PageLayoutInfo object contains meta data about a particular page layout.
''' </summary>
''' <remarks> 
''' PageLayoutInfo objects are contained in the <see cref="UserLayoutInfo"/> object.
''' </remarks>
<Serializable(),
 DebuggerStepThrough(),
 DesignerCategory("code"),
 XmlType(AnonymousType:=True),
 XmlRoot(Namespace:="", IsNullable:=True)>
Public Class PageLayoutInfo

  ''' <summary>
  ''' XmlSerializer needs a public parameterless constructor.
  ''' </summary>
  Sub New()
  End Sub

  Private m_pagename As String = ""
  Private m_layout As String = ""
  ''' <summary>
  ''' This field has no public property, so XmlSerializer does not write it and Copy leaves it
  ''' untouched.
  ''' </summary>
  Private m_availableParts As New PartsInfo()

  ''' <summary>
  ''' Gets or sets the name of the page being laid out.  
  ''' </summary>
  ''' <value>String</value>
  ''' <returns>String</returns>
  <XmlElement(DataType:="string")> Public Property PageName As String
    Get
      Return m_pagename
    End Get
    Set(ByVal value As String)
      m_pagename = value
    End Set
  End Property

  ''' <summary>
  ''' Gets or sets the layout code for this page.  
  ''' </summary>
  ''' <value>String</value>
  ''' <returns>String</returns>
  <XmlElement(DataType:="string")> Public Property Layout As String
    Get
      Return m_layout
    End Get
    Set(ByVal value As String)
      m_layout = value
    End Set
  End Property

  ''' <summary>
  ''' Copies the value of another PageLayoutInfo into this one.  
  ''' </summary>
  ''' <param name="layout_">PageLayoutInfo object</param>
  Public Sub Copy(ByVal layout_ As PageLayoutInfo)

    ' Only PageName and Layout are copied. A new property must be added here to be copied too.
    PageName = layout_.PageName
    Layout = layout_.Layout

  End Sub

End Class
