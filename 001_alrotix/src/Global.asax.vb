Imports System.Web.SessionState

''' <summary>
''' ASP.NET wires these handlers by name, so renaming one silently detaches it.
''' </summary>
Public Class Global_asax
    Inherits System.Web.HttpApplication

    Public Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the application is started
    End Sub

    Public Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the session is started
    End Sub

    Public Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires at the beginning of each request
    End Sub

    Public Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires upon attempting to authenticate the use
    End Sub

    Public Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when an error occurs
    End Sub

    ''' <summary>
    ''' Raised only when session state uses InProc mode.
    ''' </summary>
    Public Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the session ends
    End Sub

    Public Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the application ends
    End Sub

    ''' <summary>
    ''' Runs after session state is loaded, so Session is usable here, unlike in BeginRequest or
    ''' AuthenticateRequest.
    ''' </summary>
    Public Sub Application_AcquireRequestState(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

End Class
