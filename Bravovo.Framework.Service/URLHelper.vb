Namespace Global.Bravovo.Framework.URL

    ''' <summary>
    ''' The platform URLs, read from the settings (URL_LICENSE, URL_SYSTEM, URL_PLATFORM, URL_UPDATER).
    ''' </summary>
    Public Class URLHelper
        Inherits InfoLayer.URLInterface

        ''' <summary>
        ''' Shadows hides the URLInterface member of the same name, so this value is seen only when
        ''' the property is called through URLHelper. Each getter reads the setting again on every
        ''' call.
        ''' </summary>
        Public Shared Shadows ReadOnly Property URL_LICENSE As String
            Get
                Return Global.Bravovo.Framework.Service.My.Settings.URL_LICENSE
            End Get
        End Property

        Public Shared Shadows ReadOnly Property URL_SYSTEM As String
            Get
                Return Global.Bravovo.Framework.Service.My.Settings.URL_SYSTEM
            End Get
        End Property

        ''' <summary>
        ''' Like the others, the value comes straight from the project settings with no checks or
        ''' defaults.
        ''' </summary>
        Public Shared Shadows ReadOnly Property URL_PLATFORM As String
            Get
                Return Global.Bravovo.Framework.Service.My.Settings.URL_PLATFORM
            End Get
        End Property

        Public Shared Shadows ReadOnly Property URL_UPDATER As String
            Get
                Return Global.Bravovo.Framework.Service.My.Settings.URL_UPDATER
            End Get
        End Property

    End Class

End Namespace
