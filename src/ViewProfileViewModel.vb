Imports FlarenetFramework
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports SizingCorrelation
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Data
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media.Imaging
Imports System.IO
Imports Infragistics.Win.Printing

''' <summary>
''' View model for the profile dialog. It holds the relief sources of the current scenario, the
''' property chosen for the chart, and a DataTable of node values for the grid. Each command takes
''' the displayed FrameworkElement as its parameter.
''' </summary>
Public Class ViewProfileViewModel
    Implements INotifyPropertyChanged

#Region " Enums "
    ''' <summary>
    ''' Says whether the chart or the grid is the content being shown.
    ''' </summary>
    Public Enum ChartGridVisibility
        Chart
        Grid
    End Enum

    ''' <summary>
    ''' The declaration order sets the order of the Properties list, so SelectedPropertyIndex 0 is
    ''' Pressure. It also matches table columns 1 to 8 built in InitializeSourcesTable.
    ''' </summary>
    Friend Enum SourceProperty
        Pressure
        Temperature
        MassFlow
        MolarFlow
        MachNo
        Noise
        RVS
        PresTotal
    End Enum

#End Region 'Enums

#Region " Class Declarations "

    Private _Sources As New ObservableCollection(Of SourceBase)
    Private _SelectedSource As SourceBase
    Private _Properties As ObservableCollection(Of String)
    Private _SelectedPropertyIndex As Integer
    ''' <summary>
    ''' Cache of the pipes on each source's flow path, filled once per source. RefreshData replaces
    ''' it with an empty dictionary.
    ''' </summary>
    Public _FlowPathDict As IDictionary(Of SourceBase, IList(Of Pipe))
    ''' <summary>
    ''' Holds Nothing for a source whose flow path does not end in a FlareTip, so a key can be
    ''' present with no tip.
    ''' </summary>
    Private _TipDict As IDictionary(Of SourceBase, FlareTip)
    Private _SourcesTable As New DataTable
    Private _DisplayContent As ChartGridVisibility
    Private _IsShowProfile As Boolean = False
    Private _DisplayText As String

    ''' <summary>
    ''' A single printer is reused, so its preview dialog and print document last as long as this
    ''' view model.
    ''' </summary>
    Private _Printer As New ViewPrifolePrinter

#End Region 'Class Declarations

#Region " Constructors "

    ''' <summary>
    ''' The order matters. InitializeSourcesTable must add the columns before RefreshData selects a
    ''' source and fills rows by column index. PopulateProperties leaves the index at -1, so setting
    ''' it to 0 here really changes it and raises the notification.
    ''' </summary>
    Public Sub New()
        PopulateProperties()
        InitializeSourcesTable()
        RefreshData()
        SelectedPropertyIndex = 0
    End Sub

#End Region 'Constructors

#Region " Declarations "

    ''' <summary>
    ''' One of these is raised on every assignment to SelectedSource, even when the same source is
    ''' assigned again.
    ''' </summary>
    Public Event DisableExcelButtonEvent()
    Public Event EnableExcelButtonEvent()

    Public Property Sources As IList(Of SourceBase)
        Get
            Return _Sources
        End Get
        Private Set(value As IList(Of SourceBase))
            If value Is _Sources Then
                Return
            Else
                _Sources = value
                NotifyPropertychanged("Sources")
            End If
        End Set
    End Property

    ''' <summary>
    ''' There is no equality check, so assigning the current source again reruns validation and
    ''' rebuilds the table.
    ''' </summary>
    Public Property SelectedSource As SourceBase
        Get
            Return _SelectedSource
        End Get
        Set(value As SourceBase)

            _SelectedSource = value
            Dim currentScenario As Scenario = Nothing
            If FlarenetApplication.Instance.CurrentCase IsNot Nothing Then currentScenario = FlarenetApplication.Instance.CurrentCase.CurrentScenario
            If currentScenario Is Nothing OrElse currentScenario.Dirty Then
                IsShowProfile = False
                DisplayText = FnetResources.ResourcesXaml.Label_CalIncomplete
                RaiseEvent DisableExcelButtonEvent()
            ElseIf ValidateSource(value, currentScenario) Then
                ' Must run before UpdateSourcesTable, which reads _FlowPathDict(source) and
                ' _TipDict without adding entries.
                UpdateFlowPathDict(value)
                UpdateSourcesTable(value)
                IsShowProfile = True
                RaiseEvent EnableExcelButtonEvent()
            Else
                ClearSourcesTable()
                IsShowProfile = False
                DisplayText = FnetResources.ResourcesXaml.Label_NoFlowPath
                RaiseEvent DisableExcelButtonEvent()
            End If

            ' Raised after IsShowProfile and DisplayText are set, so listeners see the new state
            ' together.
            NotifyPropertychanged("SelectedSource")
        End Set
    End Property

    Public Property Properties As IList(Of String)
        Get
            Return _Properties
        End Get
        Private Set(value As IList(Of String))
            If value Is _Properties Then
                Return
            Else
                _Properties = value
                NotifyPropertychanged("Properties")
            End If
        End Set
    End Property

    Public Property SelectedPropertyIndex As Integer
        Get
            Return _SelectedPropertyIndex
        End Get
        Set(value As Integer)
            ' Setting the same index raises no notification.
            If value = _SelectedPropertyIndex Then
                Return
            Else
                _SelectedPropertyIndex = value
                NotifyPropertychanged("SelectedPropertyIndex")
            End If
        End Set
    End Property

    Public Property SourcesTable As DataTable
        Get
            Return _SourcesTable
        End Get
        Set(value As DataTable)
            If value Is _SourcesTable Then
                Return
            Else
                _SourcesTable = value
                NotifyPropertychanged("SourcesTable")
            End If
        End Set
    End Property

    Public Property DisplayContent As ChartGridVisibility
        Get
            Return _DisplayContent
        End Get
        Set(value As ChartGridVisibility)
            If value = _DisplayContent Then
                Return
            Else
                _DisplayContent = value
                NotifyPropertychanged("DisplayContent")
            End If
        End Set
    End Property

    Public Property IsShowProfile As Boolean
        Get
            Return _IsShowProfile
        End Get
        Set(value As Boolean)
            If value = _IsShowProfile Then
                Return
            Else
                _IsShowProfile = value
                NotifyPropertychanged("IsShowProfile")
            End If
        End Set
    End Property

    Public Property DisplayText
        Get
            Return _DisplayText
        End Get
        Set(value)
            ' This compares references, so an equal string held in a different instance still
            ' counts as a change.
            If value Is _DisplayText Then
                Return
            Else
                _DisplayText = value
                NotifyPropertychanged("DisplayText")
            End If
        End Set
    End Property

#Region " Commands "

    ''' <summary>
    ''' Created on first access and then reused. The command parameter is passed straight to
    ''' CopyToClipBoard as the element to render.
    ''' </summary>
    Public ReadOnly Property CopyCommand As ICommand
        Get
            If _CopyCommand Is Nothing Then
                _CopyCommand = New FnetUtilities.RelayCommand(AddressOf CopyToClipBoard)
            End If
            Return _CopyCommand
        End Get
    End Property

    Private _CopyCommand As ICommand

    Public ReadOnly Property SaveMetaFileCommand
        Get
            If _SaveMetaFileCommand Is Nothing Then
                _SaveMetaFileCommand = New FnetUtilities.RelayCommand(AddressOf SaveMetaFile)
            End If
            Return _SaveMetaFileCommand
        End Get
    End Property

    Private _SaveMetaFileCommand As ICommand

    Public ReadOnly Property SaveGridCommand
        Get
            If _SaveGridCommand Is Nothing Then
                _SaveGridCommand = New FnetUtilities.RelayCommand(AddressOf SaveGrid)
            End If
            Return _SaveGridCommand
        End Get
    End Property

    Private _SaveGridCommand As ICommand

    Public ReadOnly Property PrintPreviewCommand
        Get
            If _PrintPreviewCommand Is Nothing Then
                _PrintPreviewCommand = New FnetUtilities.RelayCommand(AddressOf Preview)
            End If
            Return _PrintPreviewCommand
        End Get
    End Property

    Private _PrintPreviewCommand As ICommand

    Public ReadOnly Property PrintCommand
        Get
            If _PrintCommand Is Nothing Then
                _PrintCommand = New FnetUtilities.RelayCommand(AddressOf Print)
            End If
            Return _PrintCommand
        End Get
    End Property

    Private _PrintCommand As ICommand

#End Region 'Commands


#End Region 'Declarations

#Region " Methods/Functions "
    ''' <summary>
    ''' Both caches are replaced before a source is selected, because the SelectedSource setter
    ''' fills them. This makes flow paths and tips come from the current network.
    ''' </summary>
    Public Sub RefreshData()
        PopulateSources()
        _FlowPathDict = New Dictionary(Of SourceBase, IList(Of Pipe))
        _TipDict = New Dictionary(Of SourceBase, FlareTip)

        ' When there are no sources this assigns Nothing, which shows the no-flow-path message and
        ' clears the table.
        SelectedSource = Sources.FirstOrDefault
    End Sub

    ''' <summary>
    ''' Notify the property changed event.
    ''' </summary>
    ''' <param name="name">The name of the property.</param>
    Private Sub NotifyPropertychanged(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    ''' <summary>
    ''' Populate source list.
    ''' </summary>
    Private Sub PopulateSources()
        ' Without a case and scenario, Sources keeps its earlier contents.
        If FlarenetApplication.Instance.CurrentCase IsNot Nothing AndAlso FlarenetApplication.Instance.CurrentCase.CurrentScenario IsNot Nothing Then
            ' Keeps unit operations that have source data in the current scenario and are not
            ' Ignored. The query is deferred and runs in the loop below, after Clear.
            Dim sources = From u In FlarenetApplication.Instance.CurrentCase.GetUnitOps() Where FlarenetApplication.Instance.CurrentCase.CurrentScenario.GetSourceData(u.UID) IsNot Nothing AndAlso Not FlarenetApplication.Instance.CurrentCase.CurrentScenario.GetSourceData(u.UID).Ignored Select u
            ' Works on the existing collection in place. The Sources setter is not used, so no
            ' "Sources" notification is raised here.
            Me.Sources.Clear()

            For Each source As SourceBase In sources.OfType(Of SourceBase)()
                Me.Sources.Add(source)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Populate properties list.
    ''' </summary>
    Private Sub PopulateProperties()
        Dim values As Array = [Enum].GetValues(GetType(SourceProperty))
        Dim sourceProperties As New List(Of String)

        For Each value In values
            Select Case CType(value, SourceProperty)
                Case SourceProperty.Pressure
                    sourceProperties.Add(FnetResources.Resources.Enum_SourceProperty_Pressure)
                Case SourceProperty.Temperature
                    sourceProperties.Add(FnetResources.Resources.Enum_SourceProperty_Temperature)
                Case SourceProperty.MassFlow
                    sourceProperties.Add(FnetResources.Resources.Enum_SourceProperty_MassFlow)
                Case SourceProperty.MolarFlow
                    sourceProperties.Add(FnetResources.Resources.Enum_SourceProperty_MolarFlow)
                Case SourceProperty.MachNo
                    sourceProperties.Add(FnetResources.Resources.Enum_SourceProperty_MachNo)
                Case SourceProperty.Noise
                    sourceProperties.Add(FnetResources.Resources.Enum_SourceProperty_Noise)
                Case SourceProperty.RVS
                    ' RVS takes the RhoV2 label, matching column 7, which is filled from
                    ' result.RhoV2.
                    sourceProperties.Add(FnetResources.Resources.Enum_SourceProperty_RhoV2)
                Case SourceProperty.PresTotal
                    sourceProperties.Add(FnetResources.Resources.Enum_SourceProperty_PresTotal)
            End Select
        Next
        Properties = New ObservableCollection(Of String)(sourceProperties)
        ' Set to -1 so that the constructor's later assignment of 0 is seen as a change.
        SelectedPropertyIndex = -1
    End Sub
#End Region 'Methods/Functions

#Region " Helper Methods/Functions "

    ''' <summary>
    ''' Get flow path from specified source.
    ''' </summary>
    ''' <param name="source">FlareNET source.</param>
    ''' <returns>List of pipes or compressors.</returns>
    Private Function GetFlowPath(source As SourceBase) As IList(Of Pipe)
        Dim flowPath As Dictionary(Of Guid, UnitOperationBase).ValueCollection = source.SrcData.FlowPath.Values
        _TipDict(source) = Nothing
        ' The last value of the path, if any, is treated as its end. The type match is exact, so
        ' a type derived from FlareTip is not kept.
        If flowPath.LastOrDefault() IsNot Nothing AndAlso flowPath.LastOrDefault.[GetType]().Equals(GetType(FlareTip)) Then
            _TipDict(source) = DirectCast(flowPath.LastOrDefault, FlareTip)
        End If
        ' Only Pipe instances are returned. The tip and any other unit operations on the path add
        ' no pipe rows.
        Return flowPath.OfType(Of Pipe)().ToList()
    End Function

    ''' <summary>
    ''' Initialize sources table.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitializeSourcesTable()
        ' Column order is fixed: node name, then the eight values in SourceProperty order.
        ' GetColumnCaption and UpdateSourcesTable index by these positions. The column names also
        ' serve as unit lookup keys.
        Dim table As DataTable = _SourcesTable
        table.Columns.Add("Node", GetType(String))
        table.Columns.Add("Pressure", GetType(DoubleSimVar))
        table.Columns.Add("Temperature", GetType(DoubleSimVar))
        table.Columns.Add("MassFlow", GetType(DoubleSimVar))
        table.Columns.Add("MolarFlow", GetType(DoubleSimVar))
        table.Columns.Add("MachNo", GetType(DoubleSimVar))
        table.Columns.Add("Noise", GetType(DoubleSimVar))
        table.Columns.Add("RVS", GetType(DoubleSimVar))
        table.Columns.Add("TotalPressure", GetType(DoubleSimVar))
    End Sub

    ''' <summary>
    ''' Update flow path dictionary.
    ''' </summary>
    ''' <param name="source">FlareNET source.</param>
    Private Sub UpdateFlowPathDict(source As SourceBase)
        ' A source's path is computed once and served from the cache until RefreshData.
        If Not _FlowPathDict.Keys.Contains(source) Then
            _FlowPathDict.Add(source, GetFlowPath(source))
        End If
    End Sub

    ''' <summary>
    ''' Validate source for view profile.
    ''' </summary>
    ''' <param name="source">FlareNet source.</param>
    ''' <returns>Is source valid or not.</returns>
    Private Function ValidateSource(source As SourceBase, scen As Scenario) As Boolean

        If source Is Nothing Then
            Return False
        Else
            ' The whole scenario is analysed on every selection. Apart from the null check the
            ' result does not depend on the source, so one loop rejects every source.
            Dim topo = New NetworkSolver.TopologyAnalysis()
            topo.AnalyzeNetworkForSingleScenario(scen)
            If topo.isLooped(scen) Then
                Return False
            Else
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Update sources table.
    ''' </summary>
    ''' <param name="source"></param>
    ''' <remarks></remarks>
    Private Sub UpdateSourcesTable(source As SourceBase)
        'Clear sources table.
        Dim table As DataTable = _SourcesTable
        ' Only the rows are cleared. The columns stay, and their captions are rewritten below on
        ' every update.
        table.Rows.Clear()

        'Add units to column captions.
        Dim column As DataColumn
        Dim newRow As DataRow

        For i = 0 To table.Columns.Count - 1
            column = table.Columns(i)
            Dim caption = GetColumnCaption(i)
            ' "TotalPressure" becomes "Pressure", so total pressure takes the same unit as static
            ' pressure.
            Dim unit = XmlUtility.GetUnitString(column.ColumnName.Replace("Total", ""))

            If String.IsNullOrEmpty(unit) Then
                column.Caption = caption
            Else
                ' The caption takes two lines, the name and then the unit in brackets, such as
                ' "(unit)".
                column.Caption = caption + vbCrLf + String.Format("({0})", unit)
            End If
        Next

        'Add data of source itself.
        newRow = table.NewRow()
        ' The source's own row fills only the name and its calculated pressure. The other cells
        ' stay DBNull.
        newRow(0) = source.Name
        newRow(1) = source.SrcData.PresCalc
        table.Rows.Add(newRow)

        'Add data of flow path.
        Dim piplist As IList(Of Pipe) = _FlowPathDict(source)

        ' Each pipe adds two rows, one for its From node and one for its To node.
        For Each p As Pipe In piplist
            Dim newRowFrom = table.NewRow()
            Dim newRowTo = table.NewRow()
            newRowFrom(0) = p.GetConnectionObjectByPosition(ConnectionPosition.From).Name
            newRowTo(0) = p.GetConnectionObjectByPosition(ConnectionPosition.[To]).Name
            Dim result As Result = p.ResObj
            ' For the two-ended results, index 0 is the From end and 1 is the To end. MassFlow,
            ' MolarFlow and Noise hold a single value that is copied into both rows.
            newRowFrom(1) = result.PresProp(0)
            newRowTo(1) = result.PresProp(1)
            newRowFrom(2) = result.Temperature(0)
            newRowTo(2) = result.Temperature(1)
            newRowFrom(3) = result.MassFlow
            newRowTo(3) = result.MassFlow
            newRowFrom(4) = result.MolarFlow
            newRowTo(4) = result.MolarFlow
            newRowFrom(5) = result.MachNo(0)
            newRowTo(5) = result.MachNo(1)
            newRowFrom(6) = result.Noise
            newRowTo(6) = result.Noise
            newRowFrom(7) = result.RhoV2(0)
            newRowTo(7) = result.RhoV2(1)
            newRowFrom(8) = result.PresTotal(0)
            newRowTo(8) = result.PresTotal(1)

            ' Negative mass flow means flow runs from the To end to the From end. The rows are
            ' swapped so the table lists nodes in flow direction. Zero counts as forward.
            If result.MassFlow.Value >= 0.0 Then
                table.Rows.Add(newRowFrom)
                table.Rows.Add(newRowTo)
            Else
                table.Rows.Add(newRowTo)
                table.Rows.Add(newRowFrom)
            End If
        Next p

        'Add data of flow tip.
        If _TipDict.ContainsKey(source) AndAlso _TipDict(source) IsNot Nothing Then
            Dim tip As FlareTip = _TipDict(source)
            newRow = table.NewRow()
            newRow(0) = tip.Name
            newRow(1) = tip.ResObj.PresStatic(1)
            table.Rows.Add(newRow)
        End If
    End Sub

    ''' <summary>
    ''' Clear source table.
    ''' </summary>
    Private Sub ClearSourcesTable()
        If _SourcesTable IsNot Nothing Then
            _SourcesTable.Rows.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Get column caption of sources table by index.
    ''' </summary>
    ''' <param name="index">Column index.</param>
    ''' <returns>Column caption.</returns>
    Private Function GetColumnCaption(index As Integer) As String
        ' The cases must match the column order of InitializeSourcesTable. Column 1 takes the
        ' static-pressure caption. An index outside 0 to 8 returns Nothing.
        Select Case index
            Case 0
                Return FnetResources.Resources.Caption_Node
            Case 1
                Return FnetResources.Resources.Enum_StaticPressure
            Case 2
                Return FnetResources.Resources.Enum_SourceProperty_Temperature
            Case 3
                Return FnetResources.Resources.Enum_SourceProperty_MassFlow
            Case 4
                Return FnetResources.Resources.Enum_SourceProperty_MolarFlow
            Case 5
                Return FnetResources.Resources.Enum_SourceProperty_MachNo
            Case 6
                Return FnetResources.Resources.Enum_SourceProperty_Noise
            Case 7
                Return FnetResources.Resources.Enum_SourceProperty_RhoV2
            Case 8
                Return FnetResources.Resources.Enum_SourceProperty_PresTotal
        End Select
    End Function

    ''' <summary>
    ''' Copy view profile to clipboard.
    ''' </summary>
    ''' <param name="element">View profile control.</param>
    Private Sub CopyToClipBoard(element As FrameworkElement)
        ' Does nothing while the profile is hidden, such as for a dirty scenario or a looped
        ' network.
        If IsShowProfile Then
            Dim render As RenderTargetBitmap = GetRenderTargetBitmap(element)
            Clipboard.SetImage(render)
        End If
    End Sub

    ''' <summary>
    ''' Save view profile to meta file.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SaveMetaFile(element As FrameworkElement)
        If IsShowProfile Then
            Dim dlg As New Forms.SaveFileDialog

            dlg.Filter = "JPEG (*.jpg;*.jpeg;*.jpe;*.jfif)|*.jpg;*.jpeg;*.jpe;*.jfif"
            dlg.FilterIndex = 1
            dlg.OverwritePrompt = True
            dlg.Title = FnetResources.Resources.Title_SaveProfileImage

            ' Cancel also passes this test. The empty FileName check below is what keeps a
            ' cancelled dialog from writing a file.
            If dlg.ShowDialog() <> Forms.DialogResult.None Then
                Dim render As RenderTargetBitmap = GetRenderTargetBitmap(element)

                Dim encoder As New JpegBitmapEncoder()
                encoder.Frames.Add(BitmapFrame.Create(render))

                If Not String.IsNullOrEmpty(dlg.FileName) Then
                    ' Creates or truncates the file. OverwritePrompt has already asked the user
                    ' before replacing one. A file that cannot be created shows the failure
                    ' message too.
                    Dim stream As FileStream = Nothing
                    Try
                        stream = File.Create(dlg.FileName)
                        encoder.Save(stream)
                    Catch ex As Exception
                        MessageBox.Show(String.Format(CultureInfo.InvariantCulture, "{0} {1}!", FnetResources.ResourcesMessage.Message_FailtoSave, dlg.FileName))
                    Finally
                        ' Close the stream
                        If stream IsNot Nothing Then stream.Close()
                    End Try
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Save sources table to text file.
    ''' </summary>
    ''' <param name="o"></param>
    ''' <remarks></remarks>
    Private Sub SaveGrid(ByVal o As Object)
        ' Needs at least one row. Saving from a hidden profile or an empty table does nothing.
        If IsShowProfile AndAlso _SourcesTable IsNot Nothing AndAlso _SourcesTable.Rows.Count > 0 Then
            Dim dlg As New Forms.SaveFileDialog

            dlg.Filter = "Text File (*.txt)|*.txt"
            dlg.FilterIndex = 1
            dlg.OverwritePrompt = True
            dlg.Title = FnetResources.Resources.Title_SaveProfileTxt

            If dlg.ShowDialog() <> Forms.DialogResult.None Then
                If Not String.IsNullOrEmpty(dlg.FileName) Then
                    ' The Using block closes the file on the error path as well. The message box
                    ' only reports the failure, also of a file that cannot be created.
                    Try
                        Using txt As StreamWriter = File.CreateText(dlg.FileName)
                            Dim count As Integer = _SourcesTable.Columns.Count

                            For Each row As DataRow In _SourcesTable.Rows

                                For j As Integer = 0 To count - 1
                                    ' Only the node name is quoted. A cell that is still DBNull
                                    ' writes nothing, so the source row looks like
                                    ' "name",p,,,,,,,.
                                    If j = 0 Then
                                        txt.Write("""")
                                        txt.Write(row(j))
                                        txt.Write("""")
                                    Else
                                        txt.Write(row(j))
                                    End If

                                    ' Commas go between fields, with none after the last.
                                    If j < (count - 1) Then
                                        txt.Write(",")
                                    End If
                                Next 'j

                                txt.WriteLine()
                            Next 'row

                            txt.Flush()
                        End Using
                    Catch ex As Exception
                        MessageBox.Show(String.Format(CultureInfo.InvariantCulture, "{0} {1}!", FnetResources.ResourcesMessage.Message_FailtoSave, dlg.FileName))
                    End Try
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Render view profile to a bitmap.
    ''' </summary>
    ''' <remarks></remarks>
    Private Function GetRenderTargetBitmap(element As FrameworkElement) As RenderTargetBitmap
        ' At 96 DPI one pixel equals one device-independent unit, so the bitmap matches the
        ' element's layout size, rounded by CInt.
        Dim render = New RenderTargetBitmap(CInt(element.ActualWidth), CInt(element.ActualHeight), 96.0, 96.0, Media.PixelFormats.Pbgra32)
        render.Render(element)
        Return render
    End Function

    ''' <summary>
    ''' Print preview view profile header.
    ''' </summary>
    ''' <param name="element">View profile control.</param>
    Private Sub Preview(element As FrameworkElement)

        ' Printing errors show their message. The stream is closed only after Preview returns,
        ' because the modal preview reads it while it is open.
        If IsShowProfile Then
            Dim imageStream = GetImageStream(element)
            Try
                _Printer.Preview(SelectedSource.Name, imageStream, element.ActualWidth, element.ActualHeight)
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            Finally
                If imageStream IsNot Nothing Then imageStream.Close()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Print view profile.
    ''' </summary>
    ''' <param name="element">View profile control.</param>
    Private Sub Print(element As FrameworkElement)

        ' PrintDocument.Print runs the page handler before it returns, so the stream is still open
        ' while the image is read.
        If IsShowProfile Then
            Dim imageStream = GetImageStream(element)
            Try
                _Printer.Print(SelectedSource.Name, imageStream, element.ActualWidth, element.ActualHeight)
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            Finally
                If imageStream IsNot Nothing Then imageStream.Close()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Get image stream for view profile.
    ''' </summary>
    ''' <param name="element">View profile control.</param>
    ''' <returns>The stream.</returns>
    Private Function GetImageStream(element As FrameworkElement) As MemoryStream
        ' PNG is used for printing, while SaveMetaFile writes JPEG. The caller owns the returned
        ' stream and must close it.
        Dim render As RenderTargetBitmap = GetRenderTargetBitmap(element)
        Dim enc As New PngBitmapEncoder()
        enc.Frames.Add(BitmapFrame.Create(render))
        Dim memstm As MemoryStream = New MemoryStream
        enc.Save(memstm)

        Return memstm
    End Function
#End Region 'Helper Methods/Functions

#Region " INotifyPropertyChanged "

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region 'INotifyPropertyChanged

#Region " Printer Class "
    ''' <summary>
    ''' Flare Overview Printer Class
    ''' </summary>
    ''' <remarks>
    ''' This class implements the details of preview and print.
    ''' </remarks>
    Friend Class ViewPrifolePrinter

#Region " Declarations "

        'The print document
        Private _PrintDocument As New UltraPrintDocument
        'The print preview
        Private _PrintPreDialog As New UltraPrintPreviewDialog

        'The top margin on the page
        Private TopMargin As Integer = 0
        'The bottom margin on the page
        Private BottomMargin As Integer = 0
        'The left margin on the page
        Private LeftMargin As Integer = 0
        'The right margin on the page
        Private RightMargin As Integer = 0
        'Total width of the page in pixels (using the printer Dpi)
        Private TotalPageWidth As Integer = 0
        'Total height of the page in pixels (using the printer Dpi)
        Private TotalPageHeight As Integer = 0
        'Page width less the margins in pixels (using the printer Dpi)
        Private PageContentWidth As Integer = 0
        'Page height less the margins in pixels (using the printer Dpi)
        Private PageContentHeight As Integer = 0
        'The default row height which is the maximum Dpi of the printer
        Private DefaultRowHeight As Integer = 0
        'Used to align the text in the cells to the left middle
        Private DefaultCellformat As StringFormat = New StringFormat(StringFormatFlags.NoWrap Or StringFormatFlags.LineLimit)
        'The default foreground brush
        Private DefaultForeBrush As SolidBrush = New SolidBrush(Color.Black)
        'The extra leeway between top and bottom of cell text leaving whitespace 
        Private VerticalCellLeeway As Single = 10.0F
        'The printing font 
        Private DefaultPrintingFont As Drawing.Font
        'The default page header height in pixels 10 lines high
        Private DefaultPageHeaderHeight As Integer = 0
        'The default grid header height in pixels 3 lines high
        Private DefaultGridHeaderHeight As Integer = 0
        'The default bottom summary in terms of pixel height 3 lines high
        Private DefaultPageBottomHeight As Integer = 0
        'Printing object type index for ultrawindatagrid band.
        Private PrintingObjectTypeIndex As Integer = 0
        Private PrintingObjectTypeIndexChanged As Boolean = True
        'Souce name 
        Private _SourceName As String
        'Chart image stream
        Private _ImageStream As Stream
        Private _Width As Double
        Private _Height As Double

#End Region 'Declarations

#Region " Constructors "

        ''' <summary>
        ''' Page constants are read once, from the default printer, when the printer is constructed.
        ''' With no printer installed they stay zero until a preview or print finds one.
        ''' </summary>
        Public Sub New()
            InitializePrintingConstants()
            _PrintPreDialog.Document = _PrintDocument
            _PrintPreDialog.ControlBox = True
            _PrintPreDialog.PrintDialogButtonVisible = True

            ' Attached once. Every preview or print calls the same handler, which reads the fields
            ' set by Preview or Print.
            AddHandler _PrintDocument.PrintPage, AddressOf PrintDocument_PrintPage

        End Sub

#End Region ' Constructors

#Region " Public Methods "

        ''' <summary>
        ''' preview
        ''' </summary>
        ''' <param name="source">Source name</param>
        ''' <param name="stream">Image stream</param>
        ''' <param name="width">Image width</param>
        ''' <param name="height">Image height</param>
        ''' <remarks></remarks>
        Public Sub Preview(source As String, stream As Stream, width As Double, height As Double)

            ' Stored in fields because PrintPage reads them later, while the document is rendered.
            _SourceName = source
            _ImageStream = stream
            _Width = width
            _Height = height


            ' Without an installed printer only a warning is shown and no dialog opens.
            If (PrinterSettings.InstalledPrinters.Count > 0) Then
                _PrintPreDialog.ShowDialog()
            Else
                MessageBox.Show(FnetResources.ResourcesMessage.Message_NoPrinter, "Warning")
            End If

        End Sub

        ''' <summary>
        ''' print
        ''' </summary>
        ''' <param name="source">Source name</param>
        ''' <param name="stream">Image stream</param>
        ''' <param name="width">Image width</param>
        ''' <param name="height">Image height</param>
        ''' <remarks></remarks>
        Public Sub Print(source As String, stream As Stream, width As Double, height As Double)

            _SourceName = source
            _ImageStream = stream
            _Width = width
            _Height = height

            If (PrinterSettings.InstalledPrinters.Count > 0) Then
                _PrintDocument.Print()
            Else
                MessageBox.Show(FnetResources.ResourcesMessage.Message_NoPrinter, "Warning")
            End If

        End Sub

#End Region

#Region " Private Methods "

        ''' <summary>
        ''' Set all the constants using the printer settings
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub InitializePrintingConstants()

            ' We need to get our Dpi and margins from the default printer
            If (PrinterSettings.InstalledPrinters.Count > 0) Then
                ' Set the margins
                TopMargin = _PrintDocument.DefaultPageSettings.Margins.Top
                ' Margins and paper size come in hundredths of an inch. Nothing below converts
                ' them by DPI, so all layout uses those units.
                BottomMargin = _PrintDocument.DefaultPageSettings.Margins.Bottom
                LeftMargin = _PrintDocument.DefaultPageSettings.Margins.Left
                RightMargin = _PrintDocument.DefaultPageSettings.Margins.Right
                ' we really want the smallest margins we can get to optimize the printable page area 
                TopMargin /= 2
                ' /= divides as a Double, then rounds back to Integer using banker's rounding. A
                ' margin of 75 becomes 38, and 25 becomes 12.
                LeftMargin /= 2
                RightMargin /= 2
                BottomMargin /= 2

                ' this is in hundredths of an inch
                ' We need to calc total paper size in pixels using the PrinterResolution which is in Dpi (dots per inch) 
                TotalPageHeight = _PrintDocument.DefaultPageSettings.PaperSize.Height
                TotalPageWidth = _PrintDocument.DefaultPageSettings.PaperSize.Width
                ' Page content width is the total width less margins
                PageContentWidth = TotalPageWidth - LeftMargin - RightMargin
                ' For example, a paper size of 850 by 1100 with margins of 100 halved to 50 gives
                ' a content area of 750 by 1000.
                PageContentHeight = TotalPageHeight - TopMargin - BottomMargin

                ' Define the default font to be used for printing
                DefaultPrintingFont = New Drawing.Font("Arial", 8.0F, Drawing.FontStyle.Regular, GraphicsUnit.Point)

                ' how much room is needed for each row in the grid, overall cell text is based on the default font size
                DefaultRowHeight = CInt((DefaultPrintingFont.Size * 0.72 + VerticalCellLeeway))
                ' Allow trimming of the end of text if we run out of space in the cell
                DefaultCellformat.Trimming = StringTrimming.EllipsisCharacter

                ' We have 10 rows of header to print
                DefaultPageHeaderHeight = DefaultRowHeight * 10
                ' for grid header we only want say three rows to determin the grid header height
                DefaultGridHeaderHeight = DefaultRowHeight * 3
                ' Our bottom summary
                DefaultPageBottomHeight = DefaultRowHeight * 3
            End If

        End Sub

        ''' <summary>
        ''' Overide this function so we can modify the printer settings if required 
        ''' We control all aspects of the printing so we never need to overide any other functions
        ''' </summary>
        ''' <param name="sender">The print document sending this event</param>
        ''' <param name="e">The print page parameters</param>
        ''' <remarks></remarks>
        Private Sub PrintDocument_PrintPage(ByVal sender As Object, ByVal e As Drawing.Printing.PrintPageEventArgs)
            ' e.HasMorePages is never set, so the document is always a single page. A printer added
            ' after construction gives the page constants now.
            If DefaultPrintingFont Is Nothing Then InitializePrintingConstants()
            DrawHeader(e.Graphics)
        End Sub

        ''' <summary> 
        ''' Draw header. 
        ''' </summary> 
        ''' <param name="g">Graphics</param> 
        ''' <remarks></remarks> 
        Private Sub DrawHeader(ByVal g As Graphics)

            ' A title font 4 points larger than the 8 pt default, in bold.
            Dim fontTitle = New Drawing.Font(DefaultPrintingFont.FontFamily, DefaultPrintingFont.Size + 4, Drawing.FontStyle.Bold, DefaultPrintingFont.Unit)

            g.DrawString("Aspen Flare System Analyzer", fontTitle, DefaultForeBrush, LeftMargin + PageContentWidth / 3, TopMargin)

            Dim img As Bitmap = FnetResources.Resources.aspenone_white
            ' Places the logo so its right edge meets the right edge of the content area.
            g.DrawImage(img, LeftMargin + PageContentWidth - img.Width, TopMargin)
            img.Dispose()

            g.DrawString("Version 38.0.0.380", DefaultPrintingFont,
                          DefaultForeBrush, LeftMargin + PageContentWidth / 3, TopMargin + DefaultRowHeight * 2)


            ' DefaultRowHeight is CInt(8 × 0.72 + 10), which is 16. The label rows therefore sit
            ' 48 to 112 units below the top margin, with values 100 units to the right.
            g.DrawString("User Name:", DefaultPrintingFont, DefaultForeBrush, LeftMargin, TopMargin + DefaultRowHeight * 3)
            g.DrawString(FlarenetApplication.Instance.DocumentationDescriptions.UserName, DefaultPrintingFont, DefaultForeBrush, LeftMargin + 100, TopMargin + DefaultRowHeight * 3)

            g.DrawString("Job Code:", DefaultPrintingFont, DefaultForeBrush, LeftMargin, TopMargin + DefaultRowHeight * 4)
            g.DrawString(FlarenetApplication.Instance.DocumentationDescriptions.JobCode, DefaultPrintingFont, DefaultForeBrush, LeftMargin + 100, TopMargin + DefaultRowHeight * 4)

            g.DrawString("Project:", DefaultPrintingFont, DefaultForeBrush, LeftMargin, TopMargin + DefaultRowHeight * 5)
            g.DrawString(FlarenetApplication.Instance.DocumentationDescriptions.Project, DefaultPrintingFont, DefaultForeBrush, LeftMargin + 100, TopMargin + DefaultRowHeight * 5)

            g.DrawString("Description:", DefaultPrintingFont, DefaultForeBrush, LeftMargin, TopMargin + DefaultRowHeight * 6)
            ' Line breaks are replaced so the description prints on a single row.
            g.DrawString(FlarenetApplication.Instance.DocumentationDescriptions.Description.Replace(vbCrLf, " "), DefaultPrintingFont, DefaultForeBrush, LeftMargin + 100, TopMargin + DefaultRowHeight * 6)

            g.DrawString("Scenario:", DefaultPrintingFont, DefaultForeBrush, LeftMargin, TopMargin + DefaultRowHeight * 7)
            ' The scenario is read at print time, not when the source was selected.
            g.DrawString(FlareNETApplication.Instance.CurrentCase.CurrentScenario.Name, DefaultPrintingFont, DefaultForeBrush, LeftMargin + 100, TopMargin + DefaultRowHeight * 7)

            Dim fontSmallTitle = New Drawing.Font(DefaultPrintingFont.FontFamily, DefaultPrintingFont.Size + 2, Drawing.FontStyle.Bold, DefaultPrintingFont.Unit)
            g.DrawString("Profile for " + _SourceName, fontSmallTitle, DefaultForeBrush, LeftMargin + PageContentWidth / 3, TopMargin + DefaultRowHeight * 9)

            Dim fontTableHeader = New Drawing.Font(DefaultPrintingFont, Drawing.FontStyle.Bold)

            ' The chart starts 12 rows down and is scaled to the content width with its aspect
            ' ratio kept. An element 600 by 400 printed 750 wide becomes 500 high. The stream is
            ' read from its start, also when the page is drawn again.
            _ImageStream.Position = 0
            Using chart As Drawing.Image = Drawing.Image.FromStream(_ImageStream)
                g.DrawImage(chart, LeftMargin, TopMargin + DefaultRowHeight * 12, PageContentWidth, CSng(_Height * PageContentWidth / _Width))
            End Using
            fontTitle.Dispose()
            fontSmallTitle.Dispose()
            fontTableHeader.Dispose()

            OnePagePrintFinished(g)
        End Sub

        ''' <summary> 
        ''' Check to see if we have finished this page and if so see if we need to print another page 
        ''' </summary> 
        ''' <param name="g">Graphics</param> 
        ''' <remarks></remarks> 
        Private Sub OnePagePrintFinished(ByVal g As Graphics)
            'Draw a line above the summary.
            Dim summaryLine = New Pen(Color.Black, 1)
            ' The footer rule sits three rows plus the bottom margin above the paper edge. With
            ' the sizes above that is 1100 − 48 − 50 = 1002.
            g.DrawLine(summaryLine, LeftMargin, TotalPageHeight - DefaultPageBottomHeight - BottomMargin, LeftMargin + PageContentWidth, TotalPageHeight - DefaultPageBottomHeight - BottomMargin)

            Dim strFootLeft As String = FlarenetApplication.Instance.CurrentCase.CaseFileName
            strFootLeft += vbTab + "Page 1"
            g.DrawString(strFootLeft, DefaultPrintingFont, DefaultForeBrush, New RectangleF(CSng(LeftMargin), CSng(TotalPageHeight - DefaultPageBottomHeight - BottomMargin + DefaultRowHeight), CSng(PageContentWidth), CSng(DefaultRowHeight)))
            ' The timestamp uses the current culture's date format.
            g.DrawString("Printed At " + DateTime.Now.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat), DefaultPrintingFont, DefaultForeBrush, New RectangleF(CSng(LeftMargin), CSng(TotalPageHeight - DefaultPageBottomHeight - BottomMargin + DefaultRowHeight * 2), CSng(PageContentWidth), CSng(DefaultRowHeight)))
            summaryLine.Dispose()
        End Sub

#End Region

    End Class

#End Region 'Printer Class
End Class
