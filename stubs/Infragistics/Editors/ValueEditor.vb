' Stands in for the Infragistics WPF editors for this project: the value editor base class, the
' presenter that hosts an editor, and the text, masked, numeric and check editors. An editor shows
' its value as text (display mode) and swaps in a TextBox while editing; one not hosted in a grid
' cell is always editable.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace Infragistics.Windows.Editors

    ''' <summary>An element that shows one value through an editor.</summary>
    Public Class ValuePresenter
        Inherits Control
        Private m_Editor As ValueEditor

        ''' <summary>The hosted editor.</summary>
        Public ReadOnly Property Editor As ValueEditor
            Get
                Return m_Editor
            End Get
        End Property

        Friend Sub SetEditor(ByVal editor As ValueEditor)
            If m_Editor IsNot Nothing Then RemoveVisualChild(m_Editor)
            m_Editor = editor
            If editor IsNot Nothing Then AddVisualChild(editor)
            InvalidateMeasure()
        End Sub

        Protected Overrides ReadOnly Property VisualChildrenCount As Integer
            Get
                Return If(m_Editor Is Nothing, 0, 1)
            End Get
        End Property

        Protected Overrides Function GetVisualChild(ByVal index As Integer) As Visual
            Return m_Editor
        End Function
    End Class

    ''' <summary>Base of the editors: a typed Value, its Text, format, constraint and edit mode.</summary>
    Public Class ValueEditor
        Inherits Control

        Public Shared ReadOnly ValueChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("ValueChanged", RoutingStrategy.Bubble, GetType(RoutedPropertyChangedEventHandler(Of Object)), GetType(ValueEditor))
        Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(Object), GetType(ValueEditor), New FrameworkPropertyMetadata(Nothing, AddressOf OnValuePropertyChanged))
        Public Shared ReadOnly TextProperty As DependencyProperty = DependencyProperty.Register("Text", GetType(String), GetType(ValueEditor), New FrameworkPropertyMetadata("", AddressOf OnTextPropertyChanged))
        Public Shared ReadOnly FormatProperty As DependencyProperty = DependencyProperty.Register("Format", GetType(String), GetType(ValueEditor), New FrameworkPropertyMetadata(Nothing, AddressOf OnLookChanged))
        Public Shared ReadOnly ValueConstraintProperty As DependencyProperty = DependencyProperty.Register("ValueConstraint", GetType(ValueConstraint), GetType(ValueEditor))
        Public Shared ReadOnly IsReadOnlyProperty As DependencyProperty = DependencyProperty.Register("IsReadOnly", GetType(Boolean), GetType(ValueEditor), New FrameworkPropertyMetadata(False, AddressOf OnLookChanged))

        Private m_Child As FrameworkElement
        Private m_Sync As Boolean
        Private m_UserInput As Boolean
        ''' <summary>Set by the grid for an editor inside a cell.</summary>
        Friend Cell As Infragistics.Windows.DataPresenter.Cell
        Friend ValueType As Type = GetType(Object)
        Friend IsEditing As Boolean

        Public Property Value As Object
            Get
                Return GetValue(ValueProperty)
            End Get
            Set(value As Object)
                SetValue(ValueProperty, value)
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

        ''' <summary>Starts editing this editor's grid cell.</summary>
        Public Sub StartEditMode()
            ' An editor outside a grid cell does nothing here. The library's StartEditMode would
            ' switch such an editor into edit mode, but here it already shows its edit element.
            If Me.Cell IsNot Nothing Then Me.Cell.Field.Layout.DataPresenter.StartEdit(Me.Cell)
        End Sub

        ''' <summary>Ends editing this editor's grid cell (acceptChanges False restores the value).</summary>
        Public Sub EndEditMode(ByVal acceptChanges As Boolean, ByVal force As Boolean)
            If Me.Cell IsNot Nothing AndAlso Me.Cell.IsInEditMode Then Me.Cell.Field.Layout.DataPresenter.EndEdit(acceptChanges, force)
        End Sub

#Region "value and text"
        Private Shared Sub OnValuePropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            Dim ed = CType(d, ValueEditor)
            If Not ed.m_Sync Then
                ed.m_Sync = True
                ed.SetCurrentValue(TextProperty, ed.TextOf(e.NewValue))
                ed.m_Sync = False
            End If
            ed.OnValueSet(e.NewValue)
            ' ValueChanged fires here only for changes made through SetByUser, such as typing in
            ' the edit TextBox or clicking a check box outside a cell. A Value set from code or by
            ' a binding raises no event, whereas the library raises ValueChanged for any change of
            ' Value.
            If ed.m_UserInput Then ed.RaiseValueChanged(e.OldValue, e.NewValue)
        End Sub

        Private Shared Sub OnTextPropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            Dim ed = CType(d, ValueEditor)
            If Not ed.m_Sync Then
                Dim parsed As Object = Nothing
                If ed.TryParse(CStr(e.NewValue), parsed) Then
                    ed.m_Sync = True
                    ed.SetCurrentValue(ValueProperty, parsed)
                    ed.m_Sync = False
                End If
            End If
            ed.OnTextSet(CStr(e.OldValue), CStr(e.NewValue))
        End Sub

        Private Shared Sub OnLookChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            CType(d, ValueEditor).Redraw()
        End Sub

        ''' <summary>Raises ValueChanged with this editor as source.</summary>
        Friend Sub RaiseValueChanged(ByVal oldValue As Object, ByVal newValue As Object)
            Dim args As New RoutedPropertyChangedEventArgs(Of Object)(oldValue, newValue, ValueChangedEvent)
            args.Source = Me
            Me.RaiseEvent(args)
        End Sub

        ''' <summary>Applies a change made by the user (typing, picking) and raises ValueChanged.</summary>
        Friend Sub SetByUser(ByVal dp As DependencyProperty, ByVal value As Object)
            m_UserInput = True
            Try
                Me.SetCurrentValue(dp, value)
            Finally
                m_UserInput = False
            End Try
        End Sub

        Friend Overridable Sub OnValueSet(ByVal value As Object)
            If Not Me.IsEditing AndAlso Me.Cell IsNot Nothing Then Me.Redraw()
        End Sub

        Friend Overridable Sub OnTextSet(ByVal oldText As String, ByVal newText As String)
            Dim tb = TryCast(m_Child, TextBox)
            If tb IsNot Nothing AndAlso tb.Text <> newText Then tb.Text = newText
            Dim shown = TryCast(m_Child, TextBlock)
            If shown IsNot Nothing Then shown.Text = Me.DisplayText(Me.Value)
        End Sub

        ''' <summary>Converts text to the value type; "" is DBNull.</summary>
        Friend Overridable Function TryParse(ByVal text As String, ByRef result As Object) As Boolean
            If String.IsNullOrEmpty(text) Then
                result = DBNull.Value
                Return True
            End If
            Return TryConvert(text, Me.ValueType, result)
        End Function

        Friend Shared Function TryConvert(ByVal value As Object, ByVal target As Type, ByRef result As Object) As Boolean
            result = value
            If value Is Nothing OrElse IsDBNull(value) OrElse target Is GetType(Object) OrElse target.IsInstanceOfType(value) Then Return True
            Try
                If target Is GetType(Boolean) AndAlso TypeOf value Is String Then
                    result = Boolean.Parse(CStr(value).Trim())
                Else
                    result = Convert.ChangeType(value, target, CultureInfo.CurrentCulture)
                End If
                Return True
            Catch ex As FormatException
            Catch ex As InvalidCastException
            Catch ex As OverflowException
            End Try
            Return False
        End Function

        ''' <summary>The text edited for a value.</summary>
        Friend Overridable Function TextOf(ByVal value As Object) As String
            If value Is Nothing OrElse IsDBNull(value) Then Return ""
            Return Convert.ToString(value, CultureInfo.CurrentCulture)
        End Function

        ''' <summary>The text shown for a value: converted to the value type, then Format.</summary>
        Friend Overridable Function DisplayText(ByVal value As Object) As String
            If value Is Nothing OrElse IsDBNull(value) Then Return ""
            Dim typed As Object = Nothing
            Dim fmt = CStr(GetValue(FormatProperty))
            If Not String.IsNullOrEmpty(fmt) AndAlso TryConvert(value, If(Me.ValueType Is GetType(Object), value.GetType(), Me.ValueType), typed) AndAlso TypeOf typed Is IFormattable Then
                Return CType(typed, IFormattable).ToString(fmt, CultureInfo.CurrentCulture)
            End If
            Return Convert.ToString(value, CultureInfo.CurrentCulture)
        End Function

        ''' <summary>Checks the current text against the value type and the ValueConstraint.</summary>
        Friend Overridable Function IsValid() As Boolean
            Dim parsed As Object = Nothing
            If Not Me.TryParse(Me.Text, parsed) Then Return False
            Dim vc = CType(GetValue(ValueConstraintProperty), ValueConstraint)
            Return vc Is Nothing OrElse vc.Allows(Me.Value)
        End Function
#End Region

#Region "display"
        ''' <summary>Enters or leaves edit mode (grid cells only).</summary>
        Friend Sub SetEditing(ByVal editing As Boolean)
            Me.IsEditing = editing
            Me.Refresh()
            If editing Then
                Me.FocusEdit()
                Dim tb = TryCast(m_Child, TextBox)
                If tb IsNot Nothing Then tb.SelectAll()
            End If
        End Sub

        ''' <summary>Gives the edit element keyboard focus (later, if it cannot take it yet).</summary>
        Friend Sub FocusEdit()
            Dim el = m_Child
            If el IsNot Nothing AndAlso Not el.Focus() Then Me.Dispatcher.BeginInvoke(Threading.DispatcherPriority.Input, New Action(Sub() el.Focus()))
        End Sub

        ''' <summary>Rebuilds the shown element if one is shown already (else measuring builds it).</summary>
        Friend Sub Redraw()
            If m_Child IsNot Nothing Then Me.Refresh()
        End Sub

        ''' <summary>Rebuilds the shown element for the current mode.</summary>
        Friend Sub Refresh()
            Dim el As FrameworkElement
            If Me.IsEditing OrElse Me.Cell Is Nothing Then
                el = Me.CreateEditElement()
            Else
                el = Me.CreateDisplayElement()
            End If
            If m_Child IsNot Nothing Then RemoveVisualChild(m_Child)
            m_Child = el
            AddVisualChild(el)
            InvalidateMeasure()
        End Sub

        Friend Overridable Function CreateDisplayElement() As FrameworkElement
            Dim tb As New TextBlock() With {.Text = Me.DisplayText(Me.Value), .VerticalAlignment = VerticalAlignment.Center, .Padding = New Thickness(2, 0, 2, 0)}
            tb.TextAlignment = Me.ContentTextAlignment()
            Return tb
        End Function

        Friend Overridable Function CreateEditElement() As FrameworkElement
            Dim tb As New TextBox() With {.Text = Me.Text, .IsReadOnly = CBool(GetValue(IsReadOnlyProperty)), .BorderThickness = New Thickness(0)}
            tb.TextAlignment = Me.ContentTextAlignment()
            tb.VerticalContentAlignment = VerticalAlignment.Center
            AddHandler tb.TextChanged, Sub() If tb.Text <> Me.Text Then Me.SetByUser(TextProperty, tb.Text)
            AddHandler tb.PreviewTextInput, Sub(s, e)
                                                Dim candidate = tb.Text.Remove(tb.SelectionStart, tb.SelectionLength).Insert(tb.SelectionStart, e.Text)
                                                If Not Me.AcceptsText(candidate) Then e.Handled = True
                                            End Sub
            Return tb
        End Function

        ''' <summary>Whether partly typed text may stand (masks narrow it).</summary>
        Friend Overridable Function AcceptsText(ByVal text As String) As Boolean
            Return True
        End Function

        Friend Overridable Function ContentTextAlignment() As TextAlignment
            Select Case Me.HorizontalContentAlignment
                Case HorizontalAlignment.Right
                    Return TextAlignment.Right
                Case HorizontalAlignment.Center
                    Return TextAlignment.Center
            End Select
            Return TextAlignment.Left
        End Function

        Protected Overrides Function MeasureOverride(ByVal constraint As Size) As Size
            If m_Child Is Nothing Then Me.Refresh()
            Return MyBase.MeasureOverride(constraint)
        End Function

        Protected Overrides ReadOnly Property VisualChildrenCount As Integer
            Get
                Return If(m_Child Is Nothing, 0, 1)
            End Get
        End Property

        Protected Overrides Function GetVisualChild(ByVal index As Integer) As Visual
            Return m_Child
        End Function
#End Region
    End Class

    ''' <summary>Editor of plain text.</summary>
    Public Class XamTextEditor
        Inherits ValueEditor

        Public Shared ReadOnly TextAlignmentProperty As DependencyProperty = DependencyProperty.Register("TextAlignment", GetType(TextAlignment), GetType(XamTextEditor), New FrameworkPropertyMetadata(TextAlignment.Left, Sub(d, e) CType(d, XamTextEditor).Redraw()))

        Friend Overrides Function ContentTextAlignment() As TextAlignment
            If ReadLocalValue(TextAlignmentProperty) Is DependencyProperty.UnsetValue AndAlso GetValue(TextAlignmentProperty).Equals(TextAlignment.Left) Then Return MyBase.ContentTextAlignment()
            Return CType(GetValue(TextAlignmentProperty), TextAlignment)
        End Function
    End Class

    ''' <summary>Editor whose text follows a mask: '#' digit slots with literals, or {double:-I.F}.</summary>
    Public Class XamMaskedEditor
        Inherits ValueEditor

        Public Shared ReadOnly MaskProperty As DependencyProperty = DependencyProperty.Register("Mask", GetType(String), GetType(XamMaskedEditor))
        Public Shared ReadOnly PromptCharProperty As DependencyProperty = DependencyProperty.Register("PromptChar", GetType(Char), GetType(XamMaskedEditor), New FrameworkPropertyMetadata("_"c))
        Public Shared ReadOnly TextChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("TextChanged", RoutingStrategy.Bubble, GetType(RoutedPropertyChangedEventHandler(Of String)), GetType(XamMaskedEditor))

        Public Property Mask As String
            Get
                Return CStr(GetValue(MaskProperty))
            End Get
            Set(value As String)
                SetValue(MaskProperty, value)
            End Set
        End Property

        Public Custom Event TextChanged As RoutedPropertyChangedEventHandler(Of String)
            AddHandler(value As RoutedPropertyChangedEventHandler(Of String))
                Me.AddHandler(TextChangedEvent, value)
            End AddHandler
            RemoveHandler(value As RoutedPropertyChangedEventHandler(Of String))
                Me.RemoveHandler(TextChangedEvent, value)
            End RemoveHandler
            RaiseEvent(sender As Object, e As RoutedPropertyChangedEventArgs(Of String))
                Me.RaiseEvent(e)
            End RaiseEvent
        End Event

        Friend Overrides Sub OnTextSet(ByVal oldText As String, ByVal newText As String)
            MyBase.OnTextSet(oldText, newText)
            Me.RaiseEvent(New RoutedPropertyChangedEventArgs(Of String)(oldText, newText, TextChangedEvent))
        End Sub

        ''' <summary>The mask as a pattern; loose allows every slot to be still empty.</summary>
        Private Function Pattern(ByVal loose As Boolean) As String
            Dim m = Me.Mask
            If String.IsNullOrEmpty(m) Then Return Nothing
            ' Of the library's braced masks, only {double:-I.F} is recognized here. Others such as
            ' {date} or {currency} contain no '#' and so give no pattern, which lets any text
            ' through AcceptsText and leaves only parsing to judge it.
            Dim dbl = Regex.Match(m, "^\{double:(-?)(\d+)\.(\d+)\}$")
            If dbl.Success Then
                Dim sep = Regex.Escape(CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)
                Return "^" & If(dbl.Groups(1).Value = "-", "-?", "") & "\d{0," & dbl.Groups(2).Value & "}(" & sep & "\d{0," & dbl.Groups(3).Value & "})?$"
            End If
            If Not m.Contains("#") Then Return Nothing
            Dim prompt = CChar(GetValue(PromptCharProperty))
            Dim slot = If(prompt = Chr(0), "\d", "[\d" & Regex.Escape(prompt) & "]")
            Dim sb As New System.Text.StringBuilder("^")
            For Each ch In m
                ' Every mask character other than '#' is matched as a literal here, so the
                ' library's other placeholders for letters, alphanumerics or case shifts act as
                ' fixed characters.
                sb.Append(If(ch = "#"c, slot, Regex.Escape(ch)))
                If loose Then sb.Append("?")
            Next
            Return sb.Append("$").ToString()
        End Function

        Friend Overrides Function AcceptsText(ByVal text As String) As Boolean
            Dim p = Me.Pattern(True)
            Return p Is Nothing OrElse Regex.IsMatch(text, p)
        End Function

        Friend Overrides Function IsValid() As Boolean
            Dim p = Me.Pattern(Not Me.Mask.Contains("#"))
            If p IsNot Nothing AndAlso Me.Text <> "" AndAlso Not Regex.IsMatch(Me.Text, p) Then Return False
            Return MyBase.IsValid()
        End Function
    End Class

    ''' <summary>Editor of a number of the value type, shown with Format.</summary>
    Public Class XamNumericEditor
        Inherits XamMaskedEditor

        ''' <summary>
        ''' No default mask is set here, so with Mask unset any keystroke is accepted and only
        ''' parsing to the value type checks the text. The library's numeric editor derives a
        ''' default mask from its value type.
        ''' </summary>
        Friend Overrides Function ContentTextAlignment() As TextAlignment
            Return If(Me.HorizontalContentAlignment = HorizontalAlignment.Left, TextAlignment.Right, MyBase.ContentTextAlignment())
        End Function
    End Class

    ''' <summary>Editor of a Boolean shown as a check box; in a grid cell a click does not toggle it.</summary>
    Public Class XamCheckEditor
        Inherits ValueEditor

        Private Function CheckOf(ByVal value As Object) As Boolean
            Dim b As Object = Nothing
            Return TryConvert(value, GetType(Boolean), b) AndAlso TypeOf b Is Boolean AndAlso CBool(b)
        End Function

        Friend Overrides Function CreateDisplayElement() As FrameworkElement
            Return New CheckBox() With {.IsChecked = CheckOf(Me.Value), .IsHitTestVisible = False, .Focusable = False, .HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Center}
        End Function

        Friend Overrides Function CreateEditElement() As FrameworkElement
            Dim cb = CType(CreateDisplayElement(), CheckBox)
            If Me.Cell Is Nothing Then
                cb.IsHitTestVisible = True
                AddHandler cb.Click, Sub() Me.SetByUser(ValueProperty, cb.IsChecked = True)
            End If
            Return cb
        End Function

        Friend Overrides Sub OnValueSet(ByVal value As Object)
            Me.Redraw()
        End Sub
    End Class

End Namespace
