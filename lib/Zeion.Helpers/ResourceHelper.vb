''' <summary>
''' Reads the settings of the calling program.
''' </summary>
Public Class ResourceHelper

    ''' <summary>
    ''' The value of key in the appSettings of the calling program's config file; Nothing when
    ''' the key is absent.
    ''' </summary>
    Public Shared Function GetAppSetting(key As String) As String
        Return System.Configuration.ConfigurationManager.AppSettings(key)
    End Function

End Class
