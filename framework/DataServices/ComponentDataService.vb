Imports System.Data

Namespace DataServices

    ''' <summary>
    ''' The pure-component database: components (table 0), their property values (table 1,
    ''' related to table 0 by component_id) and the property definitions.
    ''' </summary>
    Public NotInheritable Class ComponentDataService

        Private Const FileName As String = "Components.xml"
        Private Const PropertyTableName As String = "Property"

        Private Sub New()
        End Sub

        ''' <summary>
        ''' A fresh DataSet with the components and their property values.
        ''' </summary>
        Public Shared Function GetComponentDataset() As DataSet
            Dim ds As DataSet = DataFile.Load(FileName)
            ds.Tables.Remove(PropertyTableName)
            Return ds
        End Function

        ''' <summary>
        ''' The property definitions (id, name, default_value), one row each.
        ''' </summary>
        Public Shared Function GetPropertyTable() As DataTable
            Return DataFile.Load(FileName).Tables(PropertyTableName)
        End Function

        ''' <summary>
        ''' Saves both tables: new and changed components first, so that new components get
        ''' their stored ids and pass them to their property rows; then the property rows;
        ''' deleted components last (their property rows go with them).
        ''' </summary>
        Public Shared Sub UpdateComponent(ByVal ds As DataSet)
            Dim stored As DataSet = DataFile.Load(FileName)
            Dim components As DataTable = ds.Tables(0)
            Dim properties As DataTable = ds.Tables(1)
            DataFile.ApplyRows(components, stored.Tables(components.TableName), DataViewRowState.Added)
            DataFile.ApplyRows(components, stored.Tables(components.TableName), DataViewRowState.ModifiedCurrent)
            For Each state As DataViewRowState In {DataViewRowState.Deleted, DataViewRowState.ModifiedCurrent, DataViewRowState.Added}
                DataFile.ApplyRows(properties, stored.Tables(properties.TableName), state)
            Next
            DataFile.ApplyRows(components, stored.Tables(components.TableName), DataViewRowState.Deleted)
            DataFile.Save(stored, FileName)
            ds.AcceptChanges()
        End Sub

    End Class

End Namespace
