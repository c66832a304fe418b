' Wraps the track bar tb and the label lb. Range settings pass straight through to tb, and lb
' shows the current value as a percentage, e.g. "40 %". Changes from tb are raised again as this
' control's ValueChanged event, with tb as the sender. BeginInit and EndInit forward to tb, and
' EndInit refreshes the label once the settings are in place.
Imports System.ComponentModel

Public Class DblTrackbar
    Implements ISupportInitialize


    Public Delegate Sub ValueChangedEventHandler(ByVal sender As Object, ByVal e As EventArgs)
    Public Event ValueChanged As ValueChangedEventHandler

    <DefaultValue(1)> _
    Public Property Minimum() As Integer
        Get
            Return tb.Minimum
        End Get
        Set(ByVal value As Integer)
            tb.Minimum = value
        End Set
    End Property

    <DefaultValue(100)> _
    Public Property Maximum() As Integer
        Get
            Return tb.Maximum
        End Get
        Set(ByVal value As Integer)
            tb.Maximum = value
        End Set
    End Property

    <DefaultValue(1)> _
    Public Property Value() As Integer
        Get
            Return tb.Value
        End Get
        Set(ByVal value As Integer)
            ' Clamping first avoids the exception the track bar raises for an out-of-range value.
            ' With a range of 1 to 100, setting 150 stores 100.
            If value < tb.Minimum Then value = tb.Minimum
            If value > tb.Maximum Then value = tb.Maximum
            tb.Value = value
            Call DblUpdateTrackbarText()
        End Set
    End Property

    <DefaultValue(5)> _
    Public Property TickFrequency() As Integer
        Get
            Return tb.TickFrequency
        End Get
        Set(ByVal value As Integer)
            tb.TickFrequency = value
        End Set
    End Property

    Private Sub DblUpdateTrackbarText()
        lb.Text = String.Format("{0} %", tb.Value)
    End Sub

    Private Sub tb_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tb.ValueChanged
        DblUpdateTrackbarText()
        RaiseEvent ValueChanged(sender, e)
    End Sub

    Public Sub BeginInit() Implements ComponentModel.ISupportInitialize.BeginInit
        tb.BeginInit()
    End Sub

    Public Sub EndInit() Implements ComponentModel.ISupportInitialize.EndInit
        tb.EndInit()
        DblUpdateTrackbarText()
    End Sub
End Class
