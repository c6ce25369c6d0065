' Stands in for the Infragistics WPF combo editor for this project: an editable drop-down whose
' items come from a ComboBoxItemsProvider; its Value is the picked ComboBoxDataItem's Value.
Imports System.Collections
Imports System.Windows
Imports System.Windows.Controls

Namespace Infragistics.Windows.Editors

    ''' <summary>Editor that picks a value from a list.</summary>
    Public Class XamComboEditor
        Inherits ValueEditor

        Public Shared ReadOnly DropDownClosedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("DropDownClosed", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(XamComboEditor))
        Public Shared ReadOnly SelectedItemChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("SelectedItemChanged", RoutingStrategy.Bubble, GetType(RoutedPropertyChangedEventHandler(Of Object)), GetType(XamComboEditor))
        Public Shared ReadOnly ItemsProviderProperty As DependencyProperty = DependencyProperty.Register("ItemsProvider", GetType(ComboBoxItemsProvider), GetType(XamComboEditor), New FrameworkPropertyMetadata(Nothing, Sub(d, e) CType(d, XamComboEditor).OnValueSet(CType(d, XamComboEditor).Value)))

        Private m_SelectedItem As Object
        Private m_Box As ComboBox

        Public Sub New()
        End Sub

        Public Property ItemsProvider As ComboBoxItemsProvider
            Get
                Return CType(GetValue(ItemsProviderProperty), ComboBoxItemsProvider)
            End Get
            Set(value As ComboBoxItemsProvider)
                SetValue(ItemsProviderProperty, value)
            End Set
        End Property

        ''' <summary>The picked item; setting it sets Value and raises SelectedItemChanged.</summary>
        Public Property SelectedItem As Object
            Get
                Return m_SelectedItem
            End Get
            Set(value As Object)
                Me.Pick(value)
            End Set
        End Property

        ''' <summary>
        ''' In this stub IsDropDownOpen is read-only, visible only inside the assembly, and read
        ''' from the inner ComboBox, so it is False whenever the display element is shown; the
        ''' Infragistics XamComboEditor exposes IsDropDownOpen as a public property that can also be
        ''' set.
        ''' </summary>
        Friend ReadOnly Property IsDropDownOpen As Boolean
            Get
                Return m_Box IsNot Nothing AndAlso m_Box.IsDropDownOpen
            End Get
        End Property

        Private Function Items() As IList
            Return If(Me.ItemsProvider Is Nothing, New ArrayList(), Me.ItemsProvider.Items)
        End Function

        Private Shared Function ValueOf(ByVal item As Object) As Object
            Dim di = TryCast(item, ComboBoxDataItem)
            Return If(di Is Nothing, item, di.Value)
        End Function

        ''' <summary>The item whose value equals the value (Equals, then text ignoring case).</summary>
        Private Function FindItem(ByVal value As Object) As Object
            If value Is Nothing OrElse IsDBNull(value) Then Return Nothing
            For Each it In Me.Items()
                If Object.Equals(ValueOf(it), value) Then Return it
            Next
            For Each it In Me.Items()
                If String.Equals(Convert.ToString(ValueOf(it)), Convert.ToString(value), StringComparison.OrdinalIgnoreCase) Then Return it
            Next
            Return Nothing
        End Function

        Private Sub Pick(ByVal item As Object)
            If Object.Equals(item, m_SelectedItem) Then Return
            Dim old = m_SelectedItem
            m_SelectedItem = item
            If item IsNot Nothing Then Me.SetByUser(ValueProperty, ValueOf(item))
            If m_Box IsNot Nothing AndAlso m_Box.SelectedItem IsNot item Then m_Box.SelectedItem = item
            Dim args As New RoutedPropertyChangedEventArgs(Of Object)(old, item, SelectedItemChangedEvent)
            args.Source = Me
            Me.RaiseEvent(args)
        End Sub

        Friend Overrides Sub OnValueSet(ByVal value As Object)
            m_SelectedItem = Me.FindItem(value)
            MyBase.OnValueSet(value)
        End Sub

        Friend Overrides Function TextOf(ByVal value As Object) As String
            Dim found = Me.FindItem(value)
            Return If(found Is Nothing, MyBase.TextOf(value), found.ToString())
        End Function

        Friend Overrides Function DisplayText(ByVal value As Object) As String
            Return Me.TextOf(value)
        End Function

        ''' <summary>Typed text selects the item with that text, else stands as the value.</summary>
        Friend Overrides Function TryParse(ByVal text As String, ByRef result As Object) As Boolean
            For Each it In Me.Items()
                If it.ToString() = text Then
                    result = ValueOf(it)
                    Return True
                End If
            Next
            Return MyBase.TryParse(text, result)
        End Function

        Friend Overrides Function CreateEditElement() As FrameworkElement
            m_Box = New ComboBox() With {.IsEditable = True, .IsReadOnly = CBool(GetValue(IsReadOnlyProperty)), .ItemsSource = Me.Items()}
            m_Box.SelectedItem = m_SelectedItem
            m_Box.Text = Me.Text
            Dim box = m_Box
            AddHandler box.SelectionChanged, Sub() If box.SelectedItem IsNot Nothing Then Me.Pick(box.SelectedItem)
            AddHandler box.DropDownClosed, Sub()
                                               Dim args As New RoutedEventArgs(DropDownClosedEvent, Me)
                                               Me.RaiseEvent(args)
                                           End Sub
            box.AddHandler(Primitives.TextBoxBase.TextChangedEvent, New TextChangedEventHandler(Sub() If box.Text <> Me.Text Then Me.SetByUser(TextProperty, box.Text)))
            Return box
        End Function

        Friend Overrides Function CreateDisplayElement() As FrameworkElement
            m_Box = Nothing
            Return MyBase.CreateDisplayElement()
        End Function
    End Class

    ''' <summary>The items of a combo editor: Items, or the elements of ItemsSource when set.</summary>
    Public Class ComboBoxItemsProvider
        Private ReadOnly m_Items As New ArrayList()

        Public ReadOnly Property Items As IList
            Get
                If Me.ItemsSource IsNot Nothing Then Return New ArrayList(Me.ItemsSource.Cast(Of Object)().ToList())
                Return m_Items
            End Get
        End Property

        Public Property ItemsSource As IEnumerable
    End Class

    ''' <summary>A combo item: a stored value and the text shown for it.</summary>
    Public Class ComboBoxDataItem
        Private ReadOnly m_Value As Object
        Private ReadOnly m_DisplayText As String

        Public Sub New(ByVal value As Object, ByVal displayText As String)
            m_Value = value
            m_DisplayText = displayText
        End Sub

        Public ReadOnly Property Value As Object
            Get
                Return m_Value
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return m_DisplayText
        End Function
    End Class

    ''' <summary>Limits an editor's value; Enumeration lists the allowed values.</summary>
    Public Class ValueConstraint
        Inherits DependencyObject

        Public Shared ReadOnly EnumerationProperty As DependencyProperty = DependencyProperty.Register("Enumeration", GetType(IEnumerable), GetType(ValueConstraint))

        Friend Function Allows(ByVal value As Object) As Boolean
            Dim allowed = CType(GetValue(EnumerationProperty), IEnumerable)
            If allowed Is Nothing OrElse value Is Nothing OrElse IsDBNull(value) Then Return True
            For Each a In allowed
                If Object.Equals(a, value) OrElse String.Equals(Convert.ToString(a), Convert.ToString(value), StringComparison.OrdinalIgnoreCase) Then Return True
            Next
            Return False
        End Function
    End Class

    ''' <summary>What happens to an invalid value at the end of edit mode.</summary>
    Public Enum InvalidValueBehavior
        ''' <summary>
        ''' This stub's enum has only Default and RevertValue; the Infragistics InvalidValueBehavior
        ''' also offers RetainValue and DisplayErrorMessage.
        ''' </summary>
        [Default]
        RevertValue
    End Enum

End Namespace
