Option Strict Off
Option Explicit On
Imports IxriLin
Imports System.ServiceModel
Imports System.Runtime.CompilerServices

Namespace My
    Partial Class MyApplication

        ''' <summary>
        ''' Handles a second launch of the app in the instance already running, so the already
        ''' running instance calls WebService.evlatroCHATLogin instead of a new instance starting.
        ''' </summary>
        Private Sub MyApplication_StartupNextInstance(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupNextInstanceEventArgs) Handles Me.StartupNextInstance

            Try
                WebService.evlatroCHATLogin()

            Catch ex As Exception
                ' Appends the handler name to the exception source so the logged entry shows where
                ' the failure happened.
                Dim Source As String = ex.Source.ToString() + " | MyApplication_StartupNextInstance"
                WebService.LogError("Alerter", ex.ToString, ex.Message, Source)
            End Try


        End Sub


        Private Sub MyApplication_NetworkAvailabilityChanged(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.Devices.NetworkAvailableEventArgs) Handles Me.NetworkAvailabilityChanged

        End Sub

        Private Sub MyApplication_UnhandledException(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException


            ' Setting ExitApplication to False keeps the process running after any unhandled
            ' exception, so the error is only logged.
            e.ExitApplication = False


            ' Logs the inner exception's text when there is one, otherwise the outer exception's;
            ' message and stack trace always come from the outer exception.
            WebService.LogError("Alerter", If(e.Exception.InnerException, e.Exception).ToString(), e.Exception.Message, e.Exception.StackTrace.ToString())

        End Sub

    End Class

End Namespace
