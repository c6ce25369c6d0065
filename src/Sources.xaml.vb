Imports System.Threading
Imports Infragistics.Windows.DataPresenter
Imports Infragistics.Windows.Editors
Imports System.Windows
Imports Infragistics.Windows.DataPresenter.Events
Imports System.Windows.Controls
Imports Infragistics.Windows.Editors.Events
Imports FnetResources
Imports System.ComponentModel
Imports SizingCorrelation
Imports System.Windows.Media
Imports FlarenetFramework.UnitConversion
Imports System.Globalization
Imports DataServices
Imports System.Windows.Threading
Imports System.Windows.Input

''' <summary>
''' Grid of relief sources bound to a DataTable from RetrieveData. Each row index maps to a unit
''' operation through m_DictionaryUOs, and edits are written back to that unit operation.
''' </summary>
Public Class Sources
    Inherits UserControl

    ''' <summary>
    ''' Events raising when the xamDataGrid has been double clicked.
    ''' </summary>
    Public Event GridDoubleClick(ByVal operaton As List(Of FlarenetFramework.UnitOperationBase))

    ''' <summary>
    ''' Events raising when the new information is made on the xamDataGrid.
    ''' </summary>
    ''' <param name="sender"></param>
    Public Event NodeUpdatedFromGrid(sender As Object)

    ''' <summary>
    ''' Events raising when the Ignore selection value changed.
    ''' </summary>
    ''' <param name="sender"></param>
    Public Event UOIgnoredSelectionValueChanged(sender As Object)

    ''' <summary>
    ''' comparer for nominals
    ''' </summary>
    ''' <remarks></remarks>
    Private Class NominalComparer
        Implements IComparer(Of String)
        ''' <summary>
        ''' compare two nominals and returns a value indicating whether one is less than, equal to, or greater than the other
        ''' </summary>
        ''' <param name="x">first object to compare </param>
        ''' <param name="y">second object to compare </param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Compare(ByVal x As String, ByVal y As String) As Integer Implements System.Collections.Generic.IComparer(Of String).Compare
            ' Empty and unparsable nominals all map to negative infinity, so they compare equal to
            ' each other and sort before every numeric size. "1" and "1 1/2" also compare equal,
            ' so OrderBy keeps their original relative order.
            Dim xValue As Double = GetDoubleValue(x)
            Dim yValue As Double = GetDoubleValue(y)

            If xValue < yValue Then
                Return -1
            ElseIf xValue = yValue Then
                Return 0
            Else
                Return 1
            End If
        End Function

        ''' <summary>
        ''' get double value from string
        ''' </summary>
        ''' <param name="s">string to evaluate</param>
        ''' <returns>Returns double value from string</returns>
        ''' <remarks></remarks>
        Private Function GetDoubleValue(ByVal s As String) As Double
            If String.IsNullOrEmpty(s) Then
                Return Double.NegativeInfinity
            End If

            Dim result As Double
            ' IIf evaluates its arguments left to right before choosing one, so TryParse fills
            ' result before result is read as the second argument. Only the text before the first
            ' space is parsed, in invariant culture and with no sign allowed. So "1 1/2" sorts as
            ' 1, and "-" or any other unparsable text becomes negative infinity.
            Return IIf(Double.TryParse(s.Split(New Char() {" "}).FirstOrDefault, NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, result), result, Double.NegativeInfinity)
        End Function
    End Class

    ''' <summary>
    ''' Datatable that provides access to Sources Data
    ''' </summary>
    ''' <remarks></remarks>
    Private m_Table As DataTable

    ''' <summary>
    ''' Dictionary including <KEY: m_Table.Rows.Index, Value: <FlarenetFramework.UnitOperationBase>
    ''' </summary>
    ''' <remarks></remarks>
    Private m_DictionaryUOs As Dictionary(Of Integer, FlarenetFramework.UnitOperationBase)

    Private _AllPipeSizes As IEnumerable(Of FlarenetFramework.PipeSizeInfo)
    Private _PipeSizeInfos As IEnumerable(Of FlarenetFramework.PipeSizeInfo)
    Private _NominalDiameterDict As IDictionary(Of Integer, IEnumerable(Of String))
    Private bChanged As Boolean = False
    ''' <summary>
    '''  default cell edit style resource 
    ''' </summary>
    ''' <remarks></remarks>
    Private m_defaultStyle As Style

    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()
    End Sub


    ''' <summary>
    ''' Initializes the Control
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnInitialized(ByVal e As EventArgs)
        MyBase.OnInitialized(e)

        ' get default cell edit style
        m_defaultStyle = CType(Me.xamDataGrid1.Resources("readonlyTxtStyle"), Style)

        ' xamDataGrid registered with some events which using to initialize grid and handle the user actions
        AddHandler Me.xamDataGrid1.FieldLayoutInitialized, AddressOf Me.InitializeGrid
        ' The final True registers the handler for events already marked handled, so it still runs
        ' when the grid or one of its editors has handled the event.
        Me.xamDataGrid1.AddHandler(DataPresenterBase.EditModeEndedEvent, New RoutedEventHandler(AddressOf xamDataGrid1_EditModeEnded), True)
        Me.xamDataGrid1.AddHandler(XamComboEditor.DropDownClosedEvent, New RoutedEventHandler(AddressOf OnDropDownClosed), True)
        Me.xamDataGrid1.AddHandler(ValueEditor.ValueChangedEvent, New RoutedEventHandler(AddressOf OnValueChanged), True)
        Me.xamDataGrid1.AddHandler(DataPresenterBase.EditModeEndingEvent, New RoutedEventHandler(AddressOf xamDataGrid1_EditModeEnding), True)

        ' handle the xamgrid double click
        Me.xamDataGrid1.AddHandler(MouseDoubleClickEvent, New Input.MouseButtonEventHandler(AddressOf OnRecordSelectorDoubleClick), True)

        ' load diameter infos
        LoadDiametersInfo()

        ' generate grid columns
        GenerateGridColumns()
    End Sub

#Region "grid operations"
    ''' <summary>
    ''' refresh the grid data
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RefreshData()
        ' there are some issues with the databind to xamDataGrid when it changed on Scenario tree, so we have to use 
        ' Dispatcher.BeginInvoke
        Me.Dispatcher.BeginInvoke(
                New Action(AddressOf Me.RefreshDataInternal),
                DispatcherPriority.ApplicationIdle
            )
    End Sub

    Public Sub RefreshScheduleOptions()
        LoadDiametersInfo()
        For Each dataRecord As DataRecord In Me.xamDataGrid1.Records
            ReInitializeScheduleInfos(dataRecord)
        Next
    End Sub

    ''' <summary>
    ''' on the datagrid record initialization, we will check the UO bound to the record and will 
    ''' disable some editor style if needed
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DataGridRecord_Initialization(ByVal sender As Object, ByVal e As Events.InitializeRecordEventArgs) Handles xamDataGrid1.InitializeRecord
        Dim dtIndex As Integer = CType(e.Record, DataRecord).DataItemIndex
        ' The record's data item index is the key of m_DictionaryUOs.
        Dim uo As FlarenetFramework.UnitOperationBase = Me.m_DictionaryUOs.Item(dtIndex)

        Dim rec As DataRecord = CType(e.Record, DataRecord)
        ' Only control valve rows get the plain text editor back on these cells, replacing the
        ' field-level editor style.
        If rec IsNot Nothing AndAlso TypeOf uo Is FlarenetFramework.ControlValve Then
            ' reset styles of some fields back to default
            ResetToDefaultCellStyle(rec.Cells(10)) 'SrcData.FL
            ResetToDefaultCellStyle(rec.Cells(13)) 'SrcData.U
            ResetToDefaultCellStyle(rec.Cells(14)) 'SrcData.C1
            ResetToDefaultCellStyle(rec.Cells(15)) 'SrcData.FF
            ResetToDefaultCellStyle(rec.Cells(16)) 'SrcData.FP
            ResetToDefaultCellStyle(rec.Cells(17)) 'SrcData.PO
        End If
    End Sub

    ''' <summary>
    ''' Reload data from database and update to the grid
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RefreshDataInternal()
        ' With no case loaded nothing is reloaded, and the grid keeps whatever it last showed.
        If FlarenetFramework.FlarenetApplication.Instance.IsCaseExists Then
            ' get dataTable from database
            Dim r As FlarenetFramework.RetrieveData = New FlarenetFramework.RetrieveData()
            m_Table = r.GetNullableSourceDataTable

            ' The table carries its unit operations keyed by row index. Every lookup in this
            ' control assumes that key equals the row's position in m_Table.
            m_DictionaryUOs = CType(m_Table.ExtendedProperties("UOs"), Dictionary(Of Integer, FlarenetFramework.UnitOperationBase))

            'add the unit string to the header of the columns 
            For Each col As DataColumn In m_Table.Columns
                ' The translated header, with the unit on a second line, becomes the column name
                ' itself, and FormatCell looks columns up by field name. This renaming must stay
                ' identical to the one in GenerateGridColumns. If the resource lookup returns its
                ' own key (compared case-insensitively), the raw column name is kept.
                Dim colName As String = FnetResources.ResourceHelper.GetString("Column_" & col.ColumnName)
                If String.Compare("Column_" & col.ColumnName, colName, True) = 0 Then
                    colName = col.ColumnName
                End If
                Dim unitType As String = CType(Me.m_Table.Columns(col.Ordinal).ExtendedProperties.Item("UnitType"), String)
                If Not String.IsNullOrEmpty(unitType) Then
                    ' vbCrLf puts the unit on a second header line; the LabelHeight of
                    ' 60 in CustomizeGrid leaves room for it.
                    colName = colName & vbCrLf & "(" & FlarenetFramework.XmlUtility.GetUnitString(unitType) & ")"
                End If
                col.ColumnName = colName
            Next

            ' Clears the old binding before the new view of the freshly retrieved table is bound.
            Me.xamDataGrid1.DataSource = Nothing

            ' bind dataTable to the grid
            Me.xamDataGrid1.DataSource = Me.m_Table.DefaultView

            For Each dataRecord As DataRecord In Me.xamDataGrid1.Records
                ReInitializeScheduleInfos(dataRecord)
            Next
            GrayoutIgnoredSources()
        End If
    End Sub


    ''' <summary>
    ''' Generate the first column of the Grid.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GenerateGridColumns()
        ' get dataTable from database
        Dim r As FlarenetFramework.RetrieveData = New FlarenetFramework.RetrieveData()
        m_Table = r.GetNullableSourceDataTable

        m_DictionaryUOs = CType(m_Table.ExtendedProperties("UOs"), Dictionary(Of Integer, FlarenetFramework.UnitOperationBase))

        ' add the unit string to the header of the columns 
        For Each col As DataColumn In m_Table.Columns
            ' Same renaming as RefreshDataInternal, so the field layout built here keeps matching
            ' the columns of the table loaded later.
            Dim colName As String = FnetResources.ResourceHelper.GetString("Column_" & col.ColumnName)
            If String.Compare("Column_" & col.ColumnName, colName, True) = 0 Then
                colName = col.ColumnName
            End If
            Dim unitType As String = CType(Me.m_Table.Columns(col.Ordinal).ExtendedProperties.Item("UnitType"), String)
            If Not String.IsNullOrEmpty(unitType) Then
                colName = colName & vbCrLf & "(" & FlarenetFramework.XmlUtility.GetUnitString(unitType) & ")"
            End If
            col.ColumnName = colName
        Next

        ' create empty table with columns only
        m_Table = m_Table.Clone
        Me.xamDataGrid1.DataSource = m_Table.DefaultView
    End Sub


    ''' <summary>
    ''' Initialize the Grid
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub InitializeGrid(ByVal sender As Object, ByVal e As FieldLayoutInitializedEventArgs)
        CustomizeGrid(e.FieldLayout)
        RefreshData()
    End Sub

    ''' <summary>
    ''' reset cell edit style back to default
    ''' </summary>
    ''' <param name="cell"></param>
    ''' <remarks></remarks>
    Private Sub ResetToDefaultCellStyle(ByVal cell As Cell)
        cell.EditAsType = GetType(XamTextEditor)
        cell.EditorStyle = m_defaultStyle
    End Sub

    ''' <summary>
    ''' customizes the grid
    ''' </summary>
    ''' <param name="fieldLayout"></param>
    ''' <remarks></remarks>
    Private Sub CustomizeGrid(ByVal fieldLayout As FieldLayout)
        If Me.xamDataGrid1.FieldLayouts.Count > 0 Then
            Me.xamDataGrid1.AutoFit = True
            Me.xamDataGrid1.FieldSettings.LabelTextAlignment = TextAlignment.Center
            Me.xamDataGrid1.FieldSettings.DataValueChangedNotificationsActive = True
            Me.xamDataGrid1.FieldLayoutSettings.HighlightAlternateRecords = True
            Me.xamDataGrid1.FieldLayoutSettings.RecordSelectorLocation = RecordSelectorLocation.Default
            Me.xamDataGrid1.FieldSettings.CellClickAction = CellClickAction.EnterEditModeIfAllowed
            Me.xamDataGrid1.FieldLayoutSettings.AllowClipboardOperations = AllowClipboardOperations.Copy Or AllowClipboardOperations.Paste
            ' set ultrawingrid control's language as current culture.
            Me.xamDataGrid1.Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
            ' Numbers display in the current culture through Language, while keyboard input is
            ' switched to en-US.
            InputLanguageManager.Current.CurrentInputLanguage = CultureInfo.GetCultureInfo("en-US")

            fieldLayout.FieldSettings.LabelHeight = 60

            ' Keeps the first column visible during horizontal scrolling, and FixedFieldUIType
            ' None stops users from unpinning it.
            fieldLayout.Fields(0).FixedLocation = FixedFieldLocation.FixedToNearEdge
            Me.xamDataGrid1.FieldLayoutSettings.FixedFieldUIType = FixedFieldUIType.None
            BindComboBoxToColumns(fieldLayout)
            FormatCell(fieldLayout)

            ' Columns 2, 3, 29 and 31 to 37, plus every column from 38 to the end, are read-only
            ' and grayed. Enumerable.Range needs a non-negative count, so the table must have at
            ' least 38 columns. With 42 columns the range adds 38 through 41.
            Dim readOnlyColumns As New List(Of Integer)(New Integer() {2, 3, 29, 31, 32, 33, 34, 35, 36, 37})
            readOnlyColumns.AddRange(Enumerable.Range(38, Me.m_Table.Columns.Count - 38))
            readOnlyColumns.ForEach(Sub(columnIndex)
                                        fieldLayout.Fields(columnIndex).Settings.AllowEdit = False
                                        fieldLayout.Fields(columnIndex).Settings.EditorStyle = GrayoutStyle(fieldLayout.Fields(columnIndex).Settings.EditorStyle)
                                    End Sub
            )
        End If
    End Sub

    ''' <summary>
    ''' bind combo-boxes to field Layout and disable editing/reading of some fields
    ''' </summary>
    ''' <param name="fieldLayout">field Layout</param>
    ''' <remarks></remarks>
    Private Sub BindComboBoxToColumns(ByVal fieldLayout As FieldLayout)
        ' set fields edit style
        If m_DictionaryUOs.Count <> 0 Then
            ' The first unit operation is the reflection sample for all rows, so every row must
            ' expose the same property types under each DataKey. With no unit operations nothing
            ' here runs, including the Ignore combo set-up.
            Dim uo As FlarenetFramework.UnitOperationBase = Me.m_DictionaryUOs.Item(0)
            For Each col As DataColumn In Me.m_Table.Columns
                ' if UO is edittable
                Dim key As String = CType(col.ExtendedProperties.Item("DataKey"), String)
                If Not String.IsNullOrEmpty(key) Then
                    Dim pi As Reflection.PropertyInfo = GetPropertyInfo(key, uo)

                    ' if property exist
                    If pi IsNot Nothing Then
                        ' if the property supports enum type
                        If pi.PropertyType.IsEnum Then
                            ' get its values
                            Dim provider As ComboBoxItemsProvider = New ComboBoxItemsProvider
                            Dim allowableValues As List(Of String) = New List(Of String)()
                            For Each item As Object In [Enum].GetValues(pi.PropertyType)
                                ' The stored value is the enum member name and the displayed text
                                ' comes from EnumToString. The constraint accepts member names
                                ' only.
                                Dim dataItem As ComboBoxDataItem = New ComboBoxDataItem(item.ToString(), FlarenetFramework.Common.EnumToString(item))
                                provider.Items.Add(dataItem)
                                allowableValues.Add(item.ToString())
                            Next

                            Dim comboBoxTemplate As Style = New Style(GetType(XamComboEditor))

                            'Set ItemsProvider
                            Dim setter As Setter = New Setter(XamComboEditor.ItemsProviderProperty, provider)
                            comboBoxTemplate.Setters.Add(setter)

                            'Set ValueConstraint
                            Dim vc As ValueConstraint = New ValueConstraint
                            vc.SetValue(ValueConstraint.EnumerationProperty, allowableValues)
                            Dim s As Setter = New Setter(ValueEditor.ValueConstraintProperty, vc)
                            comboBoxTemplate.Setters.Add(s)
                            fieldLayout.Fields(col.Ordinal).Settings.EditorStyle = comboBoxTemplate
                        End If
                    Else
                        ' disable read only fields
                        fieldLayout.Fields(col.Ordinal).Settings.AllowEdit = False
                    End If
                End If
            Next

            ' set last column for ignore
            InitialIgnore(fieldLayout)
        End If
    End Sub

    ''' <summary>
    ''' Format numerical cells based on its Key and enumberation type in xml file.
    ''' </summary>
    ''' <param name="fieldLayout"> Instance of fieldLayout</param>
    ''' <remarks></remarks>
    Private Sub FormatCell(ByVal fieldLayout As FieldLayout)
        'set format for fields
        For Each field As Field In fieldLayout.Fields
            Dim dataType As Type = Nothing
            ' define the format
            If Me.m_Table.Columns(field.Name).ExtendedProperties("ColumnType") = 2 Then
                dataType = GetType(Double)
            ElseIf Me.m_Table.Columns(field.Name).ExtendedProperties("ColumnType") = 1 Then
                dataType = GetType(Integer)
            Else
                ' Only ColumnType 2 (double) and 1 (integer) columns are formatted; all others
                ' keep the default editor.
                Continue For
            End If

            ' apply the format to the cell
            Dim setterStyle As Style = New Style()
            Dim setter As Setter = New Setter()
            setter.Property = ValueEditor.FormatProperty

            Dim currentPropertyName As String = CType(Me.m_Table.Columns(field.Name).ExtendedProperties("DataKey"), String)
            ' Only the last segment of a dotted key is used for the format lookup, so
            ' "SrcData.TempCalc" looks up "TempCalc".
            If currentPropertyName.IndexOf(".") > 0 Then
                currentPropertyName = currentPropertyName.Substring(currentPropertyName.LastIndexOf(".") + 1)
            End If

            ' The format lookup falls back from ControlValve to ReliefValve to SourceData, and the
            ' first non-empty result wins.
            Dim format As String = FlarenetFramework.XmlUtility.GetFormat("ControlValve", currentPropertyName)

            ' Column 6 is only right-aligned as text and gets no numeric editor or format.
            If field.Index = 6 Then
                setterStyle.TargetType = GetType(XamTextEditor)
                setter = New Setter(Control.HorizontalContentAlignmentProperty, HorizontalAlignment.Right)
                setterStyle.Setters.Add(setter)
                setter = New Setter(XamTextEditor.TextAlignmentProperty, TextAlignment.Right)
                setterStyle.Setters.Add(setter)
                field.Settings.EditorStyle = setterStyle
            Else
                If String.IsNullOrEmpty(format) Then
                    format = FlarenetFramework.XmlUtility.GetFormat("ReliefValve", currentPropertyName)
                End If
                If String.IsNullOrEmpty(format) Then
                    format = FlarenetFramework.XmlUtility.GetFormat("SourceData", currentPropertyName)
                End If

                'check if the field is either pressure drop.
                If field.Index = 29 Then
                    If FlarenetFramework.FlarenetApplication.Instance.GetPreferences.ShowTotalPressure = FlarenetFramework.Common.en_PresDropType.STATIC_PRES_DROP Then
                        format = FlarenetFramework.XmlUtility.GetFormat("SourceData", "StaticPresDrop")
                    Else
                        format = FlarenetFramework.XmlUtility.GetFormat("SourceData", "TotalPresDrop")
                    End If
                End If

                setter.Value = format
                setterStyle.Setters.Add(setter)
                setter = New Setter()
                setter.Property = XamMaskedEditor.MaskProperty

                Dim digits As Integer
                If Not String.IsNullOrEmpty(format) AndAlso format.IndexOf("f") > -1 Then
                    ' A fixed or exponent format must be one letter followed by a digit count, or
                    ' CInt throws. For example, "f3" gives digits 3 and the mask "{double:-10.3}".
                    digits = CInt(format.Remove(0, 1))
                    setter.Value = "{double:-10." + CStr(digits) + "}"
                ElseIf Not String.IsNullOrEmpty(format) AndAlso format.IndexOf("e") > -1 Then
                    digits = CInt(format.Remove(0, 1))
                    setter.Value = "{double:-10." + CStr(digits) + "}"
                Else
                    ' Any other format string is used unchanged as the mask.
                    setter.Value = format
                End If

                setterStyle.Setters.Add(setter)

                'fix bug : allow double value to be zero
                setter = New Setter()
                setter.Property = XamMaskedEditor.PromptCharProperty
                setter.Value = CChar(vbNullString)
                setterStyle.Setters.Add(setter)

                setterStyle.TargetType = GetType(XamNumericEditor)
                field.Settings.EditAsType = dataType
                field.Settings.EditorType = GetType(XamNumericEditor)
                field.Settings.EditorStyle = setterStyle
            End If
        Next
    End Sub

    ''' <summary>
    ''' Gets Property Info
    ''' </summary>
    ''' <param name="propertyName">Name of Property</param>
    ''' <param name="sourceObject">Reference Object</param>
    ''' <returns>Returns Property Info</returns>
    ''' <remarks></remarks>
    Private Function GetPropertyInfo(ByVal propertyName As String, ByVal sourceObject As Object) As Reflection.PropertyInfo
        Dim pi As Reflection.PropertyInfo = Nothing

        ' For a dotted path, each segment is resolved on the runtime type of the previous
        ' segment's value, so the sample object needs non-null intermediate values. The returned
        ' PropertyInfo belongs to the last segment.
        If propertyName.Contains(".") Then
            Dim currentSourceObject As Object = sourceObject
            Dim currentPropertyValue As Object = Nothing
            Dim index As Integer

            Dim properties() As String = propertyName.Split(New Char() {"."c})
            While index < properties.Length
                If currentSourceObject IsNot Nothing Then
                    pi = currentSourceObject.[GetType]().GetProperty(properties(index))
                    If pi IsNot Nothing AndAlso pi.CanRead Then
                        currentPropertyValue = pi.GetValue(currentSourceObject, Nothing)
                    End If
                End If
                index += 1
                If index < properties.Length Then
                    currentSourceObject = currentPropertyValue
                End If
            End While
        Else
            pi = sourceObject.[GetType]().GetProperty(propertyName)
        End If
        Return pi
    End Function

    ''' <summary>
    ''' Initial Ignore data for the last column
    ''' </summary>
    ''' <param name="fieldLayout">field Layout</param>
    ''' <remarks></remarks>
    Private Sub InitialIgnore(ByVal fieldLayout As FieldLayout)
        Dim ignoreDataProvider As ComboBoxItemsProvider = New ComboBoxItemsProvider
        Dim allowableValues As List(Of String) = New List(Of String)
        ' Items hold Boolean values shown as YES and NO, while the constraint lists "True" and
        ' "False" as text.
        Dim ignoreItemTrue As ComboBoxDataItem = New ComboBoxDataItem(True, FlarenetFramework.Common.en_YesNo.YES.ToString())
        allowableValues.Add("True")
        ignoreDataProvider.Items.Add(ignoreItemTrue)
        Dim ignoreItemFalse As ComboBoxDataItem = New ComboBoxDataItem(False, FlarenetFramework.Common.en_YesNo.NO.ToString())
        allowableValues.Add("False")
        ignoreDataProvider.Items.Add(ignoreItemFalse)

        Dim boolComboBoxTemplate As Style = New Style(GetType(XamComboEditor))

        'Set ItemsProvider
        Dim setter As Setter = New Setter(XamComboEditor.ItemsProviderProperty, ignoreDataProvider)
        boolComboBoxTemplate.Setters.Add(setter)

        'Set ValueConstraint
        Dim vc As ValueConstraint = New ValueConstraint
        vc.SetValue(ValueConstraint.EnumerationProperty, allowableValues)
        Dim s As Setter = New Setter(ValueEditor.ValueConstraintProperty, vc)
        boolComboBoxTemplate.Setters.Add(s)
        ' Field 4 is the Ignore column.
        fieldLayout.Fields(4).Settings.EditorStyle = boolComboBoxTemplate
    End Sub
#End Region

#Region "schedule related functions"
    ''' <summary>
    ''' Loads all of diameter infos from DiametersInfo.xml file.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadDiametersInfo()
        ' Keys: 0 is carbon steel table sizes, 1 stainless steel table sizes, 2 carbon steel pipe
        ' class and 3 stainless steel pipe class. GetDiameterSourcesID maps to these.
        _NominalDiameterDict = New Dictionary(Of Integer, IEnumerable(Of String))

        Dim nominalInfosDataset As DataSet = PipeDataService.GetNominalInfoFromNominalDataset()

        ' The source collections are fixed when this runs, but the filtering and sorting repeat on
        ' every enumeration. RefreshScheduleOptions rebuilds them.
        _AllPipeSizes = (From p As FlarenetFramework.PipeSizeInfo In FlarenetFramework.FlarenetApplication.Instance.CurrentCase.PipeSizes.AllPipeSizes Where p IsNot Nothing)
        _PipeSizeInfos = (From p In FlarenetFramework.FlarenetApplication.Instance.CurrentCase.PipeSizes.PipeClassList Where p.Value IsNot Nothing).Select(Function(p) p.Value).OrderBy(Function(p) p.Nominal, New NominalComparer())

        ' add Carbon Steel list
        Dim NominalDiameterList As List(Of String) = nominalInfosDataset.Tables(0).Rows.Cast(Of DataRow).Select(Function(p) p(0)).Cast(Of String)().OrderBy(Function(p) p, New NominalComparer()).ToList()
        ' "-" at the top of the table-based lists means no nominal size. With it, the schedule
        ' list is just "-" and the ID stays editable.
        NominalDiameterList.Insert(0, "-")
        _NominalDiameterDict.Add(0, NominalDiameterList)

        ' add Stainless Steel list
        NominalDiameterList = nominalInfosDataset.Tables(1).Rows.Cast(Of DataRow).Select(Function(p) p(0)).Cast(Of String)().OrderBy(Function(p) p, New NominalComparer()).ToList()
        NominalDiameterList.Insert(0, "-")
        _NominalDiameterDict.Add(1, NominalDiameterList)

        ' add Carbon Steel pipeclass list
        _NominalDiameterDict.Add(2, (From p In _PipeSizeInfos Where p.Material = FlarenetFramework.Common.en_Material.CarbonSteel Select p.Nominal))

        ' add Stainless Steel pipeclass list
        _NominalDiameterDict.Add(3, (From p In _PipeSizeInfos Where p.Material = FlarenetFramework.Common.en_Material.StainlessSteel Select p.Nominal))
    End Sub

    ''' <summary>
    ''' Reinitializes all of the ScheduleInfos (usePipeClass / material / nominal / schedule) and refresh the record
    ''' </summary>
    ''' <param name="record">The data record</param>
    ''' <remarks></remarks>
    Private Sub ReInitializeScheduleInfos(ByVal record As DataRecord)
        Dim material As FlarenetFramework.Common.en_Material
        Dim diameter As String = Nothing
        Dim schedule As String = Nothing
        Dim usePipeClass As Boolean
        TryGetScheduleParams(record, material, diameter, schedule, usePipeClass)

        ' Rebuilds the per-cell combo lists without changing stored values, unlike
        ' ResetAllScheduleInfos.
        Dim diameterSources As IEnumerable(Of String) = RefreshNominalDiameter(diameter, usePipeClass, material, record)
        SetIsIDReadonly(diameter, record)

        Dim scheduleSources As IEnumerable(Of String) = RefreshSchedule(diameter, usePipeClass, material, record)

        If usePipeClass Then
            ' With a pipe class, the schedule cell shows the first schedule for the nominal. This
            ' only sets the cell and does not write to the unit operation.
            record.Cells(24).Value = scheduleSources.FirstOrDefault()
        End If
    End Sub

    ''' <summary>
    ''' Resets all of the ScheduleInfos (material / nominal / schedule) for a record
    ''' </summary>
    ''' <param name="record">The data record</param>
    ''' <remarks></remarks>
    Private Sub ResetAllScheduleInfos(ByVal record As DataRecord)
        Dim material As FlarenetFramework.Common.en_Material
        Dim diameter As String = Nothing
        Dim schedule As String = Nothing
        Dim usePipeClass As Boolean
        TryGetScheduleParams(record, material, diameter, schedule, usePipeClass)

        ' Roughness depends on the material alone and is written to the cell only.
        SetRoughness(material, record)

        Dim diameterSources As IEnumerable(Of String) = RefreshNominalDiameter(diameter, usePipeClass, material, record)
        ' ResetNominalDiameter and ResetSchedule take their value ByRef. A replaced nominal
        ' therefore feeds the schedule list, and a replaced schedule feeds the ID lookup. For
        ' example, switching a row to stainless steel when its nominal is missing from that list
        ' picks the list's first entry, which is "-" for table-based lists.
        ResetNominalDiameter(diameter, diameterSources, record)
        SetIsIDReadonly(diameter, record)

        Dim scheduleSources As IEnumerable(Of String) = RefreshSchedule(diameter, usePipeClass, material, record)
        ResetSchedule(schedule, scheduleSources, record)
        RefreshID(diameter, schedule, record, usePipeClass, material)
    End Sub

    ''' <summary>
    '''  set roughness based on the material of the orifice. if material is Carbon Steel, set roughness to CsRoughness and vice versa
    ''' </summary>
    ''' <param name="material"></param>
    ''' <param name="record"></param>
    ''' <remarks></remarks>
    Private Sub SetRoughness(ByVal material As FlarenetFramework.Common.en_Material, ByVal record As DataRecord)
        Dim rougheCell As Cell = record.Cells(22)
        If material = FlarenetFramework.Common.en_Material.CarbonSteel Then
            rougheCell.Value = FlarenetFramework.FlarenetApplication.Instance.GetPreferences.DefaultCsRoughness.ToString()
        Else
            rougheCell.Value = FlarenetFramework.FlarenetApplication.Instance.GetPreferences.DefaultSsRoughness.ToString()
        End If
    End Sub


    ''' <summary>
    ''' Handles the 'Ignore' value changed.
    ''' When a value is changed, sets the selected column's values to the new value.
    ''' </summary>
    ''' <param name="record">The data record</param>
    ''' <remarks></remarks>
    Private Sub OnUOIgnoredSelectionChanged(ByVal record As DataRecord)
        Dim iRow As Integer = record.DataItemIndex
        Dim iCol As Integer = 4
        Dim value As Object = record.Cells(4).Value
        UpdateUOIgnoredSelectionValue(iRow, iCol, value)
    End Sub

    ''' <summary>
    ''' Handles the 'DiameterNominal' value changed.
    ''' When a value is changed, sets the selected column's values to the new value.
    ''' </summary>
    ''' <param name="record">The data record</param>
    ''' <remarks></remarks>
    Private Sub OnNominalDiameterSelectionChanged(ByVal record As DataRecord)
        Dim material As FlarenetFramework.Common.en_Material
        Dim diameter As String = Nothing
        Dim schedule As String = Nothing
        Dim usePipeClass As Boolean
        TryGetScheduleParams(record, material, diameter, schedule, usePipeClass)

        ' refresh schedule sources and set exist value to the first item if cannot find it
        SetIsIDReadonly(diameter, record)
        Dim scheduleSources As IEnumerable(Of String) = RefreshSchedule(diameter, usePipeClass, material, record)
        ResetSchedule(schedule, scheduleSources, record)
        RefreshID(diameter, schedule, record, usePipeClass, material)
    End Sub

    ''' <summary>
    ''' Handles the 'Schedule' value changed.
    ''' When a value is changed, sets the selected column's values to the new value.
    ''' </summary>
    ''' <param name="record">The data record</param>
    ''' <remarks></remarks>
    Private Sub OnScheduleSelectionChanged(ByVal record As DataRecord)
        Dim material As FlarenetFramework.Common.en_Material
        Dim diameter As String = Nothing
        Dim schedule As String = Nothing
        Dim usePipeClass As Boolean
        TryGetScheduleParams(record, material, diameter, schedule, usePipeClass)

        ' update internal diameter value
        RefreshID(diameter, schedule, record, usePipeClass, material)
    End Sub

    ''' <summary>
    ''' Handles the 'OrificeCode' value changed.
    ''' When a value is changed, sets the selected column's values to the new value.
    ''' </summary>
    ''' <param name="record">The data record</param>
    ''' <remarks></remarks>
    Private Sub OnOrificeCodeSelectionChanged(ByVal record As DataRecord)
        RefreshOrificeArea(record)
    End Sub

    ''' <summary>
    ''' Gets all schedule params of the record
    ''' </summary>
    ''' <param name="record">The data record</param>
    ''' <param name="material">The material</param>
    ''' <param name="diameter">The diameter</param>
    ''' <param name="schedule">The schedule</param>
    ''' <param name="usePipeClass">Boolean indicate whether use pipe class</param>
    ''' <remarks></remarks>
    Private Sub TryGetScheduleParams(ByVal record As DataRecord, ByRef material As FlarenetFramework.Common.en_Material, ByRef diameter As String, ByRef schedule As String, ByRef usePipeClass As Boolean)
        ' A DBNull nominal or schedule becomes Nothing.
        material = GetMaterial(CType(record.Cells(21).Value, String))
        Dim diameterObject As Object = record.Cells(23).Value
        diameter = IIf(diameterObject Is DBNull.Value, Nothing, diameterObject.ToString())
        Dim scheduleObject As Object = record.Cells(24).Value
        schedule = IIf(scheduleObject Is DBNull.Value, Nothing, scheduleObject.ToString())
        usePipeClass = GetIsUsePipeClass(CType(record.Cells(26).Value, String))
    End Sub

    ''' <summary>
    ''' Refreshes nominal diameter list
    ''' </summary>
    ''' <param name="diameter">The diameter</param>
    ''' <param name="usePipeClass">Boolean indicate whether use pipe class</param>
    ''' <param name="material">The material</param>
    ''' <param name="record">The data record</param>
    ''' <returns>The nominal diameter source</returns>
    ''' <remarks></remarks>
    Private Function RefreshNominalDiameter(ByVal diameter As String, ByVal usePipeClass As Boolean, ByVal material As FlarenetFramework.Common.en_Material, ByVal record As DataRecord) As IEnumerable(Of String)
        Dim diameterSources As IEnumerable(Of String) = _NominalDiameterDict.Item(GetDiameterSourcesID(usePipeClass, material))

        Dim diameterComboListProvider As ComboBoxItemsProvider = New ComboBoxItemsProvider()
        diameterComboListProvider.ItemsSource = diameterSources
        Dim diameterComboBoxStyle As Style = New Style(GetType(XamComboEditor))
        Dim setter As Setter = New Setter(XamComboEditor.ItemsProviderProperty, diameterComboListProvider)
        diameterComboBoxStyle.Setters.Add(setter)

        Dim allowableValues As ValueConstraint = New ValueConstraint()
        allowableValues.SetValue(ValueConstraint.EnumerationProperty, diameterSources)
        Dim setterValueConstraint As Setter = New Setter(ValueEditor.ValueConstraintProperty, allowableValues)
        diameterComboBoxStyle.Setters.Add(setterValueConstraint)

        record.Cells(23).EditorStyle = diameterComboBoxStyle

        Return diameterSources
    End Function

    ''' <summary>
    ''' Resets nominal diameter for a record
    ''' </summary>
    ''' <param name="diameter">The diameter</param>
    ''' <param name="diameterSources">The nominal diameter source</param>
    ''' <param name="record">The data record</param>
    ''' <remarks></remarks>
    Private Sub ResetNominalDiameter(ByRef diameter As String, ByVal diameterSources As IEnumerable(Of String), ByVal record As DataRecord)
        Const iCol As Integer = 23
        Dim diameterCell As Cell = record.Cells(iCol)

        'Reset existing diameter value to the first item if cannot find it
        If Not diameterSources.Contains(diameter) Then
            diameter = diameterSources.FirstOrDefault()
            diameterCell.Value = diameter
            UpdateValue(record.DataItemIndex, iCol, diameter)
        End If
    End Sub

    ''' <summary>
    ''' Refreshes schedule list
    ''' </summary>
    ''' <param name="diameter">The diameter</param>
    ''' <param name="usePipeClass">Boolean indicate whether use pipe class</param>
    ''' <param name="material">The material</param>
    ''' <param name="record">The data record</param>
    ''' <returns>The schedule source</returns>
    ''' <remarks></remarks>
    Private Function RefreshSchedule(ByVal diameter As String, ByVal usePipeClass As Boolean, ByVal material As FlarenetFramework.Common.en_Material, ByVal record As DataRecord) As IEnumerable(Of String)
        Dim scheduleSources As IEnumerable(Of String) = GetScheduleSources(diameter, usePipeClass, material)
        Dim scheduleStrList = New List(Of String)

        ' The constraint gets a materialized copy, while the provider keeps the deferred sequence.
        For Each scheduleItem As String In scheduleSources
            scheduleStrList.Add(scheduleItem.ToString())
        Next

        Dim scheduleComboListProvider = New ComboBoxItemsProvider()
        scheduleComboListProvider.ItemsSource = scheduleSources
        Dim scheduleComboBoxStyle = New Style(GetType(XamComboEditor))
        Dim setter = New Setter(XamComboEditor.ItemsProviderProperty, scheduleComboListProvider)
        scheduleComboBoxStyle.Setters.Add(setter)

        Dim allowableValues = New ValueConstraint()
        allowableValues.SetValue(ValueConstraint.EnumerationProperty, scheduleStrList)
        Dim setterValueConstraint = New Setter(ValueEditor.ValueConstraintProperty, allowableValues)
        scheduleComboBoxStyle.Setters.Add(setterValueConstraint)

        record.Cells(24).EditorStyle = scheduleComboBoxStyle

        Return scheduleSources
    End Function

    ''' <summary>
    ''' Resets schedule for a record
    ''' </summary>
    ''' <param name="schedule">The schedule</param>
    ''' <param name="scheduleSources">The schedule source</param>
    ''' <param name="record">The data record</param>
    ''' <remarks></remarks>
    Private Sub ResetSchedule(ByRef schedule As String, ByVal scheduleSources As IEnumerable(Of String), ByVal record As DataRecord)
        Const iCol As Integer = 24
        Dim scheduleCell As Cell = record.Cells(iCol)

        'Reset existing schedule value to the first item if cannot find it
        If Not scheduleSources.Contains(schedule) Then
            schedule = scheduleSources.FirstOrDefault()
            scheduleCell.Value = schedule
            UpdateValue(record.DataItemIndex, iCol, schedule)
        End If
    End Sub

    ''' <summary>
    ''' Refreshes internal diameter
    ''' </summary>
    ''' <param name="diameter">The diameter</param>
    ''' <param name="schedule">The schedule</param>
    ''' <param name="record">The data record</param>
    ''' <param name="usePipeClass">Boolean indicate whether use pipe class</param>
    ''' <param name="material">The material</param>
    ''' <remarks></remarks>
    Private Sub RefreshID(ByVal diameter As String, ByVal schedule As String, ByVal record As DataRecord, ByVal usePipeClass As Boolean, ByVal material As FlarenetFramework.Common.en_Material)
        Dim iRow As Integer = record.DataItemIndex
        Dim internalDiameter As String = GetInternalDiameter(diameter, schedule, usePipeClass, material)
        ' When no pipe size matches (for example with nominal "-"), the ID is left as it is, so a
        ' user-typed ID survives.
        If internalDiameter IsNot Nothing Then
            Const iCol As Integer = 25
            record.Cells(iCol).Value = internalDiameter
            UpdateValue(iRow, iCol, internalDiameter)
        End If
    End Sub

    ''' <summary>
    ''' Refresh Orifice Area
    ''' </summary>
    ''' <param name="record"></param>
    ''' <remarks></remarks>
    Private Sub RefreshOrificeArea(ByVal record As DataRecord)
        Dim iRow As Integer = record.DataItemIndex
        ' The orifice code is trimmed and upper-cased. The SI area is converted to current units
        ' and written to column 15 on the unit operation only; the grid cell refreshes when
        ' EditModeEnded reloads the row.
        Dim siOrificeArea As Double = SizingCorrelation.Correlation.OrificeAreaFromCode(CType(record.Cells(16).Value, String).Trim.ToUpper)
        Dim unit As FlarenetFramework.Common.en_Units = FlarenetFramework.FlarenetApplication.Instance.CurrentCase.GetCurrentUnit()
        UpdateValue(iRow, 15, GetValueFromInternalToCurrent(siOrificeArea, FlarenetFramework.Common.en_UnitEnum.ORIFICE_AREA, unit))
    End Sub

    ''' <summary>
    ''' Sets the ID readonly type based on the nominal diameter. If the diameter is blank then ID not readonly.
    ''' </summary>
    ''' <param name="diameter">The diameter</param>
    ''' <param name="record">The data record</param>
    ''' <remarks></remarks>
    Private Sub SetIsIDReadonly(ByVal diameter As String, ByVal record As DataRecord)
        ' edit the ID value.
        Dim isReadonly As Object = IIf(diameter = "-", False, True)
        Dim idCell As Cell = record.Cells(25)

        Dim idStyle As Style = idCell.Field.Settings.EditorStyle
        Dim setIDStyle As Style = New Style(GetType(XamNumericEditor))
        Dim idSetter As Setter = New Setter(ValueEditor.IsReadOnlyProperty, isReadonly)
        setIDStyle.Setters.Add(idSetter)
        ' Based on the field style so the numeric format and mask still apply.
        setIDStyle.BasedOn = idStyle
        idCell.EditorStyle = setIDStyle
    End Sub

    ''' <summary>
    ''' Gets the rounded internal diameter from XML pipe data
    ''' </summary>
    ''' <param name="diameter">The diameter</param>
    ''' <param name="schedule">The schedule</param>
    ''' <param name="material">The material</param>
    ''' <param name="usePipeClass">The usePipeClass</param>
    ''' <returns>Internal diameter value</returns>
    ''' <remarks></remarks>
    Private Function GetInternalDiameter(ByVal diameter As String, ByVal schedule As String, ByVal usePipeClass As Boolean, ByVal material As FlarenetFramework.Common.en_Material) As String
        Dim pipeSizeInfo As FlarenetFramework.PipeSizeInfo
        If usePipeClass Then
            pipeSizeInfo = _PipeSizeInfos.FirstOrDefault(Function(p) p.Material = material AndAlso p.Nominal = diameter AndAlso p.Schedule = schedule)
        Else
            pipeSizeInfo = _AllPipeSizes.FirstOrDefault(Function(p) p.Material = material And p.Nominal = diameter AndAlso p.Schedule = schedule)
        End If

        Return If(pipeSizeInfo IsNot Nothing, GetFormatedInternalDiameter(pipeSizeInfo.InternalDiameter.Value), Nothing)
    End Function

    ''' <summary>
    ''' Gets the formated internal diameter
    ''' </summary>
    ''' <param name="value">The internal diameter value</param>
    ''' <returns>The formated internal diameter string</returns>
    ''' <remarks></remarks>
    Private Function GetFormatedInternalDiameter(ByVal value As Double) As String
        ' Formatted in the current culture; with format "f2", 102.26 gives "102.26".
        Return String.Format("{0:" & FlarenetFramework.XmlUtility.GetFormat("Pipe", "InternalDiameter") & "}", value)
    End Function

    ''' <summary>
    ''' Gets the schedule sources base on usePipeClass value
    ''' </summary>
    ''' <param name="diameter">The diameter</param>
    ''' <param name="usePipeClass">The usePipeClass</param>
    ''' <param name="material">The material</param>
    ''' <returns>Schedule source</returns>
    ''' <remarks></remarks>
    Private Function GetScheduleSources(ByVal diameter As String, ByVal usePipeClass As Boolean, ByVal material As FlarenetFramework.Common.en_Material) As IEnumerable(Of String)
        Dim schedules As IEnumerable(Of String)
        If usePipeClass Then
            schedules = _PipeSizeInfos.Where(Function(p) p.Material = material AndAlso p.Nominal = diameter).Select(Function(p) p.Schedule)
        Else
            ' Outside pipe class mode, "-" is the only schedule for the "-" nominal.
            If diameter = "-" Then
                schedules = New List(Of String) From {"-"}
            Else
                schedules = _AllPipeSizes.Where(Function(p) p.Material = material And p.Nominal = diameter).Select(Function(p) p.Schedule)
            End If
        End If
        Return schedules
    End Function

    ''' <summary>
    ''' gets the index of _NominalDiameterDict, which ables us to collect nominal diameter Ex: 0 for nominal list of Carbon Steel of 1 for stainless steel. 
    ''' </summary>
    ''' <param name="usePipeClass">Boolean indicate whether use pipe class</param>
    ''' <param name="material">The material</param>
    ''' <returns>The DiameterSources ID</returns>
    ''' <remarks></remarks>
    Private Function GetDiameterSourcesID(ByVal usePipeClass As Boolean, ByVal material As FlarenetFramework.Common.en_Material) As Integer
        ' Any material other than the two steels leaves the ID at 0, the carbon steel table list.
        Dim diameterSourcesID As Integer
        If usePipeClass Then
            If material = FlarenetFramework.Common.en_Material.CarbonSteel Then
                diameterSourcesID = 2
            ElseIf material = FlarenetFramework.Common.en_Material.StainlessSteel Then
                diameterSourcesID = 3
            End If
        Else
            If material = FlarenetFramework.Common.en_Material.CarbonSteel Then
                diameterSourcesID = 0
            ElseIf material = FlarenetFramework.Common.en_Material.StainlessSteel Then
                diameterSourcesID = 1
            End If
        End If
        Return diameterSourcesID
    End Function

    ''' <summary>
    ''' Gets the usePipeClass value which is converted from Yes No
    ''' </summary>
    ''' <param name="yesno">The YesNo string</param>
    ''' <returns>Boolean indicate whether use pipe class
    ''' </returns>
    ''' <remarks></remarks>
    Private Function GetIsUsePipeClass(ByVal yesno As String) As Boolean
        ' Only the exact YES name counts; Nothing or any other text means no pipe class.
        Return IIf(yesno = FlarenetFramework.Common.en_YesNo.YES.ToString, True, False)
    End Function

    ''' <summary>
    ''' Gets the material value in enum
    ''' </summary>
    ''' <param name="materialString">The material string</param>
    ''' <returns>The material as en_Material type</returns>
    ''' <remarks></remarks>
    Private Function GetMaterial(ByVal materialString As String) As FlarenetFramework.Common.en_Material
        Select Case materialString
            ' Accepts the resource text, the enum name and the EnumToString text, since a cell may
            ' hold any of them. Anything else throws.
            Case FnetResources.Resources.Material_Carbon_Steel, FlarenetFramework.Common.en_Material.CarbonSteel.ToString(), FlarenetFramework.Common.EnumToString(FlarenetFramework.Common.en_Material.CarbonSteel)
                Return FlarenetFramework.Common.en_Material.CarbonSteel
            Case FnetResources.Resources.Material_Stainless_Steel, FlarenetFramework.Common.en_Material.StainlessSteel.ToString(), FlarenetFramework.Common.EnumToString(FlarenetFramework.Common.en_Material.StainlessSteel)
                Return FlarenetFramework.Common.en_Material.StainlessSteel
            Case Else
                Throw New Exception("Unknown Material!")
        End Select
    End Function
#End Region

#Region "Event Handlers"
    ''' <summary>
    ''' Handles the 'double-clicked' events
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub OnRecordSelectorDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim hitObject As DependencyObject = CType(e.OriginalSource, DependencyObject)
        If hitObject Is Nothing Then
            Return
        End If
        Dim recordPresenter As DataRecordPresenter = CType(Infragistics.Windows.Utilities.GetAncestorFromType(hitObject, GetType(DataRecordPresenter), True), DataRecordPresenter)
        Dim grid As DataPresenterBase = CType(sender, XamDataGrid)
        ' Double-clicks outside a data record, such as on headers, are ignored, and the editor
        ' opens only when the grid has an active record.
        If recordPresenter IsNot Nothing AndAlso recordPresenter.Record IsNot Nothing AndAlso recordPresenter.Record.Index >= 0 AndAlso grid.ActiveRecord IsNot Nothing Then
            OpenUnitOperationEditor()
        End If
    End Sub

    ''' <summary>
    ''' Processes the data in a combo-box when it's selected/unselected.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub OnDropDownClosed(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' the select events of the combo-box.
        Dim combo As XamComboEditor = CType(e.OriginalSource, XamComboEditor)
        If combo.SelectedItem Is Nothing Then
            ' When typed text did not select an item, the item whose text matches it with spaces
            ' removed is selected, so "CarbonSteel" selects "Carbon Steel".
            For Each item As Object In combo.ItemsProvider.Items
                If Replace(item.ToString, " ", "") = combo.Text.Replace(" ", "") Then
                    combo.SelectedItem = item
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Processes the data in a combo-box when it's selected/unselected.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub OnValueChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Object))
        ' the select events of the combo-box.
        If CType(sender, XamDataGrid).ActiveCell IsNot Nothing Then
            ' A value changed outside edit mode is pushed through a start and an accepted end of
            ' edit mode. This makes the EditModeEnding validation and the EditModeEnded write-back
            ' run for it too.
            If Not CType(sender, XamDataGrid).ActiveCell.IsInEditMode Then
                e.OriginalSource.StartEditMode()
                e.OriginalSource.EndEditMode(True, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles the EditModeEnded event when the user changes a cell value.
    ''' It updates the value to DB and to the selected UOs.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub xamDataGrid1_EditModeEnded(ByVal sender As Object, ByVal e As EditModeEndedEventArgs)
        ' this event will be called by itself.  
        ' so do nothing if the index is not valid.
        If e.Cell.Record.DataItemIndex = -1 Then
            Return
        End If

        ' Gets row and column index.        
        ' Gets row and column index and new value.        
        Dim iRow As Integer = e.Cell.Record.DataItemIndex
        Dim iCol As Integer = e.Cell.Field.Index
        Dim Value As Object = e.Editor.Value

        'Gets current Unit Operation.
        Dim uo As FlarenetFramework.UnitOperationBase = Me.m_DictionaryUOs.Item(iRow)


        ' update combo-box values 
        If TypeOf e.Editor Is XamComboEditor Then
            ' Material is stored as the enum name, whatever text the cell shows.
            If iCol = 21 Then 'Ignore.(Material)   
                Value = GetMaterial(CType(e.Cell.Value, String)).ToString
            End If
            ' Dependent columns are reset and written before the edited column's own value is set
            ' on the unit operation.
            If iCol = 21 OrElse iCol = 26 Then 'UsePipeClass/Material.
                ResetAllScheduleInfos(e.Cell.Record)
            ElseIf iCol = 23 Then 'DiameterNominal.
                OnNominalDiameterSelectionChanged(e.Cell.Record)
            ElseIf iCol = 24 Then 'Schedule
                OnScheduleSelectionChanged(e.Cell.Record)
            ElseIf iCol = 4 Then 'Ignore
                OnUOIgnoredSelectionChanged(e.Cell.Record)
            ElseIf iCol = 16 Then ' OrificeCode
                OnOrificeCodeSelectionChanged(e.Cell.Record)
            End If

            ' gets the data key of the column
            Dim dataKey As String = CType(Me.m_Table.Columns(iCol).ExtendedProperties("DataKey"), String)
            ' checks if it's an updatable column
            If Not String.IsNullOrEmpty(dataKey) Then
                ' set the new value
                uo.SetPropertyValue(dataKey, Value)

                If dataKey = "Ignore" Then
                    Dim rec As DataRecord = e.Cell.Record
                    If CStr(e.Cell.Value) = "True" Then
                        GrayoutRecord(rec)
                    Else
                        RestoreBlackRecord(rec)
                    End If
                End If
                ' raise the event of node updated
                RaiseEvent NodeUpdatedFromGrid(Me)

                'update bClean flag of the scenario of the current case.
                FlarenetFramework.FlarenetApplication.Instance.CurrentCase.ScenManager.SetDirtyStatus(True)
            End If
        End If

        'Update source data to database.
        CType(uo, FlarenetFramework.SourceBase).UpdateValues()

        ' reload the record
        ReloadRow(iRow)
    End Sub

    ''' <summary>
    ''' Handles the grid EditModeEnding event/
    ''' it's used to validate the value.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub xamDataGrid1_EditModeEnding(ByVal sender As Object, ByVal e As EditModeEndingEventArgs)
        ' this event will be called by itself.  
        ' so do nothing if the index is not valid.
        If e.Cell.Record.DataItemIndex = -1 Then
            Return
        End If

        ' the select events of the combo-box.
        If e.Editor.GetType().Equals(GetType(XamComboEditor)) Then
            If e.Cell.Field.Index = 26 Then
                Dim usePipeClass As Boolean = GetIsUsePipeClass(CType(e.Editor.Value, String))
                If usePipeClass Then
                    Dim material As FlarenetFramework.Common.en_Material = GetMaterial(CType(e.Cell.Record.Cells(21).Value, String))

                    ' Count runs the deferred pipe class query. Choosing YES is refused when the
                    ' row's material has no pipe class nominals.
                    If _NominalDiameterDict(GetDiameterSourcesID(usePipeClass, material)).Count <= 0 Then
                        MessageBox.Show(ResourcesMessage.Message_Incomplete_PipeClass)
                        e.AcceptChanges = False
                        Return
                    End If
                End If
            End If
        Else
            'Gets row and column index and new value.        
            Dim iRow As Integer = e.Cell.Record.DataItemIndex
            Dim iCol As Integer = e.Cell.Field.Index
            Dim Value As Object = e.Editor.Value

            'Gets current Unit Operation.
            Dim uo As FlarenetFramework.UnitOperationBase = Me.m_DictionaryUOs.Item(iRow)

            ' gets the data key of the column
            Dim dataKey As String = CType(Me.m_Table.Columns(iCol).ExtendedProperties("DataKey"), String)
            ' checks if it's an updatable column
            Dim ValidateInfo As String = uo.ValidateForView(dataKey, Value, 0)
            ' An empty result means the value is valid. Any text rejects the edit, and nothing is
            ' written to the unit operation.
            If String.IsNullOrEmpty(ValidateInfo) Then
                ' set the new value to the class
                ' set the new value
                uo.SetPropertyValue(dataKey, Value)

                ' TempCalc and OutletTemperature are kept equal.
                If dataKey = "SrcData.TempCalc" Then
                    ' The outlet temperature get value the same field TempCalc
                    uo.SetPropertyValue("SrcData.OutletTemperature", Value)
                End If

                ' raise the event of node updated
                RaiseEvent NodeUpdatedFromGrid(Me)

                ' in case of Inlet Temp has been changed, update the InletTemp OutletTemp value with the NOZZLE_UP, DOWN or NONE type to the gird
                If dataKey = "SrcData.InletTemp" Then
                    Dim inletTempSign As String = String.Empty
                    Select Case CType(uo, FlarenetFramework.SourceBase).SrcData.InletTempSpec
                        Case FlarenetFramework.Common.en_TemperatureSpec.NOZZLE_UP
                            inletTempSign = " (+)"
                        Case FlarenetFramework.Common.en_TemperatureSpec.NOZZLE_DOWN
                            inletTempSign = " (-)"
                    End Select

                    Dim formatString As String = FlarenetFramework.XmlUtility.GetFormat("SourceData", FnetResources.ResourcesProperty.Property_InletTemp)
                    ' The editor value is parsed in the current culture, then shown with the
                    ' InletTemp format and a sign suffix. For example, 35 with format "f1" and
                    ' NOZZLE_UP gives "35.0 (+)"; other specs get no suffix.
                    Dim temp As Double = Double.Parse(Value.ToString())
                    e.Editor.Value = temp.ToString(formatString, CultureInfo.CurrentCulture) + inletTempSign

                End If
                e.AcceptChanges = True
            Else
                e.AcceptChanges = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reloads a row in Grid from database.
    ''' </summary>
    ''' <param name="iRow">Index of the row to be reloaded.</param>
    ''' <remarks></remarks>
    Private Sub ReloadRow(ByVal iRow As Integer)
        'Gets current Unit Operation.
        Dim uo As FlarenetFramework.UnitOperationBase = Me.m_DictionaryUOs.Item(iRow)

        'Gets data.
        Dim r As FlarenetFramework.RetrieveData = New FlarenetFramework.RetrieveData()
        Dim dtNew As DataTable = r.GetSourceDataTable(uo)

        Dim colCount As Integer = Me.m_Table.Columns.Count

        Dim row As DataRow = m_Table.Rows(iRow)
        ' The retrieved table has one row whose columns match m_Table by position, and copying
        ' stops at m_Table's column count.
        Dim newRow As DataRow = dtNew.Rows(0)
        For i As Integer = 0 To colCount - 1
            row.Item(i) = newRow.Item(i)
        Next
    End Sub

    ''' <summary>
    ''' Updates value of the cell to database.
    ''' Returns error if there is.
    ''' </summary>
    ''' <param name="iRow">Index of the current row.</param>
    ''' <param name="iCol">Index of the current column.</param>
    ''' <param name="newValue">The new Value of the cell.</param>
    ''' <remarks></remarks>
    Private Sub UpdateValue(ByVal iRow As Integer, ByVal iCol As Integer, ByVal newValue As Object)
        'Gets current Unit Operation.
        Dim uo As FlarenetFramework.UnitOperationBase = Me.m_DictionaryUOs.Item(iRow)

        ' gets the data key of the column
        Dim dataKey As String = CType(Me.m_Table.Columns(iCol).ExtendedProperties("DataKey"), String)
        ' checks if it's an updatable column
        If Not String.IsNullOrEmpty(dataKey) Then
            'Sets the new value of cell to dataTable.
            uo.SetPropertyValue(dataKey, newValue)

            ' raise the event of node updated
            RaiseEvent NodeUpdatedFromGrid(Me)
        End If
    End Sub

    ''' <summary>
    ''' Updates value of the cell to database.
    ''' raise the event 
    ''' </summary>
    ''' <param name="iRow">Index of the current row.</param>
    ''' <param name="iCol">Index of the current column.</param>
    ''' <param name="newValue">The new Value of the cell.</param>
    ''' <remarks></remarks>
    Private Sub UpdateUOIgnoredSelectionValue(ByVal iRow As Integer, ByVal iCol As Integer, ByVal newValue As Object)
        'Gets current Unit Operation.
        Dim uo As FlarenetFramework.UnitOperationBase = Me.m_DictionaryUOs.Item(iRow)

        ' gets the data key of the column
        Dim dataKey As String = CType(Me.m_Table.Columns(iCol).ExtendedProperties("DataKey"), String)
        ' checks if it's an updatable column
        If Not String.IsNullOrEmpty(dataKey) Then
            'Sets the new value of cell to dataTable.
            uo.SetPropertyValue(dataKey, newValue)

            ' raise the event of node updated from Grid
            RaiseEvent NodeUpdatedFromGrid(Me)

            ' raise the event of UO Ignore selection value changed
            RaiseEvent UOIgnoredSelectionValueChanged(Me)
        End If
    End Sub

    ''' <summary>
    ''' Handles the 'CVP_ToolTipOpening' events.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub CVP_ToolTipOpening(ByVal sender As Object, ByVal e As ToolTipEventArgs)
        ' Empty or whitespace tooltips are suppressed by marking the opening as handled.
        If sender.GetType().Equals(GetType(CellValuePresenter)) AndAlso sender IsNot Nothing AndAlso String.IsNullOrEmpty(CType(sender, CellValuePresenter).ToolTip.ToString.Trim()) Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Opens the UO editor
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub OpenUnitOperationEditor()
        ' Create a new list of current selected UnitOperations.
        Dim listUnitOperations As List(Of FlarenetFramework.UnitOperationBase) = New List(Of FlarenetFramework.UnitOperationBase)

        ' Get all the current row data
        Dim holder As DataPresenterBase.SelectedItemHolder = Me.xamDataGrid1.SelectedItems
        Dim rowCount As Integer = holder.Records.Count ' Count selected Rows.

        ' Selected records take precedence over the active record, and each maps to its unit
        ' operation by data item index.
        If rowCount > 0 Then
            ' Get a list of Unit Operations
            For Each row As Record In holder.Records
                listUnitOperations.Add(Me.m_DictionaryUOs.Item(CType(row, DataRecord).DataItemIndex))
            Next

        ElseIf Me.xamDataGrid1.ActiveRecord IsNot Nothing Then
            listUnitOperations.Add(Me.m_DictionaryUOs.Item(CType(Me.xamDataGrid1.ActiveRecord, DataRecord).DataItemIndex))
        End If

        ' only opens the UO editor if the UOs list isn't empty
        If listUnitOperations.Count > 0 Then
            ' raise the event of the xamDataGrid double clicked.
            RaiseEvent GridDoubleClick(listUnitOperations)
        End If
    End Sub

    ''' <summary>
    ''' Handles the ExportToExcel ultra button clicks event.
    ''' </summary>
    Private Sub UltraButtonExcel_Click(sender As Object, e As EventArgs)
        Dim excelVER As Integer = FlarenetFramework.Common.VersionOfExcel
        Dim exporter As New ExcelExporter.DataPresenterExcelExporter()
        Dim options As New ExcelExporter.ExportOptions()

        ' Only these version numbers export. 2003 gets the old binary format, and any other
        ' version shows a message.
        If (excelVER = 2007 Or excelVER = 2010 Or excelVER = 2013 Or excelVER = 2016) Then
            ' Export to new excel
            Dim file As String = FlarenetFramework.Common.GetTempFileName(".xlsx")

            ' Export and open failures are reported here. The exported file opens with the program
            ' associated with its extension.
            Try
                exporter.Export(xamDataGrid1, file, Infragistics.Documents.Excel.WorkbookFormat.Excel2007, options)
                System.Diagnostics.Process.Start(file)
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try
        ElseIf (excelVER = 2003) Then
            Dim file As String = FlarenetFramework.Common.GetTempFileName(".xls")
            Try
                exporter.Export(xamDataGrid1, file, Infragistics.Documents.Excel.WorkbookFormat.Excel97To2003, options)
                System.Diagnostics.Process.Start(file)
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try
        Else
            MessageBox.Show(ResourcesMessage.Message_Wrong_Excel_Version)
        End If
    End Sub
#End Region

#Region "Ignore Functions"
    ''' <summary>
    ''' Set graybox to those sources be ignored on the grid
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GrayoutIgnoredSources()
        For Each dataRec As DataRecord In xamDataGrid1.Records
            Dim uo As FlarenetFramework.UnitOperationBase = Me.m_DictionaryUOs.Item(dataRec.DataItemIndex)
            ' Only SourceBase rows are grayed, and rows that are not ignored are left untouched.
            If TypeOf uo Is FlarenetFramework.SourceBase Then
                If uo.Ignore Then
                    GrayoutRecord(dataRec)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Render the record to gray on a Grid
    ''' </summary>
    ''' <param name="rec"></param>
    ''' <remarks></remarks>
    Private Sub GrayoutRecord(ByVal rec As DataRecord)
        For Each cell In rec.Cells
            cell.EditorStyle = CType(GrayoutStyle(cell.Field.Settings.EditorStyle), Style)
        Next
    End Sub

    ''' <summary>
    ''' change the foreground of the style to gray
    ''' </summary>
    ''' <param name="style"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GrayoutStyle(ByVal style As Style)
        ' The new style is based on the given one, so it keeps that style's editor type and
        ' setters and only overrides the foreground. Without a given style it targets ValueEditor.
        Dim grayStyle As Style = New Style(GetType(ValueEditor))

        ' copy old style type and based on from the given styles
        If style IsNot Nothing Then
            grayStyle.TargetType = style.TargetType
            grayStyle.BasedOn = style
        End If

        Dim fs As Setter = New Setter()
        fs.Property = Control.ForegroundProperty
        fs.Value = Brushes.Gray
        grayStyle.Setters.Add(fs)

        Return grayStyle
    End Function

    ''' <summary>
    ''' Restore the record back to original color
    ''' </summary>
    ''' <param name="rec">The row to be processed</param>
    ''' <remarks></remarks>
    Private Sub RestoreBlackRecord(ByVal rec As DataRecord)
        For Each cell In rec.Cells
            ' Builds on the field's style, not the cell's current one, so any cell-level style is
            ' replaced.
            Dim oldStyle As Style = cell.Field.Settings.EditorStyle
            Dim newStyle As Style = New Style(GetType(ValueEditor))

            ' copy old style type and based on 
            If oldStyle IsNot Nothing Then
                newStyle.TargetType = oldStyle.TargetType
                newStyle.BasedOn = oldStyle
            End If

            Dim fs As Setter = New Setter()
            fs.Property = Control.ForegroundProperty
            fs.Value = Brushes.Black
            newStyle.Setters.Add(fs)
            cell.EditorStyle = newStyle
        Next
    End Sub
#End Region

#Region "Keyboard Hit Handlers"
    Private Sub xamDataGrid1_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Dim grid As XamDataGrid = CType(sender, XamDataGrid)

        If grid.ActiveCell IsNot Nothing AndAlso Not grid.ActiveCell.IsInEditMode Then
            Select Case e.Key
                Case Key.Enter
                    ' Deferred so the grid finishes handling the key before moving down a row.
                    Me.Dispatcher.BeginInvoke(Sub() Go2NextRow(grid))
                    e.Handled = True
                Case Key.Escape
                    grid.ActiveCell.EndEditMode()
                    e.Handled = True
                Case Key.Right
                    ' Right and Tab stop at the last field, and Left and Shift+Tab stop at the
                    ' first, so navigation never leaves the row ends.
                    If (grid.ActiveCell.Field.Index = grid.FieldLayouts(0).Fields.Count - 1) Then
                        e.Handled = True
                    Else
                        grid.ActiveCell.EndEditMode()
                    End If
                Case Key.Left
                    If grid.ActiveCell.Field.Index = 0 Then
                        e.Handled = True
                    Else
                        grid.ActiveCell.EndEditMode()
                    End If
                Case Key.Tab
                    If e.KeyboardDevice.Modifiers = ModifierKeys.Shift Then
                        If grid.ActiveCell.Field.Index = 0 Then
                            e.Handled = True
                        Else
                            grid.ActiveCell.EndEditMode()
                        End If
                    Else
                        If grid.ActiveCell.Field.Index = grid.FieldLayouts(0).Fields.Count - 1 Then
                            e.Handled = True
                        Else
                            grid.ActiveCell.EndEditMode()
                        End If
                    End If
                Case Key.Up
                    ' Up is blocked on the first record and Down on the last.
                    If grid.ActiveRecord.Index = 0 Then
                        e.Handled = True
                    Else
                        grid.ActiveCell.EndEditMode()
                    End If
                Case Key.Down
                    If grid.ActiveRecord.Index = grid.DataItems.Count - 1 Then
                        e.Handled = True
                    Else
                        grid.ActiveCell.EndEditMode()
                    End If
                Case Else
                    ' A plain key starts editing, so the keystroke goes into the cell without a
                    ' prior click.
                    If Keyboard.Modifiers = ModifierKeys.None Then
                        ' starts the edit mode immediately from the keyboard.
                        grid.ExecuteCommand(DataPresenterCommands.StartEditMode)
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Manually pushes the grid selection to the next cell.
    ''' </summary>
    ''' <param name="grid">xamDataGrid to be processed</param>
    ''' <remarks></remarks>
    Private Sub Go2NextCell(ByRef grid As XamDataGrid)
        grid.ExecuteCommand(DataPresenterCommands.CellNextByTab)
    End Sub

    ''' <summary>
    ''' Manually pushes the grid selection to the row below.
    ''' </summary>
    ''' <param name="grid">xamDataGrid to be processed</param>
    ''' <remarks></remarks>
    Private Sub Go2NextRow(ByRef grid As XamDataGrid)
        grid.ExecuteCommand(DataPresenterCommands.CellBelow)
    End Sub
#End Region

End Class
