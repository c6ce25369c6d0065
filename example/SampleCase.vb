Imports FlarenetFramework
Imports FlarenetFramework.Common
Imports FlarenetFramework.NetworkSolver

''' <summary>
''' A small case built in code through the framework's model classes, with results set as the
''' network calculation leaves them and two data loggers filled as a dynamic run fills them.
''' Network: RV-1 -P-1-> T-1 &lt;-P-2- CV-1; T-1 -P-3-> KO-1 &lt;-P-4- RV-2; KO-1 -P-5-> FT-1.
''' </summary>
Public Module SampleCase

    Private Const GasConstant As Double = 8314.46
    Private Const MolWt As Double = 20.0
    Private ReadOnly m_Fractions As New Dictionary(Of String, Double) From {{"Methane", 0.8}, {"Ethane", 0.15}, {"Water", 0.05}}

#Region "Case"
    ''' <summary>
    ''' The case: scenario "Fire" (all sources relieve, calculated) and "Blocked outlet" (RV-2 off).
    ''' </summary>
    Public Function Build() As NetworkCase
        Dim c As New NetworkCase With {.CaseFileName = "Example.fnw"}
        c.Documentation.UserName = Environment.UserName
        c.Documentation.Project = "Example"
        c.Documentation.Description = "A small flare network built in code."
        c.Components.AddRange({New CaseComponent("Methane", 16.04), New CaseComponent("Ethane", 30.07), New CaseComponent("Water", 18.02)})
        c.AddScenario("Fire")

        Dim rv1 As SourceBase = AddSource(c, New ReliefValve("RV-1"), 5, 350, 300000)
        Dim cv1 As SourceBase = AddSource(c, New ControlValve("CV-1"), 2, 310, 250000)
        Dim rv2 As SourceBase = AddSource(c, New ReliefValve("RV-2"), 3, 330, 300000)
        Dim tee As Tee = c.AddUnitOperation(New Tee("T-1"))
        Dim drum As KODrum = c.AddUnitOperation(New KODrum("KO-1"))
        Dim tip As FlareTip = c.AddUnitOperation(New FlareTip("FT-1"))
        ' Upstream pipes first, so the reverse order meets every To end before its From end.
        Dim pipes As New List(Of Pipe) From {
            AddPipe(c, "P-1", rv1, tee, 30, 0.15), AddPipe(c, "P-2", cv1, tee, 20, 0.1), AddPipe(c, "P-3", tee, drum, 80, 0.25),
            AddPipe(c, "P-4", rv2, drum, 40, 0.15), AddPipe(c, "P-5", drum, tip, 120, 0.3)}
        c.AddScenario("Blocked outlet").GetSourceData(rv2.UID).Ignored = True

        Calculate(c, pipes, tip, drum)
        Return c
    End Function

    Private Function AddSource(ByVal c As NetworkCase, ByVal source As SourceBase, ByVal massFlow As Double, ByVal temperature As Double, ByVal allowable As Double) As SourceBase
        c.AddUnitOperation(source)
        With source.SrcData
            .MassFlow.InternalValue = massFlow
            .TempCalc.InternalValue = temperature
            .OutletTemperature.InternalValue = temperature
            .PresAllow.InternalValue = allowable
            .MolWt.InternalValue = MolWt
            .InternalDiameter.InternalValue = 0.1
            For Each pair In m_Fractions
                .MoleFractions(pair.Key) = pair.Value
            Next
        End With
        Return source
    End Function

    Private Function AddPipe(ByVal c As NetworkCase, ByVal name As String, ByVal fromNode As UnitOperationBase, ByVal toNode As UnitOperationBase, ByVal length As Double, ByVal diameter As Double) As Pipe
        Dim p As Pipe = c.AddUnitOperation(New Pipe(name))
        p.Connect(fromNode, toNode)
        p.Length.InternalValue = length
        p.InternalDiameter.InternalValue = diameter
        p.WallThickness.InternalValue = 0.007
        Return p
    End Function
#End Region

#Region "Results"
    ''' <summary>
    ''' What the steady calculation of the current scenario leaves: each pipe carries the flow of
    ''' the sources whose path runs through it; pressures build up from the tip (ideal gas, a
    ''' fixed friction factor); the scenario is then no longer dirty.
    ''' </summary>
    Private Sub Calculate(ByVal c As NetworkCase, ByVal pipes As List(Of Pipe), ByVal tip As FlareTip, ByVal drum As KODrum)
        Dim scen As Scenario = c.CurrentScenario
        Dim topology As New TopologyAnalysis()
        topology.AnalyzeNetworkForSingleScenario(scen)
        Dim pressure As New Dictionary(Of UnitOperationBase, Double) From {{tip, 101325}}
        tip.ResObj.PresStatic(1).InternalValue = 101325

        For Each p As Pipe In Enumerable.Reverse(pipes)
            Dim sources = scen.SourceData.Where(Function(d) d.FlowPath.ContainsKey(p.UID)).ToList()
            Dim m As Double = sources.Sum(Function(d) d.MassFlow.InternalValue)
            Dim t As Double = sources.Sum(Function(d) d.MassFlow.InternalValue * d.TempCalc.InternalValue) / m
            Dim toNode As UnitOperationBase = p.GetConnectionObjectByPosition(ConnectionPosition.To)
            Dim area As Double = Math.PI * p.InternalDiameter.InternalValue ^ 2 / 4
            Dim pOut As Double = pressure(toNode)
            Dim rho As Double = pOut * MolWt / (GasConstant * t)
            Dim pIn As Double = pOut + 0.015 * p.Length.InternalValue / p.InternalDiameter.InternalValue * rho * (m / rho / area) ^ 2 / 2
            pressure(p.GetConnectionObjectByPosition(ConnectionPosition.From)) = pIn

            Dim r As Result = p.ResObj
            r.MassFlow.InternalValue = m
            r.MolarFlow.InternalValue = m / MolWt
            Dim detail As New PipeDetailedResult()
            For i As Integer = 0 To 1
                Dim pEnd As Double = If(i = 0, pIn, pOut), tEnd As Double = t - 2 * i
                Dim density As Double = pEnd * MolWt / (GasConstant * tEnd), v As Double = m / density / area
                r.PresStatic(i).InternalValue = pEnd
                r.PresProp(i).InternalValue = pEnd
                r.PresTotal(i).InternalValue = pEnd + density * v * v / 2
                r.Temperature(i).InternalValue = tEnd
                r.VelVap(i).InternalValue = v
                r.VelLiq(i).InternalValue = 0.02 * v
                r.RhoV2(i).InternalValue = density * v * v
                r.MachNo(i).InternalValue = v / Math.Sqrt(1.3 * GasConstant * tEnd / MolWt)
                r.ProbMachNo(i) = r.MachNo(i).InternalValue > 0.5
            Next
            r.Noise.InternalValue = 60 + 10 * Math.Log10(m * r.VelVap(1).InternalValue ^ 2)
            For k As Integer = 0 To 4
                detail.Segments.Add(Segment(p.Length.InternalValue * k / 4, pIn + (pOut - pIn) * k / 4, t - 0.5 * k, m, area))
            Next
            p.DetailedResObj = detail
            If r.ProbMachNo(1) Then c.Messages.Add(New CalculationMessage(en_MessageKind.LimitViolation, 1, "Mach number above 0.5 at the outlet.", p.Name))
        Next

        For Each source As SourceBase In c.GetUnitOps().OfType(Of SourceBase)()
            source.SrcData.PresCalc.InternalValue = pressure(source)
            ' The source's own results (sources grid and summary): those at the inlet of its outlet pipe, no tail pipe.
            Dim outletPipeResult As Result = pipes.First(Function(x) x.GetConnectionObjectByPosition(ConnectionPosition.From) Is source).ResObj
            For i As Integer = 0 To 1
                source.ResObj.PresStatic(i).InternalValue = pressure(source)
                source.ResObj.PresTotal(i).InternalValue = outletPipeResult.PresTotal(0).InternalValue
                source.ResObj.Temperature(i).InternalValue = source.SrcData.TempCalc.InternalValue
                source.ResObj.MachNo(i).InternalValue = outletPipeResult.MachNo(0).InternalValue
                source.ResObj.VelVap(i).InternalValue = outletPipeResult.VelVap(0).InternalValue
                source.ResObj.RhoV2(i).InternalValue = outletPipeResult.RhoV2(0).InternalValue
            Next
            source.ResObj.Noise.InternalValue = outletPipeResult.Noise.InternalValue
            ' A source above its allowable back pressure flags every pipe on its path (the overview reads pipes).
            For Each p As Pipe In pipes.Where(Function(x) source.SrcData.FlowPath.ContainsKey(x.UID))
                p.ResObj.ProbSourcePres = p.ResObj.ProbSourcePres OrElse pressure(source) > source.SrcData.PresAllow.InternalValue
            Next
        Next
        Dim inlet As Result = pipes(2).ResObj, outlet As Result = pipes(4).ResObj
        drum.ResObj.PresStatic(0).InternalValue = inlet.PresStatic(1).InternalValue
        drum.ResObj.PresStatic(1).InternalValue = outlet.PresStatic(0).InternalValue
        drum.ResObj.Temperature(0).InternalValue = inlet.Temperature(1).InternalValue
        drum.ResObj.Temperature(1).InternalValue = outlet.Temperature(0).InternalValue
        drum.ResObj.MassFlow.InternalValue = outlet.MassFlow.InternalValue
        drum.ResObj.MolarFlow.InternalValue = outlet.MolarFlow.InternalValue
        drum.ResObj.VelVap(0).InternalValue = inlet.VelVap(1).InternalValue
        drum.ResObj.VelLiq(0).InternalValue = inlet.VelLiq(1).InternalValue
        ' The drum's inlet vapour velocity checked against a 60 m/s limit (the KO drums grid marks it).
        drum.ResObj.ProbVelVap(0) = drum.ResObj.VelVap(0).InternalValue > 60
        c.Messages.Add(New CalculationMessage(en_MessageKind.Information, 2, "Scenario Fire calculated."))
        c.ScenManager.SetDirtyStatus(False)
    End Sub

    ''' <summary>
    ''' State at a distance along a pipe: the whole fluid (F), its vapour (V, 98 mol %) and liquid (L).
    ''' </summary>
    Private Function Segment(ByVal distance As Double, ByVal pres As Double, ByVal temp As Double, ByVal massFlow As Double, ByVal area As Double) As PipeSegmentResult
        Dim s As New PipeSegmentResult()
        s.Distance.InternalValue = distance
        s.Pressure.InternalValue = pres
        s.Temperature.InternalValue = temp
        s.HoldUp.InternalValue = 0.002
        s.WallTemperature.InternalValue = temp - 1
        Dim gas As Double = pres * MolWt / (GasConstant * temp)
        Dim phases = {({1.0, gas, massFlow}), ({0.98, gas, 0.97 * massFlow}), ({0.02, 800.0, 0.03 * massFlow})}
        For i As Integer = 0 To 2
            Dim ph As PhaseState = s.Phases(i)
            ph.Fraction.InternalValue = phases(i)(0)
            ph.Density.InternalValue = phases(i)(1)
            ph.MassFlow.InternalValue = phases(i)(2)
            ph.Velocity.InternalValue = phases(i)(2) / phases(i)(1) / area
            ph.MolWt.InternalValue = If(i = 2, 18.02, MolWt)
            ph.ZFactor.InternalValue = If(i = 2, 0.01, 0.98)
            ph.Viscosity.InternalValue = If(i = 2, 0.0003, 0.000011)
            For Each pair In m_Fractions
                ph.MoleFractions(pair.Key) = If(i = 2, If(pair.Key = "Water", 1.0, 0.0), pair.Value)
            Next
        Next
        Return s
    End Function
#End Region

#Region "Dynamic run"
    ''' <summary>
    ''' Two loggers as a 60 s dynamic run leaves them: the relief valves open at t = 0 and their
    ''' flows and back pressures rise to the steady values with a 10 s time constant. Logger 1
    ''' records back pressures every second and keeps the newest 50, logger 2 flows every 2 s.
    ''' </summary>
    Public Sub FillDataLoggers()
        Dim c As NetworkCase = FlarenetApplication.Instance.CurrentCase
        Dim dynamic As DynamicSolver = FlarenetApplication.Instance.GetSolver().Dynamic
        Dim loggers = {New DataLoggerObject With {.Name = "Data Logger 1", .LoggerSize = 50},
                       New DataLoggerObject With {.Name = "Data Logger 2", .SampleInterval = "00:00:02"}}
        Dim logged = {({"PresCalc", "Back pressure"}), ({"MassFlow", "Mass flow"})}
        For i As Integer = 0 To 1
            For Each name As String In {"RV-1", "RV-2"}
                Dim v As New Variable(name, "ReliefValve", logged(i)(0), name & " " & logged(i)(1)) With {.PropertyFriendlyName = logged(i)(1)}
                dynamic.ListVariables.Add(v)
                loggers(i).VariablesList.Add(v)
                loggers(i).VariableHistoryList.Add(New VariableHistory With {.VariableReference = v})
            Next
        Next

        For t As Integer = 0 To 60
            Dim opening As Double = 1 - Math.Exp(-t / 10.0)
            For Each logger As DataLoggerObject In loggers
                If t Mod TimeSpan.Parse(logger.SampleInterval).TotalSeconds <> 0 Then Continue For
                logger.TimeArray.Add(t)
                logger.Count = logger.TimeArray.Count - 1
                For Each history As VariableHistory In logger.VariableHistoryList
                    Dim data As SourceData = DirectCast(c.FindUnitOperation(history.VariableReference.ObjectName), SourceBase).SrcData
                    If history.VariableReference.ObjectProperty = "PresCalc" Then
                        history.Histrory.Add(New DoubleSimVar(en_UnitEnum.PRESSURE, 101325 + (data.PresCalc.InternalValue - 101325) * opening ^ 2).Value)
                    Else
                        history.Histrory.Add(New DoubleSimVar(en_UnitEnum.MASS_FLOW, data.MassFlow.InternalValue * opening).Value)
                    End If
                Next
            Next
        Next
        For Each logger As DataLoggerObject In loggers
            dynamic.ListDataLoggerObjects.Add(logger)
        Next
    End Sub
#End Region

End Module
