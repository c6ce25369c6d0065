' Supplies the flow map view with the pipes that have flow results, the selected pipe and two
' points that place its upstream and downstream ends on the map. Pipes are reloaded from the
' current case, and selecting a pipe turns its vapour and liquid velocities into those points.
' Commands take the rendered map element as their parameter and copy it to the clipboard, save it
' as JPEG, or encode it into a stream for the nested printer. Property setters raise
' PropertyChanged only when the value changes.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports FlarenetFramework
Imports FnetResources
Imports FnetUtilities

Public Class FlowMapViewModel
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Metres per foot; dividing an SI velocity by it gives feet per second, so 3.048 m/s becomes
    ''' 10.
    ''' </summary>
    Public Const FeetFactor As Double = 0.3048

    Private _Pipes As IList(Of Pipe)
    Private _SelectedPipe As Pipe
    ''' <summary>
    ''' One printer is kept for the view model's lifetime, so its print document and preview dialog
    ''' are reused.
    ''' </summary>
    Private _Printer As New FlowMapPrinter
    Private _UpstreamCoordinate As Point
    Private _DownstreamCoordinate As Point
    Private _CopyCommand As ICommand
    Private _SaveImageCommand As ICommand
    Private _PrintPreviewCommand As ICommand
    Private _PrintCommand As ICommand

    ''' <summary>
    ''' Loading at construction means a new view model already has a selection and coordinates when
    ''' the case has results.
    ''' </summary>
    Public Sub New()
        RefreshData()
    End Sub

    Public Property Pipes As IList(Of Pipe)
        Get
            Return _Pipes
        End Get
        Private Set(value As IList(Of Pipe))
            ' Compared by reference; GetPipes builds a new list on each call, so a refresh
            ' notifies even when the same pipes are found, while Nothing replacing Nothing does
            ' not.
            If Not value Is _Pipes Then
                _Pipes = value
                NotifyPropertychanged("Pipes")
            End If
        End Set
    End Property

    Public Property SelectedPipe As Pipe
        Get
            Return _SelectedPipe
        End Get
        Set(value As Pipe)
            If Not _SelectedPipe Is value Then
                _SelectedPipe = value
                ' Coordinates are updated before SelectedPipe is announced, so listeners to the
                ' selection already see the matching points.
                SetNodesPosition(value)
                NotifyPropertychanged("SelectedPipe")
            End If
        End Set
    End Property

    ''' <summary>
    ''' relative Coordinate of start node of pipe
    ''' </summary>
    ''' <returns></returns>
    Public Property UpstreamCoordinate As Point
        Get
            Return _UpstreamCoordinate
        End Get
        Set(value As Point)
            If _UpstreamCoordinate <> value Then
                _UpstreamCoordinate = value
                NotifyPropertychanged("UpstreamCoordinate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' relative Coordinate of end node of pipe
    ''' </summary>
    ''' <returns></returns>
    Public Property DownstreamCoordinate As Point
        Get
            Return _DownstreamCoordinate
        End Get
        Set(value As Point)
            If _DownstreamCoordinate <> value Then
                _DownstreamCoordinate = value
                NotifyPropertychanged("DownstreamCoordinate")
            End If
        End Set
    End Property

    Public ReadOnly Property CopyCommand As ICommand
        Get
            ' Commands are created on first read and reused; each passes its command parameter on
            ' as the element to render, so the binding must supply a FrameworkElement.
            If _CopyCommand Is Nothing Then _CopyCommand = New RelayCommand(Sub(a) CopyToClipBoard(a))
            Return _CopyCommand
        End Get
    End Property

    Public ReadOnly Property SaveImageCommand
        Get
            If _SaveImageCommand Is Nothing Then _SaveImageCommand = New RelayCommand(Sub(a) SaveImage(a))
            Return _SaveImageCommand
        End Get
    End Property

    Public ReadOnly Property PrintPreviewCommand
        Get
            If _PrintPreviewCommand Is Nothing Then _PrintPreviewCommand = New RelayCommand(Sub(a) Preview(a))
            Return _PrintPreviewCommand
        End Get
    End Property

    Public ReadOnly Property PrintCommand
        Get
            If _PrintCommand Is Nothing Then _PrintCommand = New RelayCommand(Sub(a) Print(a))
            Return _PrintCommand
        End Get
    End Property

    ''' <summary>
    ''' Update pipe's result to build flow map
    ''' </summary>
    Public Sub RefreshData()
        ' A dirty scenario yields Nothing, which through SelectedPipe clears the selection and
        ' moves both points to the origin.
        Pipes = GetPipes()
        If Not Pipes Is Nothing AndAlso Pipes.Count > 0 Then
            ' Otherwise the first listed pipe becomes selected, replacing any earlier choice.
            SelectedPipe = Pipes.FirstOrDefault()
        Else
            SelectedPipe = Nothing
        End If
    End Sub

    Private Function GetPipes() As IList(Of Pipe)
        ' A dirty scenario returns Nothing rather than an empty list; RefreshData treats both as
        ' having no pipes.
        If FlarenetApplication.Instance.CurrentCase.CurrentScenario.Dirty Then Return Nothing
        Dim foundPipes = New List(Of Pipe)()
        For Each candidate As Pipe In FlarenetApplication.Instance.CurrentCase.GetUnitOps().OfType(Of Pipe)()
            ' Only pipes where neither mass nor molar flow is unset (-32767) are listed.
            If candidate.ResObj.MassFlow.Value <> SimVarBase(Of Double).UnsetValue AndAlso
                candidate.ResObj.MolarFlow.Value <> SimVarBase(Of Double).UnsetValue Then

                foundPipes.Add(candidate)
            End If
        Next
        Return foundPipes
    End Function

    Private Sub CopyToClipBoard(element As FrameworkElement)
        ' Without a selected pipe the map shows nothing, so the command returns without copying.
        If SelectedPipe Is Nothing Then Return
        Clipboard.SetImage(GetRenderTargetBitmap(element))
    End Sub

    Private Sub SaveImage(element As FrameworkElement)
        If SelectedPipe Is Nothing Then Return
        Dim dlg As New System.Windows.Forms.SaveFileDialog()
        dlg.Filter = "JPEG (*.jpg;*.jpeg;*.jpe;*.jfif)|*.jpg;*.jpeg;*.jpe;*.jfif"
        dlg.FilterIndex = 1
        dlg.OverwritePrompt = True
        dlg.Title = Resources.Title_SaveFlowMapImage

        If dlg.ShowDialog() Then
            ' The bitmap is rendered after the dialog closes, so it shows the element as it is at
            ' that moment.
            Dim bmp As RenderTargetBitmap = GetRenderTargetBitmap(element)
            Dim encoder As BitmapEncoder = New JpegBitmapEncoder()
            encoder.Frames.Add(BitmapFrame.Create(bmp))

            If Not String.IsNullOrEmpty(dlg.FileName) Then
                ' File.Create replaces an existing file; the dialog has already asked before
                ' overwriting. A file that cannot be created shows the failure message too.
                Dim fs As FileStream = Nothing
                Try
                    fs = File.Create(dlg.FileName)
                    encoder.Save(fs)
                Catch ex As Exception
                    MessageBox.Show(String.Format(CultureInfo.InvariantCulture, "{0} {1}!", ResourcesMessage.Message_FailtoSave, dlg.FileName))
                Finally
                    If fs IsNot Nothing Then fs.Close()
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Renders at 96 dpi, one pixel per device-independent unit; CInt rounds the size, so a 600.4
    ''' by 400.6 element becomes a 600 by 401 pixel bitmap.
    ''' </summary>
    Private Function GetRenderTargetBitmap(element As FrameworkElement) As RenderTargetBitmap
        Dim bmp As New RenderTargetBitmap(CInt(element.ActualWidth),
                    CInt(element.ActualHeight), 96, 96, PixelFormats.Pbgra32)
        bmp.Render(element)
        Return bmp
    End Function

    Private Sub Preview(element As FrameworkElement)
        If SelectedPipe Is Nothing Then Return
        Dim imageStream As MemoryStream = GetImageStream(element)
        Try
            ' A printing error ends the command with its message. The stream is closed either
            ' way, and only after the printer returns.
            _Printer.Preview(SelectedPipe.Name, imageStream, element.ActualWidth, element.ActualHeight)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally
            If imageStream IsNot Nothing Then
                imageStream.Close()
            End If
        End Try
    End Sub

    Private Sub Print(element As FrameworkElement)
        If SelectedPipe Is Nothing Then Return
        Dim imageStream As MemoryStream = GetImageStream(element)
        Try
            ' Same flow as Preview, but the page goes straight to the printer instead of the
            ' preview dialog.
            _Printer.Print(SelectedPipe.Name, imageStream, element.ActualWidth, element.ActualHeight)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally
            If imageStream IsNot Nothing Then
                imageStream.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' set nodes relative coordinate which is the ratio between image width/height
    ''' </summary>
    ''' <param name="currentPipe"></param>
    Private Sub SetNodesPosition(currentPipe As Pipe)
        ' No pipe gives (0, 0) at both ends, which clears the canvas.
        If currentPipe Is Nothing Then
            UpstreamCoordinate = New Point(0, 0)
            DownstreamCoordinate = New Point(0, 0)
            Return
        End If
        Dim result = currentPipe.ResObj
        ' The case's unit setting is switched to SI while the velocities are read, so Value gives
        ' metres per second, and is restored afterwards so the rest of the case keeps its own
        ' units.
        Dim oldUnit = FlarenetApplication.Instance.CurrentCase.GetCurrentUnit()
        FlarenetApplication.Instance.CurrentCase.SetCurrentUnit(Common.en_Units.U_SI)
        'Upstream coordinate. y axis in flowmap starts at the bottom,  so -y = +y 
        Dim upstreamY As Double = result.VelLiq(0).Value / FeetFactor
        Dim upstreamX As Double = result.VelVap(0).Value / FeetFactor
        'Downstream coordinate
        Dim downstreamY As Double = result.VelLiq(1).Value / FeetFactor
        Dim downstreamX As Double = result.VelVap(1).Value / FeetFactor
        FlarenetApplication.Instance.CurrentCase.SetCurrentUnit(oldUnit)

        ' For example, a vapour velocity of 6.096 m/s and a liquid velocity of 0.3048 m/s place
        ' the end at (20, 1).
        UpstreamCoordinate = New Point(upstreamX, upstreamY)
        DownstreamCoordinate = New Point(downstreamX, downstreamY)
    End Sub

    ''' <summary>
    ''' Encodes the rendered element as JPEG into memory; the returned stream is left at its end,
    ''' which is why the printer rewinds it, and the caller closes it.
    ''' </summary>
    Private Function GetImageStream(element As FrameworkElement) As MemoryStream
        Dim bmp As RenderTargetBitmap = GetRenderTargetBitmap(element)
        Dim encoder As JpegBitmapEncoder = New JpegBitmapEncoder()
        encoder.Frames.Add(BitmapFrame.Create(bmp))
        Dim stream = New MemoryStream()
        encoder.Save(stream)
        Return stream
    End Function

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    Private Sub NotifyPropertychanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub
End Class
