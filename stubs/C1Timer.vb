' Stand-in for ComponentOne's C1.Util.Timer, which is not served: a DispatcherTimer, so that
' Tick runs on the window's thread.
Namespace Global.C1.Util
    Public Class Timer
        Inherits System.Windows.Threading.DispatcherTimer
    End Class
End Namespace
