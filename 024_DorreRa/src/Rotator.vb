' Drives a rotation angle for bound UI. A dispatcher timer calls Rotate on each tick, which
' advances angle by Increment and wraps it below 360, and every property change is announced
' through PropertyChanged. StartRotating and StopRotating switch the timer on and off, and Dispose
' stops it for good.
Imports System.ComponentModel
Imports System.Windows.Threading

Public Class Rotator : Implements INotifyPropertyChanged, IDisposable

    ''' <summary>
    ''' WithEvents lets the Handles clause below wire Tick to whatever timer is assigned to this
    ''' field.
    ''' </summary>
    Private WithEvents dtRotate As DispatcherTimer
    Private mdAngle As Double
    Private mnIncrement As Integer
    ''' <summary>
    ''' Milliseconds between ticks, applied only when StartRotating runs. A change made while
    ''' rotating takes effect at the next start.
    ''' </summary>
    Private mnInterval As Integer = 100


    Private Sub dtRotate_Tick(sender As Object, e As EventArgs) Handles dtRotate.Tick
        Rotate()
    End Sub

    Public Property Interval As Integer
        Get
            Return mnInterval
        End Get
        Set(value As Integer)
            mnInterval = value
            NotifyPropertyChanged("Interval")
        End Set
    End Property

    Public Property Increment As Integer
        Get
            Return mnIncrement
        End Get
        Set(value As Integer)
            mnIncrement = value
            NotifyPropertyChanged("Increment")
        End Set
    End Property

    Public Property angle As Double
        Get
            Return mdAngle
        End Get
        Set(value As Double)
            mdAngle = value
            NotifyPropertyChanged("angle")
        End Set
    End Property

    Private Sub NotifyPropertyChanged(info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Public Sub Rotate()
        ' Wraps the angle: with angle 350 and Increment 15, 350 ≥ 345, so angle becomes 5 instead
        ' of 365. Each step goes through the property and raises PropertyChanged. Increment starts
        ' at 0, so the angle stays still until it is set.
        If angle >= (360 - Increment) Then
            angle = angle + Increment - 360
        Else
            angle += Increment
        End If
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New()
        ' ApplicationIdle priority runs ticks only when the dispatcher has no higher-priority
        ' work, so rotation can pause while the UI is busy.
        dtRotate = New DispatcherTimer(DispatcherPriority.ApplicationIdle)
        dtRotate.Interval = TimeSpan.FromMilliseconds(100)
        dtRotate.IsEnabled = False
    End Sub

    Public Sub StartRotating()
        dtRotate.Interval = TimeSpan.FromMilliseconds(mnInterval)
        dtRotate.IsEnabled = True
        dtRotate.Start()
    End Sub

    Public Sub StopRotating()
        dtRotate.IsEnabled = False
        dtRotate.Stop()
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If dtRotate IsNot Nothing Then
                    Try : dtRotate.Stop() : Catch : End Try
                    Try : dtRotate.IsEnabled = False : Catch : End Try
                    dtRotate = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
