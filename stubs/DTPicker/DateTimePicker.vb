' Stand-in for the third-party DTPicker control, which no package registry serves. It holds only
' what InvioDelayedSms uses: SelectedDate, the day with the hour and minute that the user picks,
' bounded by MinimumDate and MaximumDate. Built from WPF's DatePicker and two ComboBoxes.
Imports System.Windows.Controls

Public Class DateTimePicker
    Inherits UserControl

    Private ReadOnly Giorno As New DatePicker
    Private ReadOnly Ora As New ComboBox
    Private ReadOnly Minuto As New ComboBox
    Private _MinimumDate As Date = Date.MinValue
    Private _MaximumDate As Date = Date.MaxValue

    Public Sub New()
        For i As Integer = 0 To 59
            If i < 24 Then Ora.Items.Add(i.ToString("00"))
            Minuto.Items.Add(i.ToString("00"))
        Next
        Dim Pannello As New StackPanel With {.Orientation = Orientation.Horizontal}
        Pannello.Children.Add(Giorno)
        Pannello.Children.Add(Ora)
        Pannello.Children.Add(Minuto)
        Content = Pannello
        SelectedDate = Date.Now
    End Sub

    Public Property SelectedDate As Date
        Get
            Dim Scelta As Date = If(Giorno.SelectedDate, Date.Today).Date.AddHours(Ora.SelectedIndex).AddMinutes(Minuto.SelectedIndex)
            If Scelta < _MinimumDate Then Scelta = _MinimumDate
            If Scelta > _MaximumDate Then Scelta = _MaximumDate
            Return Scelta
        End Get
        Set(value As Date)
            Giorno.SelectedDate = value.Date
            Ora.SelectedIndex = value.Hour
            Minuto.SelectedIndex = value.Minute
        End Set
    End Property

    Public Property MinimumDate As Date
        Get
            Return _MinimumDate
        End Get
        Set(value As Date)
            _MinimumDate = value
            Giorno.DisplayDateStart = value.Date
        End Set
    End Property

    Public Property MaximumDate As Date
        Get
            Return _MaximumDate
        End Get
        Set(value As Date)
            _MaximumDate = value
            Giorno.DisplayDateEnd = value.Date
        End Set
    End Property
End Class
