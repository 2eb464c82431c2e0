' The update repositories, read from the appSettings of quaralia.exe.config.
Module variables
    ''' <summary>
    ''' Each field is read when the module is first used; a key missing from appSettings leaves its
    ''' field Nothing. Each environment gets two sites.
    ''' </summary>
    Public site1_beta As String = System.Configuration.ConfigurationManager.AppSettings("site1_beta")
    Public site2_beta As String = System.Configuration.ConfigurationManager.AppSettings("site2_beta")
    Public site1_pro As String = System.Configuration.ConfigurationManager.AppSettings("site1_pro")
    Public site2_pro As String = System.Configuration.ConfigurationManager.AppSettings("site2_pro")
    Public site1_common As String = System.Configuration.ConfigurationManager.AppSettings("site1_common")
End Module
