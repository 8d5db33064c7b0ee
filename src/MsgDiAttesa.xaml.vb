Imports System.Windows.Threading

Partial Public Class MsgDiAttesa

    Dim WithEvents Timer1 As DispatcherTimer
    Public myMessage As String
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Runs when EventClass.ChiudiWinDiAttesaUpLoad is raised. It starts a new 500 ms timer, so the
    ''' window closes half a second later.
    ''' </summary>
    Public Sub GestioneChiudiWinDiAttesa()
        Timer1 = New DispatcherTimer()

        Timer1.Interval = TimeSpan.FromMilliseconds(500)
        AddHandler Timer1.Tick, AddressOf Timer1_Tick

        Timer1.IsEnabled = True
        Timer1.Start()

    End Sub

    Private Sub Timer1_Tick()
        Timer1.Stop()
        Timer1.IsEnabled = False
        Me.Close()
    End Sub

    Private Sub Window_Loaded(ByVal sender As Object, _
             ByVal e As System.Windows.RoutedEventArgs) _
            Handles Me.Loaded
        ' myMessage is read here, so it is set before the window is shown. Window_Closed removes
        ' this handler, so the shared event stops calling the closed window.
        AddHandler EventClass.ChiudiWinDiAttesaUpLoad, AddressOf GestioneChiudiWinDiAttesa
        Label1.Content = myMessage
    End Sub

    Private Sub Window_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        RemoveHandler EventClass.ChiudiWinDiAttesaUpLoad, AddressOf GestioneChiudiWinDiAttesa
    End Sub
End Class
