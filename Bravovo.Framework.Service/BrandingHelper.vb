Namespace Global.Bravovo.Framework.Branding

    ''' <summary>
    ''' The branding constants of InfoLayer.BrandingInterface (APP_NAME, COMPANY_NAME, COPYRIGHT_INFO).
    ''' </summary>
    Public Class BrandingHelper
        Inherits InfoLayer.BrandingInterface
    End Class

End Namespace
