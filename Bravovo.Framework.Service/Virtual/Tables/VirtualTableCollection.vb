Imports Bravovo.Framework.InfoLayer
Imports System.Reflection

Namespace Virtual.Tables


    ''' <summary>
    ''' Resolves a name to a type in the same assembly and namespace as this module by replacing "$"
    ''' with "_", then creates an instance and invokes a method on it through reflection. Names
    ''' starting with "VT$Page:" all map to the single type VT_Page. Table fetches and table method
    ''' calls construct the type with InfoHelper.VirtualTableAuth and go through its HandleRequest,
    ''' passing an operation string and three arguments. Page calls use the parameterless
    ''' constructor and invoke the named method directly, with the handler first. ByRef arguments
    ''' are copied back from the argument array after the call, so changes made by the invoked
    ''' method reach the caller.
    ''' </summary>
    <HideModuleNameAttribute()> _
    Public Module VirtualTableCollection

        ''' <summary>
        ''' Returns whatever HandleRequest yields for the "TableFetch" operation with three Nothing
        ''' arguments, converted to TableInfo.
        ''' </summary>
        Public Function FetchVirtualTable(ByVal name_ As String) As TableInfo
            Dim type_ As System.Type

            ' A page-specific name such as "VT$Page:Home" collapses to "VT$Page", so one type
            ' serves every page.
            If name_.StartsWith("VT$Page:") Then name_ = "VT$Page"


            ' Every type in the assembly is scanned on each call, and the first type matching both
            ' namespace and converted name is used.
            For Each type_ In GetType(VirtualTableCollection).Assembly.GetTypes
                If type_.Namespace = GetType(VirtualTableCollection).Namespace Then
                    ' For example, "VT$Orders" becomes "VT_Orders" and matches a type with that
                    ' name.
                    If type_.Name = name_.Replace("$", "_") Then

                        '// Create an instance of the class and return its table definition
                        Return type_.GetMethod("HandleRequest").Invoke(Activator.CreateInstance(type_, InfoHelper.VirtualTableAuth), New Object() {"TableFetch", Nothing, Nothing, Nothing})
                    End If
                End If
            Next

            ' Reached only when no type in this namespace has the converted name.
            Throw New Exception("Error in Virtual Table call to " & name_)

        End Function


        ''' <summary>
        ''' The operation name goes to HandleRequest as its first argument rather than choosing
        ''' which method is called.
        ''' </summary>
        Public Function CallVirtualTableMethod(ByVal name_ As String, ByVal method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing) As Object
            Dim ret As Object
            Dim type_ As System.Type
            Dim obj As Object
            Dim mi As System.Reflection.MethodInfo

            If name_.StartsWith("VT$Page:") Then name_ = "VT$Page"


            For Each type_ In GetType(VirtualTableCollection).Assembly.GetTypes
                If type_.Namespace = GetType(VirtualTableCollection).Namespace Then
                    If type_.Name = name_.Replace("$", "_") Then

                        '// Create an instance of the class
                        obj = Activator.CreateInstance(type_, InfoHelper.VirtualTableAuth)

                        '// Get the method that is to be called
                        mi = type_.GetMethod("HandleRequest")

                        '// Invoke the requested method
                        Dim args_ As Object() = New Object() {method_, arg1_, arg2_, arg3_}
                        ' Reflection writes ByRef parameter changes into args_, not into the
                        ' caller's variables, which is why they are copied back afterwards.
                        ret = mi.Invoke(obj, args_)

                        '// Assign return values to variables
                        arg1_ = args_.GetValue(1)
                        arg2_ = args_.GetValue(2)
                        arg3_ = args_.GetValue(3)

                        '// Dispose of the object
                        obj = Nothing

                        Return ret
                    End If
                End If
            Next

            Throw New Exception("Error in Virtual Table Method call to " & name_)

        End Function


        ''' <summary>
        ''' Here method_ names the method to invoke, and handler_ is passed to it as the first
        ''' argument.
        ''' </summary>
        Public Function CallVirtualPageMethod(ByVal handler_ As Object, ByVal pagename_ As String, ByVal method_ As String, Optional ByRef arg1_ As Object = Nothing, Optional ByRef arg2_ As Object = Nothing, Optional ByRef arg3_ As Object = Nothing) As Boolean
            Dim ret As Boolean
            Dim type_ As System.Type
            Dim obj As Object
            Dim mi As System.Reflection.MethodInfo

            If pagename_.StartsWith("VT$Page:") Then pagename_ = "VT$Page"


            For Each type_ In GetType(VirtualTableCollection).Assembly.GetTypes
                If type_.Namespace = GetType(VirtualTableCollection).Namespace Then
                    If type_.Name = pagename_.Replace("$", "_") Then

                        '// Create an instance of the class
                        obj = Activator.CreateInstance(type_)

                        '// Get the method that is to be called
                        mi = type_.GetMethod(method_)

                        '// Invoke the requested method
                        Dim args_ As Object() = New Object() {handler_, arg1_, arg2_, arg3_}
                        ' The result is converted with CBool, so the invoked method must return
                        ' something that CBool accepts.
                        ret = CBool(mi.Invoke(obj, args_))

                        '// Assign return values to variables
                        arg1_ = args_.GetValue(1)
                        arg2_ = args_.GetValue(2)
                        arg3_ = args_.GetValue(3)

                        '// Dispose of the object
                        obj = Nothing

                        Return ret
                    End If
                End If
            Next

            ' Reached only when no page type matches the converted name.
            Throw New Exception("Error in Virtual Page Method call to " & pagename_)

        End Function


    End Module

End Namespace
