Imports System.Web.Http

Public Class WebApiApplication
    Inherits System.Web.HttpApplication


    ''' <summary>
    ''' Each application instance gets its own NLog logger, named after this class.
    ''' </summary>
    Public Property _logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()


    Protected Sub Application_Start()
        ' Runs once at start-up and hands route setup to WebApiConfig.Register.
        GlobalConfiguration.Configure(AddressOf WebApiConfig.Register)
    End Sub

    Public Sub LogException(ByVal exc As String)
        ' UserId and exc are placed in the global diagnostics context so log layouts can use them.
        ' They are cleared right after the write so they do not carry over into later entries.
        NLog.GlobalDiagnosticsContext.Set("UserId", "")
        NLog.GlobalDiagnosticsContext.Set("exc", exc)
        _logger.Error(exc, exc, Nothing)
        NLog.GlobalDiagnosticsContext.Clear()
    End Sub

End Class
