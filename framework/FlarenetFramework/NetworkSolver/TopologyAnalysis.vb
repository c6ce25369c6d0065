Namespace FlarenetFramework.NetworkSolver

    ''' <summary>
    ''' Topology of a scenario's network: from each source that relieves, follows the pipes
    ''' downstream (in flow direction: From → To, or To → From for a pipe whose calculated mass flow
    ''' is negative) and records the flow path; finds whether the network has a loop.
    ''' Ignored unit operations are left out of the network.
    ''' </summary>
    Public Class TopologyAnalysis

        Private ReadOnly m_Looped As New Dictionary(Of Scenario, Boolean)

        ''' <summary>
        ''' Fills SrcData.FlowPath of every source of the scenario (source first, end of the path
        ''' last; empty for a source that is ignored) and records whether the network is looped.
        ''' Where the flow splits, the path follows the first pipe leaving the node.
        ''' </summary>
        Public Sub AnalyzeNetworkForSingleScenario(ByVal scen As Scenario)
            Dim downstream As New Dictionary(Of UnitOperationBase, List(Of Pipe))
            For Each p As Pipe In scen.Owner.GetUnitOps().OfType(Of Pipe)()
                Dim fromNode As UnitOperationBase = p.GetConnectionObjectByPosition(ConnectionPosition.From)
                Dim toNode As UnitOperationBase = p.GetConnectionObjectByPosition(ConnectionPosition.To)
                If p.Ignore OrElse fromNode Is Nothing OrElse toNode Is Nothing OrElse fromNode.Ignore OrElse toNode.Ignore Then Continue For
                Dim upstream As UnitOperationBase = If(p.ResObj.MassFlow.IsSet AndAlso p.ResObj.MassFlow.InternalValue < 0, toNode, fromNode)
                If Not downstream.ContainsKey(upstream) Then downstream.Add(upstream, New List(Of Pipe))
                downstream(upstream).Add(p)
            Next

            Dim starts As New List(Of UnitOperationBase)
            For Each source As SourceBase In scen.Owner.GetUnitOps().OfType(Of SourceBase)()
                Dim data As SourceData = scen.GetSourceData(source.UID)
                If data Is Nothing Then Continue For
                data.FlowPath = New Dictionary(Of Guid, UnitOperationBase)
                If source.Ignore OrElse data.Ignored Then Continue For
                starts.Add(source)
                Dim node As UnitOperationBase = source
                Do
                    data.FlowPath.Add(node.UID, node)
                    If Not downstream.ContainsKey(node) Then Exit Do
                    Dim p As Pipe = downstream(node)(0)
                    node = OtherEnd(p, node)
                    If data.FlowPath.ContainsKey(node.UID) Then Exit Do
                    data.FlowPath.Add(p.UID, p)
                Loop
            Next
            Me.m_Looped(scen) = HasLoop(starts, downstream)
        End Sub

        ''' <summary>
        ''' True when the scenario's network has a loop (analyses the scenario if not done yet).
        ''' </summary>
        Public Function isLooped(ByVal scen As Scenario) As Boolean
            If Not Me.m_Looped.ContainsKey(scen) Then Me.AnalyzeNetworkForSingleScenario(scen)
            Return Me.m_Looped(scen)
        End Function

        ''' <summary>
        ''' Visits every pipe reachable downstream of the sources; a pipe joining two nodes that
        ''' are already joined closes a loop.
        ''' </summary>
        Private Shared Function HasLoop(ByVal starts As List(Of UnitOperationBase), ByVal downstream As Dictionary(Of UnitOperationBase, List(Of Pipe))) As Boolean
            Dim parent As New Dictionary(Of UnitOperationBase, UnitOperationBase)
            Dim root As Func(Of UnitOperationBase, UnitOperationBase) =
                Function(n)
                    While parent.ContainsKey(n)
                        n = parent(n)
                    End While
                    Return n
                End Function
            Dim seenPipes As New HashSet(Of Pipe)
            Dim pending As New Stack(Of UnitOperationBase)(starts)
            While pending.Count > 0
                Dim node As UnitOperationBase = pending.Pop()
                If Not downstream.ContainsKey(node) Then Continue While
                For Each p As Pipe In downstream(node)
                    If Not seenPipes.Add(p) Then Continue For
                    Dim toNode As UnitOperationBase = OtherEnd(p, node)
                    Dim a As UnitOperationBase = root(node), b As UnitOperationBase = root(toNode)
                    If a Is b Then Return True
                    parent(a) = b
                    pending.Push(toNode)
                Next
            End While
            Return False
        End Function

        ''' <summary>
        ''' The end of the pipe that is not the given node.
        ''' </summary>
        Private Shared Function OtherEnd(ByVal p As Pipe, ByVal node As UnitOperationBase) As UnitOperationBase
            Dim toNode As UnitOperationBase = p.GetConnectionObjectByPosition(ConnectionPosition.To)
            Return If(toNode Is node, p.GetConnectionObjectByPosition(ConnectionPosition.From), toNode)
        End Function

    End Class

End Namespace
