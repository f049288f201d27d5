Imports Microsoft.Win32

''' <summary>
''' Raises StateChanged when the Windows session is locked, unlocked or switched.
''' </summary>
Public Class WindowsSession

    Public Event StateChanged(ByVal sender As Object, ByVal e As SessionSwitchEventArgs)

    Public Sub New()
        AddHandler SystemEvents.SessionSwitch, AddressOf OnSessionSwitch
    End Sub

    Private Sub OnSessionSwitch(ByVal sender As Object, ByVal e As SessionSwitchEventArgs)
        RaiseEvent StateChanged(Me, e)
    End Sub

End Class
