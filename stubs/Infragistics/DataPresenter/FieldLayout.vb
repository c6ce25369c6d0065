' Stands in for the Infragistics XamDataGrid for this project: field layouts and fields. A layout
' is the list of fields made from one item schema (a DataView's columns or a class's properties).
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media

Namespace Infragistics.Windows.DataPresenter

    ''' <summary>A fixed pixel width of a field.</summary>
    Public Structure FieldLength
        Private ReadOnly m_Value As Double

        Public Sub New(ByVal pixels As Double)
            m_Value = pixels
        End Sub

        Friend ReadOnly Property Value As Double
            Get
                Return m_Value
            End Get
        End Property
    End Structure

    ''' <summary>The layout of one kind of record: its fields and layout-level settings.</summary>
    Public Class FieldLayout
        Private ReadOnly m_Fields As New FieldCollection()
        Private ReadOnly m_FieldSettings As New FieldSettings()
        Private ReadOnly m_Grid As DataPresenterBase
        ''' <summary>Child relations of a DataView layout (relation name, child layout).</summary>
        Friend ReadOnly Relations As New List(Of KeyValuePair(Of String, FieldLayout))
        Friend Number As Integer

        Friend Sub New(ByVal grid As DataPresenterBase, ByVal key As Object, ByVal props As IList(Of PropertyDescriptor), ByVal captions As Func(Of String, String))
            m_Grid = grid
            m_FieldSettings.Owner = grid
            Me.Key = key
            For i As Integer = 0 To props.Count - 1
                Dim f As New Field(Me, props(i).Name, i)
                m_Fields.Add(f)
            Next
            Me.Rebind(props, captions)
        End Sub

        ''' <summary>Points the fields at a newly bound source of the same schema.</summary>
        Friend Sub Rebind(ByVal props As IList(Of PropertyDescriptor), ByVal captions As Func(Of String, String))
            For i As Integer = 0 To props.Count - 1
                m_Fields(i).Descriptor = props(i)
                m_Fields(i).Label = If(captions Is Nothing, props(i).DisplayName, captions(props(i).Name))
            Next
        End Sub

        ''' <summary>True when the property names equal the field names in order.</summary>
        Friend Function Matches(ByVal props As IList(Of PropertyDescriptor)) As Boolean
            If props.Count <> m_Fields.Count Then Return False
            For i As Integer = 0 To props.Count - 1
                If props(i).Name <> m_Fields(i).Name Then Return False
            Next
            Return True
        End Function

        Public ReadOnly Property Fields As FieldCollection
            Get
                Return m_Fields
            End Get
        End Property

        Public ReadOnly Property FieldSettings As FieldSettings
            Get
                Return m_FieldSettings
            End Get
        End Property

        ''' <summary>Initially the table name (or item type name); callers may overwrite it.</summary>
        Public Property Key As Object

        Public ReadOnly Property DataPresenter As DataPresenterBase
            Get
                Return m_Grid
            End Get
        End Property

        ''' <summary>Visible fields in display order: fixed fields first.</summary>
        Friend Function DisplayFields() As List(Of Field)
            Dim visible = m_Fields.Where(Function(f) f.Visibility <> Visibility.Collapsed)
            Return visible.Where(Function(f) f.FixedLocation <> FixedFieldLocation.Scrollable).Concat(
                visible.Where(Function(f) f.FixedLocation = FixedFieldLocation.Scrollable)).ToList()
        End Function
    End Class

    ''' <summary>The fields of a layout, by position or by name.</summary>
    Public Class FieldCollection
        Inherits System.Collections.ObjectModel.ReadOnlyCollection(Of Field)

        Friend Sub New()
            MyBase.New(New List(Of Field))
        End Sub

        Friend Sub Add(ByVal f As Field)
            Me.Items.Add(f)
        End Sub

        ''' <summary>The field with that name, or Nothing.</summary>
        Default Public Overloads ReadOnly Property Item(ByVal name As String) As Field
            Get
                Return Me.FirstOrDefault(Function(f) f.Name = name)
            End Get
        End Property
    End Class

    ''' <summary>The layouts a grid has made, in creation order (root first).</summary>
    Public Class FieldLayoutCollection
        Inherits System.Collections.ObjectModel.Collection(Of FieldLayout)
    End Class

    ''' <summary>Placement and width of a field.</summary>
    Public Class FieldItem
        Private m_FixedLocation As FixedFieldLocation
        Private m_Visibility As Visibility = Visibility.Visible
        Private m_Width As FieldLength?
        Friend ReadOnly m_Layout As FieldLayout
        Private ReadOnly m_Name As String

        Friend Sub New(ByVal layout As FieldLayout, ByVal name As String)
            m_Layout = layout
            m_Name = name
        End Sub

        Friend Sub Changed()
            m_Layout.DataPresenter.InvalidateView()
        End Sub

        Public Property FixedLocation As FixedFieldLocation
            Get
                Return m_FixedLocation
            End Get
            Set(value As FixedFieldLocation)
                m_FixedLocation = value : Changed()
            End Set
        End Property

        ''' <summary>Collapsed hides the field from the grid and from Excel export.</summary>
        Public Property Visibility As Visibility
            Get
                Return m_Visibility
            End Get
            Set(value As Visibility)
                m_Visibility = value : Changed()
            End Set
        End Property

        ''' <summary>Fixed width; Nothing sizes the field to its content.</summary>
        Public Property Width As FieldLength?
            Get
                Return m_Width
            End Get
            Set(value As FieldLength?)
                m_Width = value : Changed()
            End Set
        End Property

        ''' <summary>Sets the width without redrawing (the grid resizes the columns itself).</summary>
        Friend Sub SetWidth(ByVal pixels As Double)
            m_Width = New FieldLength(pixels)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return m_Name
            End Get
        End Property
    End Class

    ''' <summary>One column of a layout, bound to one item property.</summary>
    Public Class Field
        Inherits FieldItem
        Private ReadOnly m_Index As Integer
        Private ReadOnly m_Settings As New FieldSettings()
        Private m_HorizontalContentAlignment As HorizontalAlignment = HorizontalAlignment.Stretch
        Friend Descriptor As PropertyDescriptor
        Friend Label As String

        Friend Sub New(ByVal layout As FieldLayout, ByVal name As String, ByVal index As Integer)
            MyBase.New(layout, name)
            m_Index = index
            m_Settings.Owner = layout.DataPresenter
        End Sub

        Public ReadOnly Property Index As Integer
            Get
                Return m_Index
            End Get
        End Property

        Public ReadOnly Property Settings As FieldSettings
            Get
                Return m_Settings
            End Get
        End Property

        Friend ReadOnly Property Layout As FieldLayout
            Get
                Return m_Layout
            End Get
        End Property

        Public Property HorizontalContentAlignment As HorizontalAlignment
            Get
                Return m_HorizontalContentAlignment
            End Get
            Set(value As HorizontalAlignment)
                m_HorizontalContentAlignment = value : Changed()
            End Set
        End Property

        ''' <summary>Type of the bound property, without Nullable.</summary>
        Friend ReadOnly Property DataType As Type
            Get
                If Me.Descriptor Is Nothing Then Return GetType(Object)
                Return If(Nullable.GetUnderlyingType(Me.Descriptor.PropertyType), Me.Descriptor.PropertyType)
            End Get
        End Property

        ''' <summary>The field-level editor class: EditorType, editor style target, else by data type.</summary>
        Public ReadOnly Property EditorTypeResolved As Type
            Get
                Dim grid = m_Layout.DataPresenter
                Return grid.ResolveEditorType(Nothing, grid.Resolve(Me, Function(s) s.EditorType), grid.Resolve(Me, Function(s) s.EditorStyle), Me.DataType)
            End Get
        End Property

        ''' <summary>Sets the width to fit the label and every cell's text.</summary>
        Public Sub PerformAutoSize()
            Me.PerformAutoSize(FieldAutoSizeOptions.All, FieldAutoSizeScope.AllRecords)
        End Sub

        ''' <summary>Sets the width to fit the label and/or every cell's text.</summary>
        Public Sub PerformAutoSize(ByVal options As FieldAutoSizeOptions, ByVal scope As FieldAutoSizeScope)
            Dim grid = m_Layout.DataPresenter
            Dim texts As New List(Of String)
            If (options And FieldAutoSizeOptions.Label) <> 0 Then texts.AddRange(If(Me.Label, "").Split(ControlChars.Lf))
            If (options And FieldAutoSizeOptions.DataCells) <> 0 Then
                For Each rec In grid.AllRecords().Where(Function(r) r.FieldLayout Is m_Layout)
                    texts.Add(grid.DisplayText(rec.Cells(m_Index)))
                Next
            End If
            Dim face As New Typeface(grid.FontFamily, grid.FontStyle, grid.FontWeight, grid.FontStretch)
            Dim widest As Double = 20
            For Each t In texts
                Dim ft As New FormattedText(t.Trim(), Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight, face, grid.FontSize, Brushes.Black, VisualTreeHelper.GetDpi(grid).PixelsPerDip)
                widest = Math.Max(widest, ft.WidthIncludingTrailingWhitespace + 12)
            Next
            Me.Width = New FieldLength(Math.Ceiling(widest))
        End Sub
    End Class

End Namespace
