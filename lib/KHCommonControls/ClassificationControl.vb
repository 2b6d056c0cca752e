Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

''' <summary>
''' The small badge of a document's classification: the classification's first letter, with the
''' classification, sensitivity and retention code in its tooltip; nothing shows while all three are
''' empty. The values come from data rows, so an empty one may be DBNull.
''' </summary>
Public Class ClassificationControl
    Inherits UserControl

    Public Shared ReadOnly ClassificationProperty As DependencyProperty = DependencyProperty.Register("Classification", GetType(Object), GetType(ClassificationControl), New PropertyMetadata(Nothing, AddressOf ValuesChanged))
    Public Shared ReadOnly SensitivityProperty As DependencyProperty = DependencyProperty.Register("Sensitivity", GetType(Object), GetType(ClassificationControl), New PropertyMetadata(Nothing, AddressOf ValuesChanged))
    Public Shared ReadOnly RetentionCodeProperty As DependencyProperty = DependencyProperty.Register("RetentionCode", GetType(Object), GetType(ClassificationControl), New PropertyMetadata(Nothing, AddressOf ValuesChanged))

    Private ReadOnly tbLetter As New TextBlock With {.HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Center, .FontWeight = FontWeights.Bold}
    Private ReadOnly bBadge As New Border With {.BorderBrush = Brushes.Gray, .BorderThickness = New Thickness(1), .CornerRadius = New CornerRadius(3), .Visibility = Visibility.Hidden}

    Public Property Classification As Object
        Get
            Return GetValue(ClassificationProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(ClassificationProperty, value)
        End Set
    End Property

    Public Property Sensitivity As Object
        Get
            Return GetValue(SensitivityProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(SensitivityProperty, value)
        End Set
    End Property

    Public Property RetentionCode As Object
        Get
            Return GetValue(RetentionCodeProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(RetentionCodeProperty, value)
        End Set
    End Property

    Public Sub New()
        bBadge.Child = tbLetter
        Content = bBadge
    End Sub

    Private Shared Sub ValuesChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim oControl As ClassificationControl = CType(d, ClassificationControl)
        Dim sClass As String = Convert.ToString(oControl.Classification).Trim
        Dim sSensitivity As String = Convert.ToString(oControl.Sensitivity).Trim
        Dim sRetention As String = Convert.ToString(oControl.RetentionCode).Trim
        oControl.tbLetter.Text = If(sClass.Length > 0, sClass.Substring(0, 1).ToUpper, String.Empty)
        oControl.bBadge.Visibility = If(sClass & sSensitivity & sRetention = String.Empty, Visibility.Hidden, Visibility.Visible)
        oControl.bBadge.ToolTip = "Classification: " & sClass & vbCrLf & "Sensitivity: " & sSensitivity & vbCrLf & "Retention: " & sRetention
    End Sub

End Class
