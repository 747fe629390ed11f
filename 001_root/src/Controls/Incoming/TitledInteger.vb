Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

''' <summary>
''' A whole-number box with its title above it. Value is kept within MinValue..MaxValue; typing
''' accepts digits only (and a leading minus when MinValue is below zero), and the box shows the
''' kept value again when it loses focus.
''' </summary>
Public Class TitledInteger
    Inherits UserControl

    Public Shared ReadOnly TitleProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(Title), GetType(String), GetType(TitledInteger),
                                    New PropertyMetadata("", AddressOf OnTitleChanged))
    ''' <summary>
    ''' Value binds two-way by default, so parsed input flows back to a bound source. CoerceToRange
    ''' runs on every set, and OnValueChanged sees only the coerced result.
    ''' </summary>
    Public Shared ReadOnly ValueProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(Value), GetType(Integer), GetType(TitledInteger),
                                    New FrameworkPropertyMetadata(0, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                                                                  AddressOf OnValueChanged, AddressOf CoerceToRange))
    ''' <summary>
    ''' Both bounds default to the full Integer range, so nothing is clamped until a bound is set.
    ''' Changing either bound re-coerces Value through OnRangeChanged.
    ''' </summary>
    Public Shared ReadOnly MinValueProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(MinValue), GetType(Integer), GetType(TitledInteger),
                                    New PropertyMetadata(Integer.MinValue, AddressOf OnRangeChanged))
    Public Shared ReadOnly MaxValueProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(MaxValue), GetType(Integer), GetType(TitledInteger),
                                    New PropertyMetadata(Integer.MaxValue, AddressOf OnRangeChanged))

    Private ReadOnly TitleBlock As TextBlock
    Private ReadOnly ValueBox As TextBox

    Public Sub New()
        TitleBlock = New TextBlock With {.Margin = New Thickness(0, 0, 0, 2)}
        ' Text starts as "0" to match Value's default of 0, because OnValueChanged does not run
        ' for a default value.
        ValueBox = New TextBox With {
            .Height = 25, .MinWidth = 60,
            .HorizontalContentAlignment = HorizontalAlignment.Right,
            .VerticalContentAlignment = VerticalAlignment.Center,
            .Text = "0"}
        AddHandler ValueBox.PreviewTextInput, AddressOf ValueBox_PreviewTextInput
        AddHandler ValueBox.TextChanged, AddressOf ValueBox_TextChanged
        AddHandler ValueBox.LostKeyboardFocus, AddressOf ValueBox_LostKeyboardFocus
        ' Pasted text does not pass through PreviewTextInput, so it needs its own filter here.
        DataObject.AddPastingHandler(ValueBox, AddressOf ValueBox_Pasting)
        Dim panel As New StackPanel With {.Orientation = Orientation.Vertical}
        panel.Children.Add(TitleBlock)
        panel.Children.Add(ValueBox)
        Margin = New Thickness(0, 0, 7.5, 0)
        Content = panel
    End Sub

    Public Property Title As String
        Get
            Return CStr(GetValue(TitleProperty))
        End Get
        Set(value As String)
            SetValue(TitleProperty, value)
        End Set
    End Property

    Public Property Value As Integer
        Get
            Return CInt(GetValue(ValueProperty))
        End Get
        Set(value As Integer)
            SetValue(ValueProperty, value)
        End Set
    End Property

    Public Property MinValue As Integer
        Get
            Return CInt(GetValue(MinValueProperty))
        End Get
        Set(value As Integer)
            SetValue(MinValueProperty, value)
        End Set
    End Property

    Public Property MaxValue As Integer
        Get
            Return CInt(GetValue(MaxValueProperty))
        End Get
        Set(value As Integer)
            SetValue(MaxValueProperty, value)
        End Set
    End Property

    Private Shared Sub OnTitleChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        DirectCast(d, TitledInteger).TitleBlock.Text = CStr(e.NewValue)
    End Sub

    ''' <summary>
    ''' Leaves the box alone while it already reads the new value, so typing is not disturbed.
    ''' </summary>
    Private Shared Sub OnValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim control = DirectCast(d, TitledInteger)
        Dim shown As Integer
        ' This rewrites the box only when its text fails to parse or parses to another number. For
        ' example, "07" parses to 7, so a new Value of 7 leaves "07" and the caret where they are.
        If Not Integer.TryParse(control.ValueBox.Text, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, shown) OrElse shown <> CInt(e.NewValue) Then
            control.ValueBox.Text = CInt(e.NewValue).ToString(CultureInfo.InvariantCulture)
        End If
    End Sub

    ''' <summary>
    ''' When MaxValue is below MinValue, MinValue wins.
    ''' </summary>
    Private Shared Function CoerceToRange(d As DependencyObject, baseValue As Object) As Object
        Dim control = DirectCast(d, TitledInteger)
        Dim number = CInt(baseValue)
        ' Max is applied before Min. With a range of 1..12, 15 becomes 12 and -3 becomes 1.
        If number > control.MaxValue Then number = control.MaxValue
        If number < control.MinValue Then number = control.MinValue
        Return number
    End Function

    Private Shared Sub OnRangeChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' CoerceValue runs CoerceToRange again on the current base value. If a narrowed range
        ' moves Value, OnValueChanged then rewrites the box.
        d.CoerceValue(ValueProperty)
    End Sub

    Private Sub ValueBox_PreviewTextInput(sender As Object, e As TextCompositionEventArgs)
        ' Setting Handled drops the typed characters, so only digits, and a minus when the range
        ' reaches below zero, reach the box.
        e.Handled = Not IsAcceptedText(e.Text)
    End Sub

    Private Sub ValueBox_Pasting(sender As Object, e As DataObjectPastingEventArgs)
        Dim text = TryCast(e.DataObject.GetData(GetType(String)), String)
        ' Data that is not text, or text with any other character, cancels the whole paste.
        If text Is Nothing OrElse Not IsAcceptedText(text) Then e.CancelCommand()
    End Sub

    Private Function IsAcceptedText(text As String) As Boolean
        ' A minus passes only while MinValue is below zero. Empty text passes, because All is true
        ' when there are no characters.
        Return text.All(Function(c) Char.IsDigit(c) OrElse (c = "-"c AndAlso MinValue < 0))
    End Function

    Private Sub ValueBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        Dim typed As Integer
        ' Text that does not parse, such as an empty box or a lone "-", leaves Value as it was.
        ' SetCurrentValue changes the value while keeping any binding on Value in place.
        If Integer.TryParse(ValueBox.Text, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, typed) Then
            SetCurrentValue(ValueProperty, typed)
        End If
    End Sub

    Private Sub ValueBox_LostKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs)
        ' This shows the kept Value again, so a box left empty or holding only "-" reads the last
        ' accepted number once focus leaves.
        ValueBox.Text = Value.ToString(CultureInfo.InvariantCulture)
    End Sub
End Class
