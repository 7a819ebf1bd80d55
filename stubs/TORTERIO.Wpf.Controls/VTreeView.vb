''' <summary>Stand-in for the vendor's library, written for this module.</summary>
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data

Namespace TORTERIO.Wpf.Controls.VTreeView

    ''' <summary>A virtual tree shown as a flat ListView over Data.Items.</summary>
    Public Class VTreeView
        Inherits ListView

        Private ReadOnly m_Data As New TreeData()

        Public Sub New()
            ItemsSource = m_Data.Items
            ItemTemplate = CreateItemTemplate()
            Dim containerStyle As New Style(GetType(ListViewItem))
            containerStyle.Setters.Add(New Setter(UIElement.VisibilityProperty, New Binding("Visibility")))
            ItemContainerStyle = containerStyle
        End Sub

        Public ReadOnly Property Data As TreeData
            Get
                Return m_Data
            End Get
        End Property

        ''' <summary>One row: indentation by Level, expander (only with children), image, name.</summary>
        Private Shared Function CreateItemTemplate() As DataTemplate
            Dim row As New FrameworkElementFactory(GetType(StackPanel))
            row.SetValue(StackPanel.OrientationProperty, Orientation.Horizontal)
            row.SetBinding(FrameworkElement.MarginProperty, New Binding("Level") With {.Converter = New IndentConverter()})

            Dim expanderSpace As New FrameworkElementFactory(GetType(Border))
            expanderSpace.SetValue(FrameworkElement.WidthProperty, 16.0)
            Dim expander As New FrameworkElementFactory(GetType(CheckBox))
            expander.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center)
            expander.SetBinding(ToggleButton.IsCheckedProperty, New Binding("IsExpanded") With {.Mode = BindingMode.TwoWay})
            expander.SetBinding(UIElement.VisibilityProperty, New Binding("HasChildren") With {.Converter = New BooleanToVisibilityConverter()})
            expanderSpace.AppendChild(expander)
            row.AppendChild(expanderSpace)

            Dim picture As New FrameworkElementFactory(GetType(Image))
            picture.SetValue(FrameworkElement.MarginProperty, New Thickness(0, 0, 4, 0))
            picture.SetBinding(Image.SourceProperty, New Binding("Image"))
            picture.SetBinding(UIElement.VisibilityProperty, New Binding("ImageVisibility"))
            row.AppendChild(picture)

            Dim text As New FrameworkElementFactory(GetType(TextBlock))
            text.SetBinding(TextBlock.TextProperty, New Binding("Name"))
            row.AppendChild(text)

            Return New DataTemplate() With {.VisualTree = row}
        End Function

        ''' <summary>Level to a left margin of 16 per level.</summary>
        Private Class IndentConverter
            Implements IValueConverter

            Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
                Return New Thickness(CInt(value) * 16, 0, 0, 0)
            End Function

            Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
                Throw New NotSupportedException()
            End Function

        End Class

    End Class

End Namespace
