Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' A drop-down with its title above it. Callers fill and watch the ComboBox directly.
''' </summary>
Public Class TitledDropdownButtoned
    Inherits UserControl

    ''' <summary>
    ''' Title is a dependency property so it can be bound or styled. OnTitleChanged copies each new
    ''' value into TitleBlock, which is where the text is shown, so the block stays empty until
    ''' Title is set.
    ''' </summary>
    Public Shared ReadOnly TitleProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(Title), GetType(String), GetType(TitledDropdownButtoned),
                                    New PropertyMetadata("", AddressOf OnTitleChanged))

    Private ReadOnly TitleBlock As TextBlock

    Public Sub New()
        TitleBlock = New TextBlock With {.Margin = New Thickness(0, 0, 0, 2)}
        ' Created once here and exposed through a read-only property, so callers fill and handle
        ' this one instance and cannot replace it.
        ComboBox = New ComboBox With {.Height = 25}
        Dim panel As New StackPanel With {.Orientation = Orientation.Vertical}
        panel.Children.Add(TitleBlock)
        panel.Children.Add(ComboBox)
        ' The right margin spaces controls that are placed side by side.
        Margin = New Thickness(0, 0, 7.5, 0)
        Content = panel
    End Sub

    Public ReadOnly Property ComboBox As ComboBox

    Public Property Title As String
        Get
            Return CStr(GetValue(TitleProperty))
        End Get
        Set(value As String)
            SetValue(TitleProperty, value)
        End Set
    End Property

    Private Shared Sub OnTitleChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim control = DirectCast(d, TitledDropdownButtoned)
        control.TitleBlock.Text = CStr(e.NewValue)
    End Sub
End Class
