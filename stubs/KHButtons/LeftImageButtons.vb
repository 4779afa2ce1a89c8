' Stand-in for the maker's KHButtons assembly (not available here): buttons that show an image
' left of their text. Only the members that LorroRix's XAML sets are written.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace KHButtons

    ''' <summary>
    ''' A Button whose content is ImageSource shown left of Text. Click bubbles as a Button's does.
    ''' </summary>
    Public Class BorderlessLeftImageButton
        Inherits Button

        Public Shared ReadOnly ImageSourceProperty As DependencyProperty =
            DependencyProperty.Register("ImageSource", GetType(ImageSource), GetType(BorderlessLeftImageButton),
                                        New PropertyMetadata(Nothing, AddressOf OnImageSourceChanged))
        Public Shared ReadOnly TextProperty As DependencyProperty =
            DependencyProperty.Register("Text", GetType(String), GetType(BorderlessLeftImageButton),
                                        New PropertyMetadata("", AddressOf OnTextChanged))

        Private ReadOnly moImage As New Image With {.Stretch = Stretch.None, .VerticalAlignment = VerticalAlignment.Center}
        Private ReadOnly moText As New TextBlock With {.VerticalAlignment = VerticalAlignment.Center}

        Public Sub New()
            Dim oPanel As New StackPanel With {.Orientation = Orientation.Horizontal}
            oPanel.Children.Add(moImage)
            oPanel.Children.Add(moText)
            Content = oPanel
            Background = Brushes.Transparent
            BorderThickness = New Thickness(0)
        End Sub

        Public Property ImageSource As ImageSource
            Get
                Return CType(GetValue(ImageSourceProperty), ImageSource)
            End Get
            Set(value As ImageSource)
                SetValue(ImageSourceProperty, value)
            End Set
        End Property

        Public Property Text As String
            Get
                Return CStr(GetValue(TextProperty))
            End Get
            Set(value As String)
                SetValue(TextProperty, value)
            End Set
        End Property

        Private Shared Sub OnImageSourceChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            CType(d, BorderlessLeftImageButton).moImage.Source = CType(e.NewValue, ImageSource)
        End Sub

        Private Shared Sub OnTextChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim oButton = CType(d, BorderlessLeftImageButton)
            oButton.moText.Text = CStr(e.NewValue)
            oButton.moText.Margin = If(String.IsNullOrEmpty(oButton.moText.Text), New Thickness(0), New Thickness(3, 0, 0, 0))
        End Sub
    End Class

    ''' <summary>
    ''' The same button with a one-pixel border.
    ''' </summary>
    Public Class BorderedLeftImageButton
        Inherits BorderlessLeftImageButton

        Public Sub New()
            BorderThickness = New Thickness(1)
            Padding = New Thickness(3, 1, 3, 1)
        End Sub
    End Class

End Namespace
