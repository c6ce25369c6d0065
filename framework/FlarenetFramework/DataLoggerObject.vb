Imports System.Collections.ObjectModel
Imports System.Collections.Specialized

Namespace FlarenetFramework

    ''' <summary>
    ''' A data logger: the variables it records, the sample times (simulation seconds) and one
    ''' history per variable parallel to them. The dynamic calculation fills the samples.
    ''' </summary>
    Public Class DataLoggerObject

        Private ReadOnly m_VariablesList As New ObservableCollection(Of Variable)
        Private ReadOnly m_VariableHistoryList As New ObservableCollection(Of VariableHistory)
        Private ReadOnly m_TimeArray As New List(Of Double)

        Public Sub New()
            AddHandler Me.m_VariableHistoryList.CollectionChanged, AddressOf Me.OnVariableHistoryListChanged
        End Sub

        ''' <summary>
        ''' A history added after samples were logged gets a missing sample (-32767) for each time
        ''' it lacks, so it stays parallel to TimeArray.
        ''' </summary>
        Private Sub OnVariableHistoryListChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
            If e.NewItems Is Nothing Then Return
            For Each history As VariableHistory In e.NewItems
                history.Histrory.AddRange(Enumerable.Repeat(SimVarBase(Of Double).UnsetValue, Math.Max(0, Me.m_TimeArray.Count - history.Histrory.Count)))
            Next
        End Sub

        ''' <summary>
        ''' Logger name, unique among the case's loggers.
        ''' </summary>
        Public Property Name As String = String.Empty

        Public ReadOnly Property VariablesList As ObservableCollection(Of Variable)
            Get
                Return Me.m_VariablesList
            End Get
        End Property

        Public ReadOnly Property VariableHistoryList As ObservableCollection(Of VariableHistory)
            Get
                Return Me.m_VariableHistoryList
            End Get
        End Property

        ''' <summary>
        ''' Sample times in simulation seconds.
        ''' </summary>
        Public ReadOnly Property TimeArray As List(Of Double)
            Get
                Return Me.m_TimeArray
            End Get
        End Property

        ''' <summary>
        ''' Number of newest samples kept and shown.
        ''' </summary>
        Public Property LoggerSize As Integer = 100

        ''' <summary>
        ''' Time between samples, "hh:mm:ss".
        ''' </summary>
        Public Property SampleInterval As String = "00:00:01"

        ''' <summary>
        ''' Index of the last stored sample.
        ''' </summary>
        Public Property Count As Integer = -1

    End Class

End Namespace
