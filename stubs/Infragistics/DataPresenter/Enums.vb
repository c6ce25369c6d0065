' Stands in for the Infragistics XamDataGrid for this project: the enumerations the screens set.
Namespace Infragistics.Windows.DataPresenter

    ''' <summary>Where a field is pinned; FixedToNearSide is the same place as FixedToNearEdge.</summary>
    Public Enum FixedFieldLocation
        Scrollable = 0
        FixedToNearEdge = 1
        FixedToNearSide = 1
    End Enum

    ''' <summary>UI shown for the fixed-field area.</summary>
    Public Enum FixedFieldUIType
        [Default]
        None
        Splitter
    End Enum

    ''' <summary>What a click on a cell does.</summary>
    Public Enum CellClickAction
        [Default]
        EnterEditModeIfAllowed
        EditCell
        EditAndSelectCell
        SelectCell
        SelectRecord
    End Enum

    ''' <summary>Record selector column; None and Never both hide it.</summary>
    Public Enum RecordSelectorLocation
        [Default]
        None
        Never
    End Enum

    ''' <summary>Clipboard keys the grid honours.</summary>
    <Flags>
    Public Enum AllowClipboardOperations
        None = 0
        Copy = 1
        Cut = 2
        Paste = 4
    End Enum

    ''' <summary>How fields fill the grid's width when AutoFit is on.</summary>
    Public Enum AutoFitMode
        [Default]
        OnlyWithVisibleDefaultFieldLayout
        ExtendLastField
        Never
    End Enum

    ''' <summary>What PerformAutoSize measures.</summary>
    Public Enum FieldAutoSizeOptions
        None = 0
        Label = 1
        DataCells = 2
        All = 3
    End Enum

    ''' <summary>Which records PerformAutoSize measures.</summary>
    Public Enum FieldAutoSizeScope
        [Default]
        AllRecords
    End Enum

    ''' <summary>Accepted; every record is loaded at once here.</summary>
    Public Enum RecordLoadMode
        [Default]
        LoadOnDemand
    End Enum

    ''' <summary>When a grid writes edits (accepted; edits are written at the end of edit mode).</summary>
    Public Enum UpdateMode
        [Default]
        OnLostFocus
    End Enum

End Namespace
