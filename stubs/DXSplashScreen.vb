' Stand-in for DevExpress.Xpf.Core.DXSplashScreen and tsWPF.SplashScreenJalberen (WPF does not run
' here): no window is shown, only whether the splash is active is kept. Show takes the window location as
' Integer, so that no signature names a WPF type.
Namespace DevExpress.Xpf.Core
    Public NotInheritable Class DXSplashScreen
        Public Shared ReadOnly Property IsActive As Boolean

        Public Shared Sub Show(Of T)(startupLocation As Integer)
            _IsActive = True
        End Sub

        Public Shared Sub SetState(state As String)
        End Sub

        Public Shared Sub Close()
            _IsActive = False
        End Sub
    End Class
End Namespace

Namespace tsWPF
    Public Class SplashScreenJalberen
    End Class
End Namespace
