' Hosts an editable grid of pipe unit operations, with each grid row bound to a DataTable row.
' Committed edits are written back through SetPropertyValue on the unit operation found by the
' row's data item index. On initialization it loads the nominal diameter lists and binds an
' empty-schema table so the field layout can be built. When that layout is initialized, it
' schedules the real data load at idle priority and then restyles each record's diameter and
' schedule combos. Material, pipe class, nominal diameter and schedule cells are linked: changing
' one rebuilds the combo lists of the later ones, resets values that fell out of those lists, and
' looks up internal diameter and wall thickness. Edits are validated in EditModeEnding and applied
' in EditModeEnded, and NodeUpdatedFromGrid tells listeners that a unit operation changed.
Imports FlarenetFramework
Imports FlarenetFramework.Common

Imports DataServices
Imports FnetResources
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Markup
Imports Infragistics.Windows

Imports Infragistics.Windows.DataPresenter
Imports System.Windows.Controls.Primitives
Imports Infragistics.Windows.Editors

Public Class Pipes


    ''' <summary>
    ''' Orders nominal size strings by their leading number rather than alphabetically, so "8" sorts
    ''' before "10" even though an ordinal comparison would put "10" first. Two strings that both
    ''' fail to parse compare equal, and both sort ahead of every parsed value.
    ''' </summary>
    Private Class NominalComparer
        Implements IComparer(Of String)

        Public Function Compare(ByVal x As String, ByVal y As String) As Integer Implements System.Collections.Generic.IComparer(Of String).Compare
            Dim xValue As Double = GetDoubleValue(x)
            Dim yValue As Double = GetDoubleValue(y)

            If xValue < yValue Then Return -1
            If xValue = yValue Then Return 0
            Return 1

        End Function

        ''' <summary>
        ''' Only the first space-separated token is parsed, using invariant culture with
        ''' AllowDecimalPoint only. So "1.5 in" gives 1.5, while a signed value, a fraction such as
        ''' "3/4", a null or an empty string gives negative infinity. IIf evaluates TryParse before
        ''' it reads d, so d already holds the parsed number when it is passed on.
        ''' </summary>
        Private Function GetDoubleValue(ByVal s As String) As Double
            If String.IsNullOrEmpty(s) Then Return Double.NegativeInfinity
            Dim d As Double
            Return IIf(Double.TryParse(s.Split(New Char() {" "c}).FirstOrDefault, _
                                       System.Globalization.NumberStyles.AllowDecimalPoint, _
                                       CultureInfo.InvariantCulture, _
                                       d), _
                       d, _
                       Double.NegativeInfinity)
        End Function

    End Class

#Region "Declaration"

#Region "Variables"

    ''' <summary>
    ''' Grid data source whose header names are localized in place. Its columns carry
    ''' ExtendedProperties (DataKey, UnitType, ColumnType), which the formatting and editing code
    ''' reads by column name or index.
    ''' </summary>
    Private m_Table As DataTable
    ''' <summary>
    ''' Unit operations keyed by data item index. Every write-back, validation and double-click
    ''' lookup goes through this dictionary, so its keys must match the row positions of m_Table.
    ''' </summary>
    Private m_DictionaryUOs As Dictionary(Of Integer, UnitOperationBase)

    ''' <summary>
    ''' Every non-null pipe size of the current case, used for schedule lists and ID/WT lookups when
    ''' a row does not use a pipe class. It is kept as a deferred query, so it is re-read each time
    ''' it is enumerated.
    ''' </summary>
    Private _AllPipeSizes As IEnumerable(Of PipeSizeInfo)
    ''' <summary>
    ''' Pipe class entries of the current case, ordered by nominal size with NominalComparer. These
    ''' replace _AllPipeSizes for rows that use a pipe class.
    ''' </summary>
    Private _PipeSizeInfos As IEnumerable(Of PipeSizeInfo)
    ''' <summary>
    ''' Diameter combo sources. Keys 0 and 1 come from the first two tables of the nominal dataset,
    ''' each with "-" in front. Keys 2 and 3 hold the carbon-steel and stainless-steel pipe class
    ''' nominals. GetDiameterSourcesID chooses the key.
    ''' </summary>
    Private _NominalDiameterDict As IDictionary(Of Integer, IEnumerable(Of String))

#End Region

#Region "Events"

    ''' <summary>
    ''' Carries the unit operations picked by OpenUnitOperationEditor after a double-click on a data
    ''' record.
    ''' </summary>
    Public Event GridDoubleClick(ByVal operaton As List(Of UnitOperationBase))
    ''' <summary>
    ''' One grid edit can raise this more than once, because UpdateUnderlyingSource also raises it
    ''' for each column it writes.
    ''' </summary>
    Public Event NodeUpdatedFromGrid(ByVal sender As Object)

#End Region

#Region "Constructor"

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
#End Region

#End Region

#Region "Implementations"

#Region "Events"

    ''' <summary>
    ''' Handlers are added with handledEventsToo set to True, so they still run when the grid or its
    ''' editors have already marked the routed event handled. LoadDiametersInfo runs before binding
    ''' because the record set-up reached from InitializeGrid reads _NominalDiameterDict.
    ''' </summary>
    Protected Overloads Overrides Sub OnInitialized(ByVal e As EventArgs)
        MyBase.OnInitialized(e)

        AddHandler xamDataGrid1.FieldLayoutInitialized, AddressOf Me.InitializeGrid
        xamDataGrid1.AddHandler(DataPresenterBase.EditModeEndedEvent, New RoutedEventHandler(AddressOf xamDataGrid1_EditModeEnded), True)
        xamDataGrid1.AddHandler(XamComboEditor.DropDownClosedEvent, New RoutedEventHandler(AddressOf OnDropDownClosed), True)
        xamDataGrid1.AddHandler(ValueEditor.ValueChangedEvent, New RoutedEventHandler(AddressOf OnValueChanged), True)
        xamDataGrid1.AddHandler(DataPresenterBase.EditModeEndingEvent, New RoutedEventHandler(AddressOf xamDataGrid1_EditModeEnding), True)
        xamDataGrid1.AddHandler(System.Windows.Controls.Control.MouseDoubleClickEvent, New MouseButtonEventHandler(AddressOf OnRecordSelectorDoubleClick), True)

        LoadDiametersInfo()
        GenerateGridColumns()
    End Sub
#End Region

#Region "Methods"


    ''' <summary>
    ''' Queues the load at ApplicationIdle priority. When it is called from InitializeGrid, the rows
    ''' are therefore loaded only after the field layout work in progress has finished.
    ''' </summary>
    Public Sub RefreshData()
        Me.Dispatcher.BeginInvoke(New Action(AddressOf RefreshDataInternal), System.Windows.Threading.DispatcherPriority.ApplicationIdle)
    End Sub

    ''' <summary>
    ''' Rebuilds the diameter dictionary from the current case and then reapplies the combo and
    ''' read-only styles of every record, without reloading the table.
    ''' </summary>
    Public Sub RefreshScheduleOptions()
        LoadDiametersInfo()

        For Each r As DataPresenter.DataRecord In xamDataGrid1.Records

            ReInitializeScheduleInfos(r)

        Next

    End Sub

    ''' <summary>
    ''' Reloads the table, renames its columns, rebinds the grid and re-initializes the diameter and
    ''' schedule editors of every record. Renaming follows the same rules as GenerateGridColumns, so
    ''' the column names match those of the layout first built from the empty clone.
    ''' </summary>
    Private Sub RefreshDataInternal()
        Dim oRetrieveData As New FlarenetFramework.RetrieveData
        Me.m_Table = oRetrieveData.GetNullablePipeDataTable

        Me.m_DictionaryUOs = CType(Me.m_Table.ExtendedProperties.Item("UOs"), Dictionary(Of Integer, UnitOperationBase))

        Dim oColumn As DataColumn
        For Each oColumn In Me.m_Table.Columns

            Dim sColumnName As String = ResourceHelper.GetString("Column_" & oColumn.ColumnName)
            ' When the resource lookup returns the key itself (compared ignoring case), the raw
            ' column name is used as the header instead.
            If String.Compare("Column_" & oColumn.ColumnName, sColumnName, True) = 0 Then
                sColumnName = oColumn.ColumnName

            End If


            Dim unitType As String = Me.m_Table.Columns(oColumn.Ordinal).ExtendedProperties.Item("UnitType")

            If Not String.IsNullOrEmpty(unitType) Then
                ' A column with a UnitType gets a two-line header: the name, then the unit string
                ' in parentheses. The LabelHeight set in CustomizeGrid leaves room for both lines.
                sColumnName &= vbCrLf & "(" & XmlUtility.GetUnitString(unitType) & ")"
            End If

            oColumn.ColumnName = sColumnName

        Next


        ' Clearing the source first makes the grid drop its old records before the new view is
        ' bound.
        xamDataGrid1.DataSource = Nothing
        xamDataGrid1.DataSource = Me.m_Table.DefaultView

        For Each r As DataPresenter.DataRecord In xamDataGrid1.Records

            ReInitializeScheduleInfos(r)

        Next

    End Sub


#Region "Layout"

    ''' <summary>
    ''' Binds a structure-only copy of the pipe table so the grid can build its field layout with
    ''' localized headers before any rows exist. Clone keeps the columns and their
    ''' ExtendedProperties but no rows, and the unit operation dictionary is taken from the loaded
    ''' table.
    ''' </summary>
    Private Sub GenerateGridColumns()
        Dim oRetrieveData As New FlarenetFramework.RetrieveData
        Dim oData = oRetrieveData.GetNullablePipeDataTable

        Me.m_DictionaryUOs = CType(oData.ExtendedProperties("UOs"), Dictionary(Of Integer, UnitOperationBase))

        Dim oColumn As DataColumn
        For Each oColumn In oData.Columns

            Dim sColumnName As String = ResourceHelper.GetString("Column_" & oColumn.ColumnName)
            If String.Compare("Column_" & oColumn.ColumnName, sColumnName, True) = 0 Then
                sColumnName = oColumn.ColumnName

            End If

            Dim unitType As String = oData.Columns.Item(oColumn.Ordinal).ExtendedProperties("UnitType")

            If Not String.IsNullOrEmpty(unitType) Then
                sColumnName &= vbCrLf & "(" & XmlUtility.GetUnitString(unitType) & ")"
            End If

            oColumn.ColumnName = sColumnName
        Next
        Me.m_Table = oData.Clone
        xamDataGrid1.DataSource = Me.m_Table.DefaultView

    End Sub

    ''' <summary>
    ''' Runs whenever the grid creates a field layout: it schedules the row load and then styles the
    ''' fields of that layout.
    ''' </summary>
    Private Sub InitializeGrid(ByVal sender As Object, ByVal e As DataPresenter.Events.FieldLayoutInitializedEventArgs)
        RefreshData()
        CustomizeGrid(e.FieldLayout)
    End Sub

    ''' <summary>
    ''' Applies grid-wide behaviour and the per-field editors. Field indexes here and throughout the
    ''' class are positional, so they depend on the column order returned by
    ''' GetNullablePipeDataTable.
    ''' </summary>
    Private Sub CustomizeGrid(ByVal fieldLayout As DataPresenter.FieldLayout)
        xamDataGrid1.AutoFit = True
        xamDataGrid1.FieldSettings.LabelTextAlignment = TextAlignment.Center
        xamDataGrid1.FieldSettings.DataValueChangedNotificationsActive = True

        xamDataGrid1.FieldLayoutSettings.RecordSelectorLocation = RecordSelectorLocation.Default
        xamDataGrid1.FieldLayoutSettings.HighlightAlternateRecords = True


        xamDataGrid1.FieldSettings.CellClickAction = CellClickAction.EnterEditModeIfAllowed

        ' RevertValue restores the previous value when an editor rejects the entry. Clipboard copy
        ' and paste are both allowed.
        xamDataGrid1.FieldSettings.InvalidValueBehavior = InvalidValueBehavior.RevertValue
        xamDataGrid1.FieldLayoutSettings.AllowClipboardOperations = DataPresenter.AllowClipboardOperations.Copy Or DataPresenter.AllowClipboardOperations.Paste

        'change the keyboard type to 'en-US' otherwise '.' is not allowed by the textboxes
        Me.xamDataGrid1.Language = XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)
        System.Windows.Input.InputLanguageManager.Current.CurrentInputLanguage = CultureInfo.GetCultureInfo("en-US")

        fieldLayout.FieldSettings.LabelHeight = 60
        fieldLayout.Fields(2).Settings.AllowEdit = False
        fieldLayout.Fields(3).Settings.AllowEdit = False


        ' Field 0 stays pinned to the near edge while scrolling, and FixedFieldUIType.None removes
        ' the UI that would let users pin or unpin fields.
        fieldLayout.Fields.Item(0).FixedLocation = FixedFieldLocation.FixedToNearEdge
        Me.xamDataGrid1.FieldLayoutSettings.FixedFieldUIType = FixedFieldUIType.None


        BindComboBoxToColumns(fieldLayout)
        FormatCell(fieldLayout)
    End Sub

    ''' <summary>
    ''' Gives an enum combo editor to each column whose DataKey names an enum-typed property of
    ''' Pipe. Each item stores the enum name and shows EnumToString's text. The Enumeration
    ''' constraint accepts only those names, so other typed text is rejected. Columns without a
    ''' DataKey, or whose key is not a Pipe property, keep their default editor.
    ''' </summary>
    Private Sub BindComboBoxToColumns(ByVal fieldLayout As DataPresenter.FieldLayout)
        Dim column As DataColumn
        For Each column In Me.m_Table.Columns
            Dim DataKey As String = column.ExtendedProperties.Item("DataKey")

            If Not String.IsNullOrEmpty(DataKey) Then
                Dim propertyInfo As System.Reflection.PropertyInfo = GetType(Pipe).GetProperty(DataKey)
                If Not propertyInfo Is Nothing AndAlso propertyInfo.PropertyType.IsEnum Then
                    Dim itemsProvider As New Infragistics.Windows.Editors.ComboBoxItemsProvider
                    Dim enumerationList As New List(Of String)
                    For Each value In [Enum].GetValues(propertyInfo.PropertyType)
                        Dim item As New ComboBoxDataItem(value.ToString, EnumToString(value))
                        itemsProvider.Items.Add(item)
                        enumerationList.Add(value.ToString)
                    Next

                    'Editor Style
                    Dim setterStyle As New Style(GetType(XamComboEditor))
                    Dim setterItemProvider As New Setter(Infragistics.Windows.Editors.XamComboEditor.ItemsProviderProperty, itemsProvider)
                    setterStyle.Setters.Add(setterItemProvider)

                    'Value Constraint
                    Dim setterValueConstraintProvider = New Infragistics.Windows.Editors.ValueConstraint()
                    setterValueConstraintProvider.SetValue(Infragistics.Windows.Editors.ValueConstraint.EnumerationProperty, enumerationList)
                    Dim setterValueConstraint As New Setter(Infragistics.Windows.Editors.ValueEditor.ValueConstraintProperty, setterValueConstraintProvider)
                    setterStyle.Setters.Add(setterValueConstraint)

                    fieldLayout.Fields(column.Ordinal).Settings.EditorStyle = setterStyle

                End If
            End If
        Next

        'initial ignore
        InitialIgnore(fieldLayout)


    End Sub

    ''' <summary>
    ''' Gives each numeric column a XamNumericEditor: ColumnType 2 edits as Double and 1 as Integer,
    ''' while any other value leaves the field untouched. The display format comes from XmlUtility
    ''' by DataKey, and the input mask is derived from it.
    ''' </summary>
    Private Sub FormatCell(ByVal fieldLayout As DataPresenter.FieldLayout)

        For Each field As DataPresenter.Field In fieldLayout.Fields
            Dim TypeToEdit As Type = Nothing
            If Me.m_Table.Columns.Item(field.Name).ExtendedProperties.Item("ColumnType") = 2 Then
                TypeToEdit = GetType(Double)
            ElseIf Me.m_Table.Columns.Item(field.Name).ExtendedProperties.Item("ColumnType") = 1 Then
                TypeToEdit = GetType(Integer)
            Else
                Continue For
            End If

            Dim setterStyle As New Style
            Dim setter As New Setter

            Dim format As String = XmlUtility.GetFormat("Pipe", m_Table.Columns.Item(field.Name).ExtendedProperties.Item("DataKey"))
            setter.Property = Infragistics.Windows.Editors.ValueEditor.FormatProperty
            setter.Value = format
            setterStyle.Setters.Add(setter)


            setter = New Setter
            setter.Property = Infragistics.Windows.Editors.XamMaskedEditor.MaskProperty
            ' The precision is everything after the first character. So "f3" gives the mask
            ' "{double:-10.3}", and "e2" gives "{double:-10.2}", the same double mask for both.
            ' Any other format is used as the mask as it is.
            If (Not String.IsNullOrEmpty(format)) AndAlso format.IndexOf("f") > -1 Then
                Dim precision = CInt(format.Remove(0, 1))
                setter.Value = "{double:-10." & precision & "}"
            ElseIf (Not String.IsNullOrEmpty(format)) AndAlso format.IndexOf("e") > -1 Then
                Dim precision = CInt(format.Remove(0, 1))
                setter.Value = "{double:-10." & precision & "}"
            Else
                setter.Value = format
            End If
            setterStyle.Setters.Add(setter)

            setter = New Setter
            setter.Property = Infragistics.Windows.Editors.XamMaskedEditor.PromptCharProperty
            setter.Value = ControlChars.NullChar
            setterStyle.Setters.Add(setter)

            setterStyle.TargetType = GetType(XamNumericEditor)

            field.Settings.EditAsType = TypeToEdit
            field.Settings.EditorType = GetType(XamNumericEditor)
            field.Settings.EditorStyle = setterStyle

        Next
    End Sub

    ''' <summary>
    ''' Builds the Yes/No combo for field 4. The stored values are the strings "True" and "False",
    ''' the shown texts are the en_YesNo names, and the Enumeration constraint accepts only the two
    ''' stored values.
    ''' </summary>
    Private Sub InitialIgnore(ByVal fieldLayout As DataPresenter.FieldLayout)
        Dim itemsProvider As New ComboBoxItemsProvider
        Dim enumerationList As New List(Of String)
        Dim item As New ComboBoxDataItem("True", en_YesNo.Yes.ToString)
        enumerationList.Add("True")
        itemsProvider.Items.Add(item)
        item = New ComboBoxDataItem("False", en_YesNo.No.ToString)
        enumerationList.Add("False")
        itemsProvider.Items.Add(item)
        'Editor Style
        Dim setterStyle As New Style(GetType(XamComboEditor))
        Dim setterItemProvider As New Setter(Infragistics.Windows.Editors.XamComboEditor.ItemsProviderProperty, itemsProvider)
        setterStyle.Setters.Add(setterItemProvider)
        'Value Constraint
        Dim setterValueConstraintProvider = New Infragistics.Windows.Editors.ValueConstraint()
        setterValueConstraintProvider.SetValue(Infragistics.Windows.Editors.ValueConstraint.EnumerationProperty, enumerationList)
        Dim setterValueConstraint As New Setter(Infragistics.Windows.Editors.ValueEditor.ValueConstraintProperty, setterValueConstraintProvider)
        setterStyle.Setters.Add(setterValueConstraint)
        fieldLayout.Fields(4).Settings.EditorStyle = setterStyle
    End Sub

#End Region

    ''' <summary>
    ''' Replaces the dictionary on every call, so RefreshScheduleOptions picks up changes to the
    ''' case. Keys 0 and 1 become materialized sorted lists. Keys 2 and 3 stay deferred queries over
    ''' _PipeSizeInfos, which is already ordered by nominal.
    ''' </summary>
    Private Sub LoadDiametersInfo()
        _NominalDiameterDict = New Dictionary(Of Integer, IEnumerable(Of String))

        Dim nominalInfosDataset = DataServices.PipeDataService.GetNominalInfoFromNominalDataset()

        _AllPipeSizes = FlarenetFramework.FlarenetApplication.Instance.CurrentCase.PipeSizes.AllPipeSizes.Where(Function(p) p IsNot Nothing)

        _PipeSizeInfos = FlarenetFramework.FlarenetApplication.Instance.CurrentCase.PipeSizes.PipeClassList.Where(Function(p) p.Value IsNot Nothing) _
            .Select(Function(p) p.Value) _
            .OrderBy(Function(p) p.Nominal, New NominalComparer)

        ' Takes column 0 of each row of the first table as the nominal text and sorts it
        ' numerically with NominalComparer.
        Dim NominalDiameterList As List(Of String) = nominalInfosDataset.Tables(0).Rows.Cast(Of DataRow).Select(Function(p) p(0)).Cast(Of String).OrderBy(Function(p) p, New NominalComparer).ToList
        ' "-" is inserted after sorting, so it always heads the list. GetScheduleSources and
        ' SetIsIDAndWTReadonly treat it specially: it gets a one-item schedule list and leaves ID
        ' and WT editable.
        NominalDiameterList.Insert(0, "-")
        _NominalDiameterDict.Add(0, NominalDiameterList)

        NominalDiameterList = nominalInfosDataset.Tables(1).Rows.Cast(Of DataRow).Select(Function(p) p(0)).Cast(Of String).OrderBy(Function(p) p, New NominalComparer).ToList
        NominalDiameterList.Insert(0, "-")
        _NominalDiameterDict.Add(1, NominalDiameterList)


        ' The pipe class lists contain no "-". When a row switches to a pipe class,
        ' ResetNominalDiameter therefore replaces a "-" diameter with the first pipe class
        ' nominal.
        _NominalDiameterDict.Add(2, _PipeSizeInfos.Where(Function(p) p.Material = en_Material.CarbonSteel).Select(Function(p) p.Nominal))
        _NominalDiameterDict.Add(3, _PipeSizeInfos.Where(Function(p) p.Material = en_Material.StainlessSteel).Select(Function(p) p.Nominal))
    End Sub

    ''' <summary>
    ''' Restyles one record's diameter, schedule and ID/WT editors from its current values without
    ''' changing its diameter, ID or WT. For a pipe-class row the schedule cell is set to the first
    ''' schedule for that diameter, or Nothing when there is none. This writes only the cell, not
    ''' the unit operation.
    ''' </summary>
    Private Sub ReInitializeScheduleInfos(ByVal record As DataPresenter.DataRecord)
        Dim material As en_Material, diameter As String = Nothing, schedule As String = Nothing, usePipeClass As Boolean
        TryGetScheduleParams(record, material, diameter, schedule, usePipeClass)
        RefreshNominalDiameter(diameter, usePipeClass, material, record)

        SetIsIDAndWTReadonly(diameter, record)
        Dim scheduleSources As IEnumerable(Of String) = RefreshSchedule(diameter, usePipeClass, material, record)

        'Reset the schedule if it is using the passed in scheduleSources
        If usePipeClass Then
            record.Cells(12).Value = scheduleSources.FirstOrDefault

        End If

    End Sub

#Region "Update Logic"

    ''' <summary>
    ''' Handles a change of material or pipe-class use, and the order of steps matters. Roughness
    ''' and conductivity defaults come first, then the diameter list and diameter, then the schedule
    ''' list for that diameter, and finally ID and WT for the final pair. The reset methods take
    ''' their value ByRef, so later steps see any replacement. Example: a carbon-steel row with
    ''' diameter "-" that turns on pipe class gets key 2; "-" is not in that list, so the first pipe
    ''' class nominal is taken and the schedules are rebuilt for it.
    ''' </summary>
    Private Sub ResetAllScheduleInfos(ByVal record As DataPresenter.DataRecord)
        Dim material As en_Material, diameter As String = Nothing, schedule As String = Nothing, usePipeClass As Boolean
        TryGetScheduleParams(record, material, diameter, schedule, usePipeClass)
        SetRoughness(material, record)
        SetThermalConductivity(material, record)
        Dim diameterSources As IEnumerable(Of String) = RefreshNominalDiameter(diameter, usePipeClass, material, record)

        'Reset the diameter if it is not using the passed in diameterSources
        ResetNominalDiameter(diameter, diameterSources, record)

        SetIsIDAndWTReadonly(diameter, record)
        Dim scheduleSources As IEnumerable(Of String) = RefreshSchedule(diameter, usePipeClass, material, record)

        'Reset the schedule if it is using the passed in scheduleSources
        ResetSchedule(schedule, scheduleSources, record)

        'Refresh ID and WT. This is critical because
        '1. User might change the diameter or schedule from invalid data to valid data
        '2. It will affect the ID and WT, if need refresh
        RefreshIDAndWT(diameter, schedule, record, usePipeClass, material)
    End Sub

    ''' <summary>
    ''' Any material other than carbon steel takes the stainless-steel default from preferences. The
    ''' value is stored in cell 9 as text.
    ''' </summary>
    Private Sub SetRoughness(ByVal material As en_Material, ByVal record As DataPresenter.DataRecord)
        Dim cell As DataPresenter.Cell = record.Cells(9)
        If material = en_Material.CarbonSteel Then
            cell.Value = FlarenetApplication.Instance.GetPreferences.DefaultCsRoughness.ToString
        Else
            cell.Value = FlarenetApplication.Instance.GetPreferences.DefaultSsRoughness.ToString
        End If
    End Sub

    ''' <summary>
    ''' Uses the same material rule as SetRoughness, with the thermal conductivity defaults written
    ''' to cell 10.
    ''' </summary>
    Private Sub SetThermalConductivity(ByVal material As en_Material, ByVal record As DataPresenter.DataRecord)
        Dim cell As DataPresenter.Cell = record.Cells(10)
        If material = en_Material.CarbonSteel Then
            cell.Value = FlarenetApplication.Instance.GetPreferences.DefaultCsThermalConductivity.ToString
        Else
            cell.Value = FlarenetApplication.Instance.GetPreferences.DefaultSsThermalConductivity.ToString
        End If
    End Sub

    'When use changes the NominalDiameter it will affect:
    '1. ID and WT
    '2. Schedule list
    Private Sub OnNominalDiameterSelectionChanged(ByVal record As DataPresenter.DataRecord)
        Dim material As en_Material, diameter As String = Nothing, schedule As String = Nothing, usePipeClass As Boolean
        TryGetScheduleParams(record, material, diameter, schedule, usePipeClass)

        'Set the read-only if diameter is '-'
        SetIsIDAndWTReadonly(diameter, record)

        ' The schedule list is rebuilt for the new diameter before the schedule is checked against
        ' it. RefreshIDAndWT then uses the schedule as ResetSchedule may have replaced it.
        Dim scheduleSources As IEnumerable(Of String) = RefreshSchedule(diameter, usePipeClass, material, record)

        ResetSchedule(schedule, scheduleSources, record)

        'Refresh ID and WT
        RefreshIDAndWT(diameter, schedule, record, usePipeClass, material)
    End Sub

    'When use changes the schedule it will affect:
    '1. ID and WT
    Private Sub OnScheduleSelectionChanged(ByVal record As DataPresenter.DataRecord)
        Dim material As en_Material, diameter As String = Nothing, schedule As String = Nothing, usePipeClass As Boolean
        ' The diameter and combo lists are left as they are; only the ID and WT lookup runs for
        ' the new schedule.
        TryGetScheduleParams(record, material, diameter, schedule, usePipeClass)

        'Refresh ID and WT
        RefreshIDAndWT(diameter, schedule, record, usePipeClass, material)
    End Sub

    ''' <summary>
    ''' Reads material (cell 8), diameter (11), schedule (12) and pipe-class use (15) from the
    ''' record. DBNull cells come back as Nothing. GetMaterial throws for unrecognized material
    ''' text, in which case none of the later ByRef values are set.
    ''' </summary>
    Private Sub TryGetScheduleParams(ByVal record As DataPresenter.DataRecord,
                                     ByRef material As en_Material,
                                     ByRef diameter As String,
                                     ByRef schedule As String,
                                     ByRef usePipeClass As Boolean)
        material = GetMaterial(record.Cells(8).Value)

        Dim diameterObject = record.Cells(11).Value
        diameter = IIf(diameterObject Is DBNull.Value, Nothing, diameterObject.ToString)

        Dim scheduleObject = record.Cells(12).Value
        schedule = IIf(scheduleObject Is DBNull.Value, Nothing, scheduleObject.ToString)

        usePipeClass = GetIsUsePipeClass(record.Cells(15).Value)
    End Sub

    ''' <summary>
    ''' Sets a per-cell combo style on cell 11 from the dictionary list chosen by pipe-class use and
    ''' material, and returns that list. The combo binds to the list itself, while the Enumeration
    ''' constraint gets a copy of its strings taken at this moment.
    ''' </summary>
    Private Function RefreshNominalDiameter(ByVal diameter As String, ByVal usePipeClass As Boolean, ByVal material As en_Material, ByVal record As DataPresenter.DataRecord) As IEnumerable(Of String)
        Dim diameterSources As IEnumerable(Of String) = _NominalDiameterDict.Item(GetDiameterSourcesID(usePipeClass, material))
        'Prepare the records
        Dim DiameterList As New List(Of String)
        For Each diameterItem In diameterSources
            DiameterList.Add(diameterItem.ToString)
        Next

        Dim itemsProvider As New Infragistics.Windows.Editors.ComboBoxItemsProvider
        itemsProvider.ItemsSource = diameterSources

        'Editor Style
        Dim setterStyle As New Style(GetType(XamComboEditor))
        Dim setterItemProvider As New Setter(Infragistics.Windows.Editors.XamComboEditor.ItemsProviderProperty, itemsProvider)
        setterStyle.Setters.Add(setterItemProvider)

        'Value Constraint 
        Dim setterValueConstraintProvider = New Infragistics.Windows.Editors.ValueConstraint()
        setterValueConstraintProvider.SetValue(Infragistics.Windows.Editors.ValueConstraint.EnumerationProperty, DiameterList)
        Dim setterValueConstraint As New Setter(Infragistics.Windows.Editors.ValueEditor.ValueConstraintProperty, setterValueConstraintProvider)
        setterStyle.Setters.Add(setterValueConstraint)

        record.Cells(11).EditorStyle = setterStyle

        Return diameterSources
    End Function

    ''' <summary>
    ''' If the current diameter, Nothing included, is not in the list, the first entry replaces it.
    ''' For an empty list the replacement is Nothing. The new value goes into the ByRef argument,
    ''' the cell and the unit operation.
    ''' </summary>
    Private Sub ResetNominalDiameter(ByRef diameter As String, ByVal diameterSources As IEnumerable(Of String), ByVal record As DataPresenter.DataRecord)

        Dim cellIndex As Integer = 11
        Dim cell As DataPresenter.Cell = record.Cells(cellIndex)

        If Not diameterSources.Contains(diameter) Then
            diameter = diameterSources.FirstOrDefault

            cell.Value = diameter

            UpdateUnderlyingSource(record.DataItemIndex, cellIndex, diameter)

        End If

    End Sub

    ''' <summary>
    ''' Styles cell 12 the same way RefreshNominalDiameter styles cell 11, using the schedules from
    ''' GetScheduleSources for the given diameter. It returns those sources so callers can check the
    ''' current schedule against them.
    ''' </summary>
    Private Function RefreshSchedule(ByVal diameter As String, ByVal usePipeClass As Boolean, ByVal material As en_Material, ByVal record As DataPresenter.DataRecord) As IEnumerable(Of String)
        Dim scheduleSources As IEnumerable(Of String) = GetScheduleSources(diameter, usePipeClass, material)
        'Prepare the records
        Dim ScheduleList As New List(Of String)
        Dim itemsProvider As New Infragistics.Windows.Editors.ComboBoxItemsProvider
        itemsProvider.ItemsSource = scheduleSources
        'constraints
        For Each scheduleItem In scheduleSources
            ScheduleList.Add(scheduleItem.ToString)
        Next

        'Editor Style
        Dim setterStyle As New Style(GetType(XamComboEditor))
        Dim setterItemProvider As New Setter(Infragistics.Windows.Editors.XamComboEditor.ItemsProviderProperty, itemsProvider)
        setterStyle.Setters.Add(setterItemProvider)

        'Value Constraint 
        Dim setterValueConstraintProvider = New Infragistics.Windows.Editors.ValueConstraint()
        setterValueConstraintProvider.SetValue(Infragistics.Windows.Editors.ValueConstraint.EnumerationProperty, ScheduleList)
        Dim setterValueConstraint As New Setter(Infragistics.Windows.Editors.ValueEditor.ValueConstraintProperty, setterValueConstraintProvider)
        setterStyle.Setters.Add(setterValueConstraint)

        record.Cells(12).EditorStyle = setterStyle

        Return scheduleSources

    End Function

    ''' <summary>
    ''' Applies the same rule as ResetNominalDiameter to the schedule. A schedule outside the list
    ''' becomes the list's first entry, or Nothing if the list is empty, and is written to the cell
    ''' and the unit operation.
    ''' </summary>
    Private Sub ResetSchedule(ByRef schedule As String, ByVal scheduleSources As IEnumerable(Of String), ByVal record As DataPresenter.DataRecord)

        Dim cellIndex As Integer = 12
        Dim cell As DataPresenter.Cell = record.Cells(cellIndex)

        If Not scheduleSources.Contains(schedule) Then
            schedule = scheduleSources.FirstOrDefault

            cell.Value = schedule

            UpdateUnderlyingSource(record.DataItemIndex, cellIndex, schedule)

        End If

    End Sub

    ''' <summary>
    ''' When a matching pipe size is found, writes the internal diameter to cell 13 and the wall
    ''' thickness to cell 14, each to both the cell and the unit operation. With no match the cells
    ''' keep whatever values they already hold.
    ''' </summary>
    Private Sub RefreshIDAndWT(ByVal diameter As String,
                               ByVal schedule As String,
                               ByVal record As DataPresenter.DataRecord,
                               ByVal usePipeClass As Boolean,
                               ByVal material As en_Material)

        Dim row = record.DataItemIndex

        'Internal Diameter
        Dim internalDia As String = GetInternalDiameter(diameter, schedule, usePipeClass, material)

        If internalDia IsNot Nothing Then
            Dim column = 13
            record.Cells.Item(column).Value = internalDia
            UpdateUnderlyingSource(row, column, internalDia)

        End If

        'WallThickness

        Dim wallThickness As String = GetWallThickness(diameter, schedule, usePipeClass, material)

        If wallThickness IsNot Nothing Then
            Dim column = 14
            record.Cells.Item(column).Value = wallThickness
            UpdateUnderlyingSource(row, column, wallThickness)

        End If

    End Sub

    ''' <summary>
    ''' ID and WT are editable only when the diameter is exactly "-"; any other diameter, Nothing
    ''' included, makes both read-only. Each cell gets a new style based on its field's numeric
    ''' editor style, so the format and mask from FormatCell are kept and only IsReadOnly is added.
    ''' </summary>
    Private Sub SetIsIDAndWTReadonly(ByVal diameter As String, ByVal record As DataPresenter.DataRecord)
        Dim isReadonly As Boolean = IIf(diameter = "-", False, True)

        Dim cellID As DataPresenter.Cell = record.Cells(13)
        Dim cellWT As DataPresenter.Cell = record.Cells(14)

        Dim styleID As Style = cellID.Field.Settings.EditorStyle
        Dim styleWT As Style = cellWT.Field.Settings.EditorStyle

        'Clone from predefined style
        Dim setterStyleID As New Style(GetType(XamNumericEditor))
        setterStyleID.BasedOn = styleID

        Dim setter As New Setter(ValueEditor.IsReadOnlyProperty, isReadonly)
        setterStyleID.Setters.Add(setter)

        cellID.EditorStyle = setterStyleID

        'Clone from predefined style
        Dim setterStyleWT As New Style(GetType(XamNumericEditor))
        setterStyleWT.BasedOn = styleWT

        setter = New Setter(Infragistics.Windows.Editors.ValueEditor.IsReadOnlyProperty, isReadonly)
        setterStyleWT.Setters.Add(setter)

        cellWT.EditorStyle = setterStyleWT
    End Sub

    ''' <summary>
    ''' Looks up the first pipe size with the same material, nominal and schedule, in the pipe class
    ''' list or in all sizes depending on usePipeClass. It returns the thickness formatted as text,
    ''' or Nothing when there is no match.
    ''' </summary>
    Private Function GetWallThickness(ByVal diameter As String, ByVal schedule As String, ByVal usePipeClass As Boolean, ByVal material As en_Material) As String
        Dim pipe As PipeSizeInfo

        If usePipeClass Then
            pipe = _PipeSizeInfos.FirstOrDefault(Function(p) p.Material = material AndAlso p.Nominal = diameter AndAlso p.Schedule = schedule)

        Else
            pipe = _AllPipeSizes.FirstOrDefault(Function(p) p.Material = material And p.Nominal = diameter AndAlso p.Schedule = schedule)

        End If

        If pipe IsNot Nothing Then
            Return GetFormatedWallThickness(pipe.Thickness.Value)
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Wraps the configured format in a composite format item; with a format of "f3", 5.5 becomes
    ''' "5.500".
    ''' </summary>
    Private Function GetFormatedWallThickness(ByVal value As Double) As String
        Return String.Format("{0:" & XmlUtility.GetFormat("Pipe", "WallThickness") & "}", value)
    End Function

    ''' <summary>
    ''' Performs the same lookup as GetWallThickness but returns the formatted internal diameter
    ''' instead.
    ''' </summary>
    Private Function GetInternalDiameter(ByVal diameter As String, ByVal schedule As String, ByVal usePipeClass As Boolean, ByVal material As en_Material) As String
        Dim pipe As PipeSizeInfo
        If usePipeClass Then
            pipe = _PipeSizeInfos.FirstOrDefault(Function(p) p.Material = material AndAlso p.Nominal = diameter AndAlso p.Schedule = schedule)

        Else
            pipe = _AllPipeSizes.FirstOrDefault(Function(p) p.Material = material And p.Nominal = diameter AndAlso p.Schedule = schedule)

        End If

        If pipe IsNot Nothing Then
            Return GetFormatedInternalDiameter(pipe.InternalDiameter.Value)
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Formats with the InternalDiameter format from XmlUtility, the same way
    ''' GetFormatedWallThickness does.
    ''' </summary>
    Private Function GetFormatedInternalDiameter(ByVal value As Double) As String
        Return String.Format("{0:" & XmlUtility.GetFormat("Pipe", "InternalDiameter") & "}", value)
    End Function

    ''' <summary>
    ''' Pipe-class rows get the schedules the pipe class lists for that material and nominal. Other
    ''' rows with diameter "-" get only "-", and all other rows get every schedule of that material
    ''' and nominal. An unknown diameter yields an empty sequence rather than an error.
    ''' </summary>
    Private Function GetScheduleSources(ByVal diameter As String, ByVal usePipeClass As Boolean, ByVal material As en_Material) As IEnumerable(Of String)
        If usePipeClass Then
            Return _PipeSizeInfos.Where(Function(p) p.Material = material AndAlso p.Nominal = diameter).Select(Function(p) p.Schedule)

        ElseIf diameter = "-" Then
            Return New List(Of String) From {"-"}

        Else
            Return _AllPipeSizes.Where(Function(p) p.Material = material And p.Nominal = diameter).Select(Function(p) p.Schedule)

        End If

    End Function

    ''' <summary>
    ''' Maps to the _NominalDiameterDict keys. Without a pipe class, carbon steel is 0 and stainless
    ''' steel is 1; with one, they are 2 and 3. Any other material falls through and returns the
    ''' default 0.
    ''' </summary>
    Private Function GetDiameterSourcesID(ByVal usePipeClass As Boolean, ByVal material As en_Material) As Integer
        If usePipeClass Then
            If material = en_Material.CarbonSteel Then
                Return 2

            ElseIf material = en_Material.StainlessSteel Then
                Return 3

            End If
        Else
            If material = en_Material.CarbonSteel Then
                Return 0

            ElseIf material = en_Material.StainlessSteel Then
                Return 1

            End If

        End If

    End Function

    ''' <summary>
    ''' Returns True only for an exact match of the en_YesNo.Yes name; Nothing, "No" and any other
    ''' text give False.
    ''' </summary>
    Private Function GetIsUsePipeClass(ByVal yesno As String) As Boolean
        Return IIf(yesno = en_YesNo.Yes.ToString, True, False)
    End Function

    ''' <summary>
    ''' Accepts three spellings for each material: the resource text, the enum name and
    ''' EnumToString's text. Values coming from the combo, from storage or from display therefore
    ''' all map back to the enum. Any other text throws.
    ''' </summary>
    Private Function GetMaterial(ByVal materialString As String) As en_Material
        Select Case materialString
            Case FnetResources.Resources.Material_Carbon_Steel
                Return en_Material.CarbonSteel
            Case en_Material.CarbonSteel.ToString
                Return en_Material.CarbonSteel
            Case EnumToString(en_Material.CarbonSteel)
                Return en_Material.CarbonSteel

            Case FnetResources.Resources.Material_Stainless_Steel
                Return en_Material.StainlessSteel
            Case en_Material.StainlessSteel.ToString
                Return en_Material.StainlessSteel
            Case EnumToString(en_Material.StainlessSteel)
                Return en_Material.StainlessSteel

            Case Else
                Throw New Exception("Unknown Material!")

        End Select
    End Function

#End Region

#Region "Handling User Operation"

#Region "Mouse Down"

    'Cells with XamComboEditor neither in edit mode nor activated, trigger mouse down
    Private Sub OnDropDownClosed(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' When the drop-down closes with no item selected, the typed text is compared with each
        ' item with all spaces removed on both sides, so typing "AB" selects an item shown as "A
        ' B". The first match wins, and if nothing matches the editor is left as it is.
        Dim combo = CType(e.OriginalSource, XamComboEditor)
        If combo.SelectedItem Is Nothing Then
            For Each item In combo.ItemsProvider.Items
                If Replace(item.ToString, " ", "") = combo.Text.Replace(" ", "") Then
                    combo.SelectedItem = item
                    Exit Sub
                End If
            Next

        End If
    End Sub

    ''' <summary>
    ''' When the active cell is not in edit mode, the editor is put into edit mode and ended at once
    ''' with its changes accepted. This makes the value pass through the grid's edit-mode handling.
    ''' The calls on e.OriginalSource are late-bound.
    ''' </summary>
    Private Sub OnValueChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Object))

        'only apply to resolve the issues with clicking the rectangle or circle button in combo editor
        If DirectCast(sender, XamDataGrid).ActiveCell IsNot Nothing AndAlso Not DirectCast(sender, XamDataGrid).ActiveCell.IsInEditMode Then
            e.OriginalSource.StartEditMode()
            e.OriginalSource.EndEditMode(True, True)
        End If

    End Sub

    Private Sub OnRecordSelectorDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' Walks up from the clicked element to its DataRecordPresenter. Double-clicks outside a
        ' data record, on a record with a negative index, or with no active record do nothing.
        Dim mouseDownSource = CType(e.OriginalSource, DependencyObject)

        If mouseDownSource IsNot Nothing Then
            Dim recordPresenter = DirectCast(Utilities.GetAncestorFromType(mouseDownSource, GetType(DataRecordPresenter), True),
                                 DataRecordPresenter)

            If recordPresenter IsNot Nothing Then
                If recordPresenter.Record IsNot Nothing AndAlso recordPresenter.Record.Index >= 0 Then
                    If DirectCast(sender, XamDataGrid).ActiveRecord IsNot Nothing Then

                        OpenUnitOperationEditor()
                    End If
                End If
            End If
        End If

    End Sub

#End Region

#Region "Edit mode ending"
    ''' <summary>
    ''' Applies a committed edit; rows with DataItemIndex -1 are skipped. For combo edits, dependent
    ''' cells may be updated first and the edited value is written last through
    ''' UpdateUnderlyingSource. Text edits are written straight to the unit operation by DataKey.
    ''' </summary>
    Private Sub xamDataGrid1_EditModeEnded(ByVal sender As Object, ByVal e As DataPresenter.Events.EditModeEndedEventArgs)
        If e.Cell.Record.DataItemIndex <> -1 Then
            If TypeOf e.Editor Is XamComboEditor Then
                Dim row = e.Cell.Record.DataItemIndex
                Dim column = e.Cell.Field.Index
                Dim result As Object = e.Cell.Value

                If column = 8 Then
                    Dim material As en_Material = GetMaterial(e.Cell.Value)
                    ' Converts the material display text to the enum name before storing it, so
                    ' all three spellings GetMaterial accepts end up as the same stored value.
                    result = material.ToString
                End If

                If column = 8 OrElse column = 15 Then
                    'when user changes material or usePipeClass from the main grid, then the flowsheet node will be reset
                    ResetAllScheduleInfos(e.Cell.Record)

                ElseIf column = 11 Then
                    Dim pipeSizes As PipeSizeList = FlarenetFramework.FlarenetApplication.Instance.CurrentCase.PipeSizes
                    If pipeSizes IsNot Nothing Then
                        Dim matl As Integer = CInt(GetMaterial(e.Cell.Record.Cells(8).Value))
                        ' Dependent cells are refreshed only when IsValidSize accepts the new
                        ' diameter with the row's current material and schedule. Otherwise only
                        ' the diameter itself is stored.
                        If pipeSizes.IsValidSize(result, matl, e.Cell.Record.Cells(12).Value) Then
                            'When user changes the nominal diameter, then the above two fields need to update
                            OnNominalDiameterSelectionChanged(e.Cell.Record)

                        End If

                    End If

                ElseIf column = 12 Then
                    Dim pipeSizes As PipeSizeList = FlarenetFramework.FlarenetApplication.Instance.CurrentCase.PipeSizes
                    If pipeSizes IsNot Nothing Then
                        Dim matl As Integer = CInt(GetMaterial(e.Cell.Record.Cells(8).Value))
                        ' Applies the same check to a new schedule, paired with the row's current
                        ' diameter.
                        If pipeSizes.IsValidSize(e.Cell.Record.Cells(11).Value, matl, result) Then
                            'When user changes the schedule, then the above two fields need to update
                            OnScheduleSelectionChanged(e.Cell.Record)

                        End If

                    End If


                End If

                ' Runs after ResetAllScheduleInfos or the dependent refresh, so the edited value
                ' is the last write to the unit operation.
                UpdateUnderlyingSource(row, column, result)

                RaiseEvent NodeUpdatedFromGrid(Me)

            Else
                Dim row = e.Cell.Record.DataItemIndex
                Dim column = e.Cell.Field.Index
                ' A cleared cell has no editor value and stores as an empty string.
                Dim result As String = Convert.ToString(e.Editor.Value)

                Dim unitOp As UnitOperationBase = Me.m_DictionaryUOs.Item(row)
                Dim datakey As String = Me.m_Table.Columns.Item(column).ExtendedProperties.Item("DataKey")
                unitOp.SetPropertyValue(datakey, result)

                ' Duty and the outlet temperature specification exclude each other. A non-empty
                ' value for one unsets the other on the unit operation and blanks the other's cell
                ' (25 or 26). Clearing either one leaves the other alone.
                If datakey = "Duty" And Not String.IsNullOrEmpty(result) Then
                    unitOp.SetPropertyValue("OutletTemperatureSpecification", SimVarBase(Of Double).UnsetValue.ToString)
                    e.Cell.Record.Cells.Item(25).Value = ""
                ElseIf datakey = "OutletTemperatureSpecification" And Not String.IsNullOrEmpty(result) Then
                    unitOp.SetPropertyValue("Duty", SimVarBase(Of Double).UnsetValue.ToString)
                    e.Cell.Record.Cells.Item(26).Value = ""
                End If

                RaiseEvent NodeUpdatedFromGrid(Me)
            End If
        End If


    End Sub
#End Region

#Region "Edit mode begin"
    ''' <summary>
    ''' Decides whether an edit is accepted. The combo branch checks only the pipe-class field. The
    ''' type test is exact, so an editor derived from XamComboEditor takes the text branch.
    ''' </summary>
    Private Sub xamDataGrid1_EditModeEnding(ByVal sender As Object, ByVal e As DataPresenter.Events.EditModeEndingEventArgs)
        If e.Cell.Record.DataItemIndex <> -1 Then
            If e.Editor.GetType.Equals(GetType(Infragistics.Windows.Editors.XamComboEditor)) Then
                If e.Cell.Field.Index = 15 Then
                    Dim usePipeClass As Boolean = GetIsUsePipeClass(e.Editor.Value)
                    If usePipeClass Then
                        Dim material As en_Material = GetMaterial(e.Cell.Record.Cells(8).Value)

                        'Check weather the pipeclass has been completed
                        If _NominalDiameterDict.Item(GetDiameterSourcesID(usePipeClass, material)).Count <= 0 Then
                            'pipe class is incomplete
                            MessageBox.Show(ResourcesMessage.Message_Incomplete_PipeClass)
                            e.AcceptChanges = False
                        Else
                            e.AcceptChanges = True
                        End If
                    End If
                End If

            Else
                ' Text edits are validated by the row's unit operation; a Nothing editor value is
                ' checked as an empty string.
                If xamDataGrid1.ActiveCell IsNot Nothing Then
                    Dim cell As DataPresenter.Cell = e.Cell
                    Dim strValue As String = String.Empty
                    If e.Editor.Value IsNot Nothing Then
                        strValue = e.Editor.Value.ToString
                    End If
                    e.AcceptChanges = ValidateTextEditorCell(cell, strValue)
                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' Duty and OutletTemperatureSpecification go through Validate, and all other keys go through
    ''' ValidateForView. An empty or Nothing message means the value is valid.
    ''' </summary>
    Private Function ValidateTextEditorCell(ByVal cell As Infragistics.Windows.DataPresenter.Cell, ByVal value As String) As Boolean
        Dim row = cell.Record.DataItemIndex
        Dim column = cell.Field.Index

        Dim unitOp As UnitOperationBase = Me.m_DictionaryUOs.Item(row)
        Dim datakey As String = Me.m_Table.Columns.Item(column).ExtendedProperties.Item("DataKey")

        Dim result As String = String.Empty

        If datakey = "Duty" Or datakey = "OutletTemperatureSpecification" Then
            result = unitOp.Validate(datakey, value)
        Else
            result = unitOp.ValidateForView(datakey, value)
        End If

        Return IIf(String.IsNullOrEmpty(result), True, False)

    End Function

#End Region

    ''' <summary>
    ''' Writes a value to the unit operation of the given data item index under the column's
    ''' DataKey, then raises NodeUpdatedFromGrid. Columns without a DataKey are skipped without
    ''' raising the event.
    ''' </summary>
    Private Sub UpdateUnderlyingSource(ByVal iRow As Integer, ByVal iCol As Integer, ByVal value As String)
        Dim oUnitOp As UnitOperationBase = Me.m_DictionaryUOs.Item(iRow)
        Dim datakey As String = Me.m_Table.Columns.Item(iCol).ExtendedProperties.Item("DataKey")

        If Not String.IsNullOrEmpty(datakey) Then
            oUnitOp.SetPropertyValue(datakey, value)
            RaiseEvent NodeUpdatedFromGrid(Me)
        End If
    End Sub

    Private Sub CVP_ToolTipOpening(ByVal sender As Object, ByVal e As System.Windows.Controls.ToolTipEventArgs)
        ' Marks the event handled, so no tooltip opens, when a cell value presenter's tooltip text
        ' is empty or only spaces.
        If sender.GetType.Equals(GetType(CellValuePresenter)) AndAlso _
           Not sender Is Nothing AndAlso _
            String.IsNullOrEmpty(CType(sender, CellValuePresenter).ToolTip.ToString.Trim) Then
            e.Handled = True

        End If
    End Sub
#End Region

#Region "Not Handling User Opearation"

    ''' <summary>
    ''' Each selected record is cast to DataRecord and mapped to its unit operation through its
    ''' DataItemIndex. The active record is used only when nothing is selected, and the event fires
    ''' only when at least one unit operation was found.
    ''' </summary>
    Private Sub OpenUnitOperationEditor()
        Dim ops As New List(Of UnitOperationBase)
        Dim selectedItemHolder = xamDataGrid1.SelectedItems

        If selectedItemHolder.Records.Count > 0 Then
            For Each rec In selectedItemHolder.Records
                ops.Add(Me.m_DictionaryUOs.Item(CType(rec, DataRecord).DataItemIndex))
            Next
        ElseIf xamDataGrid1.ActiveRecord IsNot Nothing Then
            ops.Add(Me.m_DictionaryUOs.Item(CType(xamDataGrid1.ActiveRecord, DataRecord).DataItemIndex))

        End If

        If ops.Count > 0 Then RaiseEvent GridDoubleClick(ops)
    End Sub

#End Region

#Region "Toolbar"

    Private Sub UltraButtonExcel_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim iVersionExcel As Integer = VersionOfExcel()
        Dim oDataPresenterExcelExportter As New Infragistics.Windows.DataPresenter.ExcelExporter.DataPresenterExcelExporter
        Dim oExportOption As New Infragistics.Windows.DataPresenter.ExcelExporter.ExportOptions

        ' Excel 2007 to 2016 get .xlsx, 2003 gets .xls, and any other detected version only shows
        ' a message. A failure to write or open the file shows its message.
        If iVersionExcel = 2007 Or iVersionExcel = 2010 Or iVersionExcel = 2013 Or iVersionExcel = 2016 Then
            'Excel 2007
            Dim sTempFileName As String = GetTempFileName(".xlsx")
            Try
                oDataPresenterExcelExportter.Export(xamDataGrid1, sTempFileName, Infragistics.Documents.Excel.WorkbookFormat.Excel2007, oExportOption)
                ' Process.Start opens the temporary file with whichever program the shell
                ' associates with its extension.
                Process.Start(sTempFileName)

            Catch ex As Exception
                MessageBox.Show(ex.Message)

            End Try

        ElseIf iVersionExcel = 2003 Then
            'Excel 2003
            Dim sTempFileName As String = GetTempFileName(".xls")
            Try
                oDataPresenterExcelExportter.Export(xamDataGrid1,
                                                    sTempFileName,
                                                    Infragistics.Documents.Excel.WorkbookFormat.Excel97To2003,
                                                    oExportOption)
                Process.Start(sTempFileName)

            Catch ex As Exception
                MessageBox.Show(ex.Message)

            End Try

        Else
            MessageBox.Show(ResourcesMessage.Message_Wrong_Excel_Version)

        End If

    End Sub

#End Region

    ''' <summary>
    ''' Acts only while the active cell is not in edit mode; during editing the editor gets the
    ''' keys. Arrow and Tab keys at the grid's edges are swallowed so the active cell stays put.
    ''' Enter moves to the cell below, and any other unmodified key starts edit mode so typing goes
    ''' into the cell.
    ''' </summary>
    Private Sub xamDataGrid1_PreviewKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        Dim grid As XamDataGrid = CType(sender, XamDataGrid)
        If grid.ActiveCell Is Nothing OrElse grid.ActiveCell.IsInEditMode Then
            Exit Sub

        End If

        Select Case e.Key
            Case Key.Enter
                ' Deferred through the dispatcher so the move happens after this key event has
                ' finished.
                Me.Dispatcher.BeginInvoke(Sub() Go2NextRow(grid))
                e.Handled = True

            Case Key.Escape
                grid.ActiveCell.EndEditMode()
                e.Handled = True

            Case Key.Right
                If grid.ActiveCell.Field.Index = grid.FieldLayouts.Item(0).Fields.Count - 1 Then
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
                    If grid.ActiveCell.Field.Index = grid.FieldLayouts.Item(0).Fields.Count - 1 Then
                        e.Handled = True
                    Else
                        grid.ActiveCell.EndEditMode()
                    End If

                End If

            Case Key.Up
                If grid.ActiveRecord.Index = 0 Then
                    e.Handled = True
                Else
                    grid.ActiveCell.EndEditMode()
                End If

            Case Key.Down
                ' Compares the record index with the DataItems count, so Down is swallowed on the
                ' last row.
                If grid.ActiveRecord.Index = grid.DataItems.Count - 1 Then
                    e.Handled = True
                Else
                    grid.ActiveCell.EndEditMode()
                End If

            Case Else
                If Keyboard.Modifiers = ModifierKeys.None Then
                    'start edit mode when type any characters on the key board
                    grid.ExecuteCommand(DataPresenter.DataPresenterCommands.StartEditMode)

                End If

        End Select
    End Sub


    Private Sub Go2NextCell(ByRef grid As XamDataGrid)
        grid.ExecuteCommand(DataPresenter.DataPresenterCommands.CellNextByTab)

    End Sub

    ''' <summary>
    ''' Runs the grid's CellBelow command; Enter reaches it through the dispatcher.
    ''' </summary>
    Private Sub Go2NextRow(ByRef grid As XamDataGrid)
        grid.ExecuteCommand(DataPresenter.DataPresenterCommands.CellBelow)

    End Sub

#End Region

#End Region

End Class
