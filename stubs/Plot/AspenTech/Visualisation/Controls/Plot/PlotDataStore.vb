' Stands in for the point stores and item collections of the plot control
' (AspenTech.Visualisation.Controls.Plot). WPF-free; every member is thread-safe, and
' enumeration walks a copy, so a series can be drawn while another thread adds to it.

Namespace AspenTech.Visualisation.Controls.Plot

    ''' <summary>
    ''' One point of a data series, in data units.
    ''' </summary>
    Public Structure PlotPoint
        Public Sub New(ByVal x As Double, ByVal y As Double)
            Me.X = x
            Me.Y = y
        End Sub

        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
    End Structure

    ''' <summary>
    ''' The points of one data series, drawn in insertion order.
    ''' </summary>
    Public Interface IPlotDataStore
        Sub AddPoint(ByVal x As Double, ByVal y As Double)
        Sub Clear()
        ReadOnly Property Count As Integer
        Sub RemoveAt(ByVal index As Integer)
        Default ReadOnly Property Item(ByVal index As Integer) As PlotPoint
    End Interface

    ''' <summary>
    ''' A locked list of a graph's series, scooters or points.
    ''' </summary>
    Public Class GraphItemCollection(Of T)
        Implements IEnumerable(Of T)

        Private ReadOnly m_Items As New List(Of T)

        Friend Sub New()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                SyncLock Me.m_Items
                    Return Me.m_Items.Count
                End SyncLock
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As T
            Get
                SyncLock Me.m_Items
                    Return Me.m_Items(index)
                End SyncLock
            End Get
        End Property

        Public Sub Add(ByVal item As T)
            SyncLock Me.m_Items
                Me.m_Items.Add(item)
            End SyncLock
        End Sub

        Public Sub Clear()
            SyncLock Me.m_Items
                Me.m_Items.Clear()
            End SyncLock
        End Sub

        Friend Sub RemoveAt(ByVal index As Integer)
            SyncLock Me.m_Items
                Me.m_Items.RemoveAt(index)
            End SyncLock
        End Sub

        Friend Sub Remove(ByVal item As T)
            SyncLock Me.m_Items
                Me.m_Items.Remove(item)
            End SyncLock
        End Sub

        Friend Function ToArray() As T()
            SyncLock Me.m_Items
                Return Me.m_Items.ToArray()
            End SyncLock
        End Function

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return DirectCast(Me.ToArray(), IEnumerable(Of T)).GetEnumerator()
        End Function

        Private Function GetEnumeratorUntyped() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Me.GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' The store behind each data series.
    ''' </summary>
    Friend Class PlotDataStore
        Inherits GraphItemCollection(Of PlotPoint)
        Implements IPlotDataStore

        Public Sub AddPoint(ByVal x As Double, ByVal y As Double) Implements IPlotDataStore.AddPoint
            Me.Add(New PlotPoint(x, y))
        End Sub

        Private Sub ClearPoints() Implements IPlotDataStore.Clear
            Me.Clear()
        End Sub

        Private ReadOnly Property PointCount As Integer Implements IPlotDataStore.Count
            Get
                Return Me.Count
            End Get
        End Property

        Private Sub RemovePoint(ByVal index As Integer) Implements IPlotDataStore.RemoveAt
            Me.RemoveAt(index)
        End Sub

        Private ReadOnly Property Point(ByVal index As Integer) As PlotPoint Implements IPlotDataStore.Item
            Get
                Return Me.Item(index)
            End Get
        End Property
    End Class

End Namespace
