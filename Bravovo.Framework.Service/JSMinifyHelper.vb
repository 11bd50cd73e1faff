Namespace JSMinify

    ''' <summary>
    ''' Minifies JavaScript with NUglify; on errors the source is returned unchanged.
    ''' </summary>
    Public Class JSMinifyHelper

        Public Function Minify(ByVal source_ As String) As String
            If String.IsNullOrEmpty(source_) Then Return source_
            Try
                Dim result As NUglify.UglifyResult = NUglify.Uglify.Js(source_)
                If result.HasErrors Then Return source_
                Return result.Code
            Catch ex As Exception
                Return source_
            End Try
        End Function

    End Class

End Namespace
