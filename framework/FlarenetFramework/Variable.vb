Imports System.ComponentModel

Namespace FlarenetFramework

    ''' <summary>
    ''' A quantity followed during a dynamic run: one property of one model object. Two variables
    ''' are equal when they name the same object and property, so a copy stands for the original.
    ''' Its property changes are notified, so a grid row showing it follows an edit.
    ''' </summary>
    Public Class Variable
        Implements INotifyPropertyChanged

        Private m_ObjectName As String
        Private m_ObjectType As String
        Private m_ObjectProperty As String
        Private m_PropertyFriendlyName As String
        Private m_IsChecked As Boolean = True
        Private m_TagForPlotLegend As String

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public Sub New(ByVal objectName As String, ByVal objectType As String, ByVal objectProperty As String, ByVal tagForPlotLegend As String)
            Me.ObjectName = objectName
            Me.ObjectType = objectType
            Me.ObjectProperty = objectProperty
            Me.TagForPlotLegend = tagForPlotLegend
        End Sub

        ''' <summary>
        ''' Name of the model object.
        ''' </summary>
        Public Property ObjectName As String
            Get
                Return Me.m_ObjectName
            End Get
            Set(ByVal value As String)
                Me.SetField(Me.m_ObjectName, value, "ObjectName")
            End Set
        End Property

        ''' <summary>
        ''' Kind of the model object (e.g. "Pipe").
        ''' </summary>
        Public Property ObjectType As String
            Get
                Return Me.m_ObjectType
            End Get
            Set(ByVal value As String)
                Me.SetField(Me.m_ObjectType, value, "ObjectType")
            End Set
        End Property

        ''' <summary>
        ''' The logged property of the object; the display name follows it until one is given.
        ''' </summary>
        Public Property ObjectProperty As String
            Get
                Return Me.m_ObjectProperty
            End Get
            Set(ByVal value As String)
                If Me.SetField(Me.m_ObjectProperty, value, "ObjectProperty") Then RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("PropertyFriendlyName"))
            End Set
        End Property

        ''' <summary>
        ''' Display name of the property; the property itself until one is given.
        ''' </summary>
        Public Property PropertyFriendlyName As String
            Get
                Return If(String.IsNullOrEmpty(Me.m_PropertyFriendlyName), Me.ObjectProperty, Me.m_PropertyFriendlyName)
            End Get
            Set(ByVal value As String)
                Me.SetField(Me.m_PropertyFriendlyName, value, "PropertyFriendlyName")
            End Set
        End Property

        ''' <summary>
        ''' True when strip charts plot this variable.
        ''' </summary>
        Public Property IsChecked As Boolean
            Get
                Return Me.m_IsChecked
            End Get
            Set(ByVal value As Boolean)
                Me.SetField(Me.m_IsChecked, value, "IsChecked")
            End Set
        End Property

        ''' <summary>
        ''' Label of the variable's series in a strip-chart legend.
        ''' </summary>
        Public Property TagForPlotLegend As String
            Get
                Return Me.m_TagForPlotLegend
            End Get
            Set(ByVal value As String)
                Me.SetField(Me.m_TagForPlotLegend, value, "TagForPlotLegend")
            End Set
        End Property

        ''' <summary>
        ''' Sets the field and notifies the change; False when the value was already there.
        ''' </summary>
        Private Function SetField(Of T)(ByRef field As T, ByVal value As T, ByVal name As String) As Boolean
            If Object.Equals(field, value) Then Return False
            field = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
            Return True
        End Function

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim other As Variable = TryCast(obj, Variable)
            Return other IsNot Nothing AndAlso String.Equals(Me.ObjectName, other.ObjectName) AndAlso String.Equals(Me.ObjectProperty, other.ObjectProperty)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return If(Me.ObjectName, String.Empty).GetHashCode() Xor If(Me.ObjectProperty, String.Empty).GetHashCode()
        End Function

    End Class

    ''' <summary>
    ''' The values logged for one variable, one per entry of the logger's TimeArray; -32767 marks
    ''' a missing sample. Equal to any history of an equal variable.
    ''' </summary>
    Public Class VariableHistory

        Private ReadOnly m_History As New List(Of Double)

        ''' <summary>
        ''' The logged variable.
        ''' </summary>
        Public Property VariableReference As Variable

        ''' <summary>
        ''' The logged values (the name is spelled as the screens spell it).
        ''' </summary>
        Public ReadOnly Property Histrory As List(Of Double)
            Get
                Return Me.m_History
            End Get
        End Property

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim other As VariableHistory = TryCast(obj, VariableHistory)
            Return other IsNot Nothing AndAlso Object.Equals(Me.VariableReference, other.VariableReference)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return If(Me.VariableReference Is Nothing, 0, Me.VariableReference.GetHashCode())
        End Function

    End Class

End Namespace
