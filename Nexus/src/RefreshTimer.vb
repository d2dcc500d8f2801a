' A System.Timers.Timer, with its interval in milliseconds, that also carries a Control for
' Elapsed handlers to refresh. The class itself never touches that control.
Namespace Nexus

    Public Class RefreshTimer
        Inherits System.Timers.Timer

        Private _ControlToRefresh As Control
        Public Property ControlToRefresh As Control
            Get
                Return _ControlToRefresh
            End Get
            Set(value As Control)
                _ControlToRefresh = value
            End Set
        End Property

        Public Sub New(interval As Double)
            MyBase.New(interval)
        End Sub

    End Class

End Namespace
