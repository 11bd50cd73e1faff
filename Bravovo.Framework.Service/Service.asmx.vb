' Exposes SOAP web methods for authorization, record reads and writes, and transaction control,
' each a thin pass-through. Every method creates a new WebService instance, assigns the caller's
' AuthInfo to its Auth property, then calls the matching member on it. This class keeps no state
' between calls; the only input passed along on every request is the caller's AuthInfo.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.Script.Services
Imports System.Web.Services.WebService
Imports Bravovo.Framework.InfoLayer
Imports Bravovo.Framework.LoggingLayer
Imports System.Web.UI
Imports Bravovo.Framework.URL

''' <summary>
''' The namespace URI qualifies the XML names in the SOAP messages and WSDL, so clients must use
''' this exact value.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://www.services.example/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
Public Class Service
    Inherits System.Web.Services.WebService

    <WebMethod()> _
    Public Function Authorize(ByVal auth_ As AuthInfo) As AuthInfo
        ' Auth is assigned before the call, and every other method here keeps that same order.
        Dim sitebase_ As New WebService()
        sitebase_.Auth = auth_
        Return sitebase_.Authorize()
    End Function

    <WebMethod()> _
    Public Sub Disconnect(ByVal auth_ As AuthInfo)
        Dim sitebase_ As New WebService()
        sitebase_.Auth = auth_
        ' False is passed as a fixed argument, so SOAP callers cannot choose this option.
        sitebase_.Disconnect(False)
    End Sub

    ''' <summary>
    ''' XmlInclude lists extra types that XmlSerializer must recognise when they appear where a more
    ''' general type is declared, here string arrays and RecordFieldInfo.
    ''' </summary>
    <System.Xml.Serialization.XmlInclude(GetType(String())), _
        System.Xml.Serialization.XmlInclude(GetType(RecordFieldInfo)), _
        WebMethod()> _
    Public Function RecordInit(ByVal auth_ As AuthInfo, ByVal name_ As String, ByVal view_ As String) As RecordSetInfo
        Dim sitebase_ As New WebService()
        sitebase_.Auth = auth_
        Return sitebase_.RecordInit(name_, view_)
    End Function

    ''' <summary>
    ''' DBNull and RecordFieldInfo are registered so instances of them can be serialized inside the
    ''' returned records.
    ''' </summary>
    <System.Xml.Serialization.XmlInclude(GetType(DBNull)), _
        System.Xml.Serialization.XmlInclude(GetType(RecordFieldInfo)), _
        WebMethod()> _
    Public Function RecordSet(ByVal auth_ As AuthInfo, ByVal table_ As String, ByVal view_ As String, ByVal reset_ As Boolean) As List(Of RecordInfo)
        Dim sitebase_ As New WebService()
        sitebase_.Auth = auth_
        ' Three new empty ArrayLists and False fill the delegate's remaining parameters, so
        ' callers cannot supply them and no call shares a list.
        Return sitebase_.RecordSet(table_, view_, reset_, New System.Collections.ArrayList, New System.Collections.ArrayList, New System.Collections.ArrayList, False)
    End Function

    <WebMethod()> _
    Public Sub BeginTransaction(ByVal auth_ As AuthInfo)
        Dim sitebase_ As New WebService()
        sitebase_.Auth = auth_
        sitebase_.BeginTransaction()
    End Sub

    <WebMethod()> _
    Public Sub Commit(ByVal auth_ As AuthInfo)
        Dim sitebase_ As New WebService()
        sitebase_.Auth = auth_
        sitebase_.CommitTransaction()
    End Sub

    <WebMethod()> _
    Public Sub Rollback(ByVal auth_ As AuthInfo)
        Dim sitebase_ As New WebService()
        sitebase_.Auth = auth_
        sitebase_.RollbackTransaction()
    End Sub

    <WebMethod()> _
    Public Sub RecordInsert(ByVal auth_ As AuthInfo, ByVal rec_ As RecordSetInfo, ByVal ignoreExisting_ As Boolean)
        Dim sitebase_ As New WebService()
        sitebase_.Auth = auth_
        sitebase_.RecordInsert(rec_, ignoreExisting_)
    End Sub

    <WebMethod(), System.Xml.Serialization.XmlInclude(GetType(RecordFieldInfo))> _
    Public Sub RecordModify(ByVal auth_ As AuthInfo, ByVal rec_ As RecordSetInfo)
        Dim sitebase_ As New WebService()
        sitebase_.Auth = auth_
        sitebase_.RecordModify(rec_)
    End Sub

    <WebMethod()> _
    Public Sub RecordDelete(ByVal auth_ As AuthInfo, ByVal rec_ As RecordSetInfo)
        Dim sitebase_ As New WebService()
        sitebase_.Auth = auth_
        sitebase_.RecordDelete(rec_)
    End Sub

End Class
