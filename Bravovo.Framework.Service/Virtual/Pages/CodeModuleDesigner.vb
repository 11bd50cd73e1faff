Imports Bravovo.Framework.InfoLayer
Imports Bravovo.Framework.DataLayer

Namespace Virtual.Pages

''' <summary>
''' Built-in card page for a code module (VT$CodeModule), opened by the object designer's Design action.
''' Its save actions compile the cached module and store it as CODE.
''' </summary>
Public Class CodeModuleDesigner
Private m_auth As AuthInfo
''' <summary>
''' Created with the instance. The constructor gives it the same auth, and the save actions use its
''' license, cache and transaction.
''' </summary>
Private m_service As WebService = New WebService

Public Sub New(auth_ As AuthInfo)
  m_auth = auth_
  m_service.Auth = auth_
End Sub

''' <summary>
''' Unknown method names return Nothing. For PageRunAction, arg1_ must be the record and arg2_ the
''' action; arg3_ is not used.
''' </summary>
Public Function HandleRequest(method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing) As Object
  Select Case method_
    Case "PageFetch"
      Return PageFetch()
    Case "PageRunAction"
      Return PageRunAction(arg1_, arg2_)
  End Select
  Return Nothing
End Function

Private Function PageFetch() As PageInfo
  Dim xPage As New PageInfo
  xPage.Name = "VP$CodeModuleDesigner"
  xPage.Caption = "Code Module Designer - {Name}"
  xPage.SourceID = "VT$CodeModule"
  xPage.Type = "Card"
  xPage.Icon = "mdi-language-javascript"
  xPage.LicensePart = "00002"
  xPage.AllowExternal = True
  ' The names of both save actions are the strings PageRunAction compares against, so renaming one
  ' here stops it from saving.
  BuiltinHelper.AddCustomAction(xPage, "Save Code Module", "mdi-content-save", False, True, "").ServerAction = True
  Dim xActionSC As PageActionInfo = BuiltinHelper.AddCustomAction(xPage, "Save and Close", "mdi-content-save-outline", False, True, "")
  xActionSC.ServerAction = True
  xActionSC.ActionCode = "Application.RunNext(viewer.Close);"
  Dim xActionCode As PageActionInfo = BuiltinHelper.AddCustomAction(xPage, "Edit Code", "mdi-language-javascript", False, True, "")
  xActionCode.ActionCode = "Application.RunNext(function(){ var code = new CodeViewer({ type: 'CODE', id: rec.Name, caption: 'Code Viewer: '+rec.Name, icon: 'mdi-language-javascript' }); return code.Open(viewer); }); return '';"
  xActionCode.Reload = False
  ' History lists Object History rows of type CODE whose Name equals the current record's Name.
  BuiltinHelper.AddOpenPageAction(xPage, "History", "mdi-history", "Object History", "WHERE(Type=CONST(CODE), Name=FIELD(Name))", False, False)
  BuiltinHelper.AddTextField(xPage, "Name", "Name", False, 0, "", "", False)
  BuiltinHelper.AddTextField(xPage, "LicensePart", "License Part", True, 0, "", "", False)
  BuiltinHelper.AddBooleanField(xPage, "Startup", "Startup", True, 0, "")
  Return xPage
End Function

Private Function PageRunAction(ByRef arg1_ As Object, ByRef arg2_ As Object) As Object
  Dim xRecord As RecordInfo = arg1_
  Dim xAction As PageActionInfo = arg2_
  If xAction.Name = "Save Code Module" Or xAction.Name = "Save and Close" Then
    ' The module is fetched again by the record's Name through Tables.CodeModule, rather than
    ' built from xRecord's other fields.
    Dim xModule As CodeModuleInfo = New Tables.CodeModule(m_auth).GetRecord(xRecord.GetValue("Name"))
    ' The cached copy is removed first. The compiled text is then written as the CODE blob with
    ' the module's license part and startup flag, and the object is marked customized, both on the
    ' service's transaction.
    CacheHelper.RemoveCodeModuleFromCache(m_auth.Instance, xModule.Name, m_service.GetCodeModuleCache)
    Dim sValue As String = CompilationHelper.CompileCodeModuleInfo(xModule, m_service.GetLicense)
    DataHelper.UpdateObjectBLOB(m_service.GetTransaction, sValue, "CODE", xModule.Name, xModule.LicensePart, xModule.Startup)
    DataHelper.UpdateCustomized(m_service.GetTransaction, "CODE", xModule.Name)
  End If
  ' Every path returns an empty string, including action names that match neither save action.
  Return ""
End Function

End Class

End Namespace
