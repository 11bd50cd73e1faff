' Presents the license of the current session as a one-row, read-only virtual table, VT$License.
' The constructor pulls a LicenseInfo from ASP.NET Application state, looked up first by the
' session ID and then by the license slot in Globals.S_OBJECTS, and holds it for the life of the
' object. TableFetch declares the columns, and RecordInit hands them to BuiltinHelper.RecordInit.
' RecordSet copies the held license's properties into a single record, in the same column order.
Imports Bravovo.Framework.InfoLayer
Imports System.Collections.Generic

Namespace Virtual.Tables

    Public Class License

        Private m_auth As AuthInfo
        ''' <summary>
        ''' The license is read once at construction. Replacing the Application entry later does not
        ''' change which object RecordSet reads from.
        ''' </summary>
        Private m_license As LicenseInfo

        Public Sub New(ByVal auth_ As AuthInfo)
            m_auth = auth_
            ' Application(m_auth.SessionID) must already hold an indexable object that contains
            ' the license entry. If there is no entry for that session ID, the second index is
            ' applied to Nothing and construction throws. CType also throws if the stored value is
            ' not a LicenseInfo.
            m_license = CType(System.Web.HttpContext.Current.Application(m_auth.SessionID)(Globals.S_OBJECTS.LICENSE), LicenseInfo)
        End Sub

        ''' <summary>
        ''' Unrecognised method names return Nothing. Only RecordSet receives arg1_, and the other
        ''' two arguments are never passed on.
        ''' </summary>
        Public Function HandleRequest(ByVal method_ As String, Optional ByRef arg1_ As Object = Nothing, _
                                Optional ByRef arg2_ As Object = Nothing, _
                                Optional ByRef arg3_ As Object = Nothing) As Object

            Select Case method_
                Case "TableFetch"
                    Return TableFetch()
                Case "RecordInit"
                    Return RecordInit()
                Case "RecordSet"
                    Return RecordSet(arg1_)
            End Select

            Return Nothing

        End Function

        '// runtime: TableFetch
        Private Function TableFetch() As TableInfo
            Dim l_table As New TableInfo
            l_table.Name = "VT$License"
            l_table.LicensePart = "00002"

            l_table.TableKeys.Add(New TableKeyInfo("ID"))

            BuiltinHelper.AddTextField(l_table, "Code", "Code")
            ' LicenseDate is the only date-typed column. Every other column is text, including
            ' UserCount, which is the one column whose caption, "User Count", differs from its
            ' name.
            BuiltinHelper.AddDateField(l_table, "LicenseDate", "LicenseDate")
            BuiltinHelper.AddTextField(l_table, "Program", "Program")
            BuiltinHelper.AddTextField(l_table, "ProgramVersion", "ProgramVersion")
            BuiltinHelper.AddTextField(l_table, "ClientName", "ClientName")
            BuiltinHelper.AddTextField(l_table, "ResellName", "ResellName")
            BuiltinHelper.AddTextField(l_table, "AuthCode", "AuthCode")

            BuiltinHelper.AddTextField(l_table, "Address1", "Address1")
            BuiltinHelper.AddTextField(l_table, "Address2", "Address2")
            BuiltinHelper.AddTextField(l_table, "Address3", "Address3")
            BuiltinHelper.AddTextField(l_table, "Address4", "Address4")
            BuiltinHelper.AddTextField(l_table, "Address5", "Address5")
            BuiltinHelper.AddTextField(l_table, "Address6", "Address6")
            BuiltinHelper.AddTextField(l_table, "Address7", "Address7")
            BuiltinHelper.AddTextField(l_table, "Address8", "Address8")

            BuiltinHelper.AddTextField(l_table, "Developer", "Developer")
            BuiltinHelper.AddTextField(l_table, "UserCount", "User Count")


            Return l_table
        End Function

        '// runtime: RecordInit
        Private Function RecordInit() As RecordSetInfo
            Return BuiltinHelper.RecordInit(TableFetch())
        End Function

        '// runtime: RecordSet
        Private Function RecordSet(ByRef arg1_ As Object) As List(Of RecordInfo)
            Dim table_name_ As String = CType(arg1_, String)

            Dim result_records As New List(Of RecordInfo)

            Dim l_table As TableInfo = TableFetch()

            Dim l_record As RecordInfo

            ' The record key comes from the license code, so a code ABC gives "VT$License: ABC".
            ' The returned list always contains exactly this one record, marked as existing rather
            ' than new.
            l_record = New RecordInfo("VT$License: " + m_license.Code)
            l_record.NewRecord = False

            BuiltinHelper.AddValue(l_record, l_table, "Code", m_license.Code)
            BuiltinHelper.AddValue(l_record, l_table, "LicenseDate", m_license.LicenseDate)
            BuiltinHelper.AddValue(l_record, l_table, "Program", m_license.Program)
            BuiltinHelper.AddValue(l_record, l_table, "ProgramVersion", m_license.ProgramVersion)
            BuiltinHelper.AddValue(l_record, l_table, "ClientName", m_license.ClientName)
            BuiltinHelper.AddValue(l_record, l_table, "ResellName", m_license.ResellName)
            BuiltinHelper.AddValue(l_record, l_table, "AuthCode", m_license.AuthCode)

            BuiltinHelper.AddValue(l_record, l_table, "Address1", m_license.Address1)
            BuiltinHelper.AddValue(l_record, l_table, "Address2", m_license.Address2)
            BuiltinHelper.AddValue(l_record, l_table, "Address3", m_license.Address3)
            BuiltinHelper.AddValue(l_record, l_table, "Address4", m_license.Address4)
            BuiltinHelper.AddValue(l_record, l_table, "Address5", m_license.Address5)
            BuiltinHelper.AddValue(l_record, l_table, "Address6", m_license.Address6)
            BuiltinHelper.AddValue(l_record, l_table, "Address7", m_license.Address7)
            BuiltinHelper.AddValue(l_record, l_table, "Address8", m_license.Address8)

            BuiltinHelper.AddValue(l_record, l_table, "Developer", m_license.Developer)
            BuiltinHelper.AddValue(l_record, l_table, "UserCount", m_license.UserCount)

            result_records.Add(l_record)

            Return result_records
        End Function

    End Class

End Namespace
