Imports FlarenetFramework.Exceptions

Namespace FlarenetFramework

    ''' <summary>
    ''' A relief scenario: which sources relieve and with what data. Invalid values raise
    ''' DataInvalidException.
    ''' </summary>
    Partial Public Class Scenario
        Inherits BaseObject

        Private ReadOnly m_Owner As NetworkCase
        Private ReadOnly m_SourceData As New Dictionary(Of Guid, SourceData)
        Private m_Dirty As Boolean = True

        Friend Sub New(ByVal owner As NetworkCase, ByVal name As String)
            Me.m_Owner = owner
            Me.Name = name
        End Sub

        ''' <summary>
        ''' The case holding the scenario.
        ''' </summary>
        Public ReadOnly Property Owner As NetworkCase
            Get
                Return Me.m_Owner
            End Get
        End Property

        ''' <summary>
        ''' True when the results are stale or not calculated.
        ''' </summary>
        Public ReadOnly Property Dirty As Boolean
            Get
                Return Me.m_Dirty
            End Get
        End Property

        Friend Sub SetDirty(ByVal dirty As Boolean)
            Me.m_Dirty = dirty
        End Sub

        ''' <summary>
        ''' One entry per source of the case.
        ''' </summary>
        Public ReadOnly Property SourceData As IEnumerable(Of SourceData)
            Get
                Return Me.m_SourceData.Values
            End Get
        End Property

        ''' <summary>
        ''' The entry of the source with this UID; Nothing when the unit operation is not a source.
        ''' </summary>
        Public Function GetSourceData(ByVal uid As Guid) As SourceData
            Dim data As SourceData = Nothing
            Me.m_SourceData.TryGetValue(uid, data)
            Return data
        End Function

        Friend Sub AddSourceData(ByVal source As SourceBase, ByVal data As SourceData)
            Me.m_SourceData.Add(source.UID, data)
        End Sub

        ''' <summary>
        ''' Returns "" when the value is valid; otherwise raises DataInvalidException.
        ''' </summary>
        Public Overrides Function Validate(ByVal key As String, ByVal value As Object, Optional ByVal index As Integer = 0) As String
            Dim message As String = MyBase.Validate(key, value, index)
            If Not String.IsNullOrEmpty(message) Then Throw New DataInvalidException(message)
            Return String.Empty
        End Function

        ''' <summary>
        ''' Sets a scenario field; raises DataInvalidException for an invalid value.
        ''' </summary>
        Public Overrides Sub SetPropertyValue(ByVal key As String, ByVal value As Object)
            Me.Validate(key, value)
            MyBase.SetPropertyValue(key, value)
        End Sub

        ''' <summary>
        ''' True when another scenario of the case has this name (any case).
        ''' </summary>
        Protected Overrides Function IsNameTaken(ByVal name As String) As Boolean
            Return Me.m_Owner.ScenManager.Scenarios.Any(Function(s) s IsNot Me AndAlso String.Equals(s.Name.Trim(), name, StringComparison.OrdinalIgnoreCase))
        End Function

    End Class

End Namespace
