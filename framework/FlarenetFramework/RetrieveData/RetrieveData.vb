Imports System.Data
Imports System.Globalization
Imports System.Reflection
Imports FlarenetFramework.Common

Namespace FlarenetFramework

    ''' <summary>
    ''' Builds the DataTables behind the grid screens from the open case. Every call returns a new
    ''' table: callers rename the columns in place. Columns carry the extended properties the grids
    ''' read ("UnitType", "DataKey", "ColumnType", "PropertyName", "DataType"), and the tables of
    ''' unit operations carry "UOs", a Dictionary(Of Integer, UnitOperationBase) keyed by row position.
    ''' </summary>
    Partial Public Class RetrieveData

        ''' <summary>"no value / not calculated" sentinel of the model.</summary>
        Private Const NoValue As Double = -32767

        Public Sub New()
        End Sub

#Region "Case access"

        ''' <summary>
        ''' The open case, or Nothing when none is open (tables are then schema only).
        ''' </summary>
        Private ReadOnly Property OpenCase() As NetworkCase
            Get
                If Not FlarenetApplication.Instance.IsCaseExists Then
                    Return Nothing
                End If
                Return FlarenetApplication.Instance.CurrentCase
            End Get
        End Property

        ''' <summary>
        ''' Unit operations of the open case of the given kind, in case order; empty with no case.
        ''' </summary>
        Private Function UnitOps(Of T As UnitOperationBase)() As List(Of T)
            If Me.OpenCase Is Nothing Then
                Return New List(Of T)
            End If
            Return Me.OpenCase.GetUnitOps().OfType(Of T)().ToList()
        End Function

#End Region

#Region "Table helpers"

        ''' <summary>
        ''' Adds a column with its extended properties; empty or zero arguments add no property.
        ''' </summary>
        Private Shared Function AddColumn(ByVal table As DataTable, ByVal name As String, ByVal type As Type,
                                          Optional ByVal unitType As String = Nothing, Optional ByVal dataKey As String = Nothing,
                                          Optional ByVal columnType As Integer = 0, Optional ByVal dataType As String = Nothing) As DataColumn
            Dim column As DataColumn = table.Columns.Add(name, type)
            If Not String.IsNullOrEmpty(unitType) Then column.ExtendedProperties("UnitType") = unitType
            If dataKey IsNot Nothing Then column.ExtendedProperties("DataKey") = dataKey
            If columnType <> 0 Then column.ExtendedProperties("ColumnType") = columnType
            If Not String.IsNullOrEmpty(dataType) Then column.ExtendedProperties("DataType") = dataType
            Return column
        End Function

        ''' <summary>
        ''' A new table with an empty "UOs" dictionary.
        ''' </summary>
        Private Shared Function NewUnitOpTable(ByVal name As String) As DataTable
            Dim table As New DataTable(name)
            table.ExtendedProperties("UOs") = New Dictionary(Of Integer, UnitOperationBase)
            Return table
        End Function

        ''' <summary>
        ''' Adds a row for a unit operation and records it in "UOs" under the row's position.
        ''' </summary>
        Private Shared Function AddUnitOpRow(ByVal table As DataTable, ByVal uo As UnitOperationBase, ByVal values As Object()) As DataRow
            Dim uos As Dictionary(Of Integer, UnitOperationBase) = CType(table.ExtendedProperties("UOs"), Dictionary(Of Integer, UnitOperationBase))
            uos.Add(table.Rows.Count, uo)
            Return table.Rows.Add(values)
        End Function

        ''' <summary>
        ''' Value of a model property path ("SrcData.TempCalc") on an object; Nothing when a step is missing.
        ''' </summary>
        Private Shared Function GetPathValue(ByVal source As Object, ByVal path As String) As Object
            Dim current As Object = source
            For Each part As String In path.Split("."c)
                If current Is Nothing Then Return Nothing
                Dim pi As PropertyInfo = current.GetType().GetProperty(part)
                If pi Is Nothing OrElse pi.GetIndexParameters().Length > 0 Then Return Nothing
                current = pi.GetValue(current, Nothing)
            Next
            Return current
        End Function

        ''' <summary>
        ''' Cell value of a model value: a DoubleSimVar gives its value in the current unit set (DBNull
        ''' when unset), an enum its member name, a Boolean "True"/"False"; Nothing and an Integer or
        ''' enum -32767 (a cleared cell) give DBNull.
        ''' </summary>
        Private Shared Function CellValue(ByVal value As Object) As Object
            If value Is Nothing Then Return DBNull.Value
            If TypeOf value Is DoubleSimVar Then Return Number(CType(value, DoubleSimVar).Value)
            If TypeOf value Is Double Then Return Number(CDbl(value))
            If (TypeOf value Is Integer OrElse TypeOf value Is [Enum]) AndAlso Convert.ToInt32(value) = NoValue Then Return DBNull.Value
            If TypeOf value Is Boolean Then Return If(CBool(value), "True", "False")
            If TypeOf value Is [Enum] Then Return value.ToString()
            Return value
        End Function

        ''' <summary>
        ''' A Double, or DBNull for the no-value sentinel and non-finite values.
        ''' </summary>
        Private Shared Function Number(ByVal value As Double) As Object
            If value = NoValue OrElse Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
                Return DBNull.Value
            End If
            Return value
        End Function

        ''' <summary>
        ''' Value of a result quantity (DoubleSimVar or Nothing) as a Double, or DBNull.
        ''' </summary>
        Private Shared Function Number(ByVal value As DoubleSimVar) As Object
            If value Is Nothing Then Return DBNull.Value
            Return Number(value.Value)
        End Function

        ''' <summary>
        ''' Text of a result quantity in the current culture, with the format of the given key, or ""
        ''' when there is no value (the formatted result grids sort these texts with CDbl).
        ''' </summary>
        Private Shared Function NumberText(ByVal value As Object, ByVal objectType As String, ByVal key As String) As String
            Dim cell As Object = If(TypeOf value Is DoubleSimVar OrElse value Is Nothing, Number(CType(value, DoubleSimVar)), Number(CDbl(value)))
            If cell Is DBNull.Value Then Return ""
            Return CDbl(cell).ToString(XmlUtility.GetFormat(objectType, key), CultureInfo.CurrentCulture)
        End Function

        ''' <summary>
        ''' Difference of two result quantities in the current unit set, or the no-value sentinel.
        ''' </summary>
        Private Shared Function Difference(ByVal first As DoubleSimVar, ByVal second As DoubleSimVar) As Double
            If Number(first) Is DBNull.Value OrElse Number(second) Is DBNull.Value Then Return NoValue
            Return first.Value - second.Value
        End Function

#End Region

    End Class

End Namespace
