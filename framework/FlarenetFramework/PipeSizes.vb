Imports System.Data
Imports FlarenetFramework.Common

Namespace FlarenetFramework

    ''' <summary>
    ''' One pipe size: nominal size, material and schedule with its internal diameter and wall
    ''' thickness.
    ''' </summary>
    Public Class PipeSizeInfo

        ''' <param name="internalDiameter">internal diameter, m</param>
        ''' <param name="thickness">wall thickness, m</param>
        Public Sub New(ByVal nominal As String, ByVal material As en_Material, ByVal schedule As String, ByVal internalDiameter As Double, ByVal thickness As Double)
            Me.Nominal = nominal
            Me.Material = material
            Me.Schedule = schedule
            Me.InternalDiameter = New DoubleSimVar(en_UnitEnum.SMALL_LENGTH, internalDiameter)
            Me.Thickness = New DoubleSimVar(en_UnitEnum.SMALL_LENGTH, thickness)
        End Sub

        ''' <summary>
        ''' Nominal size, e.g. "12 inch".
        ''' </summary>
        Public ReadOnly Property Nominal As String
        Public ReadOnly Property Material As en_Material
        Public ReadOnly Property Schedule As String
        Public ReadOnly Property InternalDiameter As DoubleSimVar
        Public ReadOnly Property Thickness As DoubleSimVar

    End Class

    ''' <summary>
    ''' The pipe sizes a case may use: every size of the pipe-schedule database, and the sizes of
    ''' the case's pipe classes.
    ''' </summary>
    Public Class PipeSizeList

        Private ReadOnly m_AllPipeSizes As New List(Of PipeSizeInfo)
        Private ReadOnly m_PipeClassList As New Dictionary(Of String, PipeSizeInfo)

        Public Sub New()
            Me.UpdatePipeSizes()
        End Sub

        ''' <summary>
        ''' Every size of the pipe-schedule database, both materials.
        ''' </summary>
        Public ReadOnly Property AllPipeSizes As IEnumerable(Of PipeSizeInfo)
            Get
                Return Me.m_AllPipeSizes
            End Get
        End Property

        ''' <summary>
        ''' The case's pipe-class sizes by key; a value is Nothing once its size has left the
        ''' database.
        ''' </summary>
        Public ReadOnly Property PipeClassList As Dictionary(Of String, PipeSizeInfo)
            Get
                Return Me.m_PipeClassList
            End Get
        End Property

        ''' <summary>
        ''' True for the nominal "-" (no size) and for a nominal size that the database holds for the
        ''' material, whatever the schedule: a new nominal resets the row's schedule to one of its own,
        ''' and a schedule is picked from that nominal's list.
        ''' </summary>
        Public Function IsValidSize(ByVal nominal As Object, ByVal material As en_Material, ByVal schedule As Object) As Boolean
            Dim size As String = Convert.ToString(nominal)
            Return size = "-" OrElse Me.m_AllPipeSizes.Any(Function(p) p.Material = material AndAlso p.Nominal = size)
        End Function

        ''' <summary>
        ''' Reloads the sizes from the pipe-schedule database (table 0 carbon steel, table 1
        ''' stainless steel; mm) and points the pipe classes at the reloaded sizes.
        ''' </summary>
        Public Sub UpdatePipeSizes()
            Dim schedules As DataSet = DataServices.PipeDataService.GetScheduleDataset()
            Me.m_AllPipeSizes.Clear()
            For Each material As en_Material In {en_Material.CarbonSteel, en_Material.StainlessSteel}
                For Each row As DataRow In schedules.Tables(CInt(material)).Rows
                    Me.m_AllPipeSizes.Add(New PipeSizeInfo(CStr(row(1)), material, CStr(row(2)), CDbl(row(3)) / 1000.0, CDbl(row(4)) / 1000.0))
                Next
            Next
            For Each key As String In Me.m_PipeClassList.Keys.ToList()
                Dim size As PipeSizeInfo = Me.m_PipeClassList(key)
                If size IsNot Nothing Then
                    Me.m_PipeClassList(key) = Me.Find(size.Nominal, size.Material, size.Schedule)
                End If
            Next
        End Sub

        Private Function Find(ByVal nominal As String, ByVal material As en_Material, ByVal schedule As String) As PipeSizeInfo
            Return Me.m_AllPipeSizes.FirstOrDefault(Function(p) p.Material = material AndAlso p.Nominal = nominal AndAlso p.Schedule = schedule)
        End Function

    End Class

End Namespace
