Imports System.Data

Namespace DataServices

    ''' <summary>
    ''' The fittings database: loss coefficient K = Offset + Multiply * fT for each fitting.
    ''' Changable is 0 for shipped rows and -1 for rows the user added.
    ''' </summary>
    Public NotInheritable Class FittingsDataService

        Private Const FileName As String = "Fittings.xml"

        Private Sub New()
        End Sub

        ''' <summary>
        ''' A fresh fittings table, inside its own DataSet (the editor saves table.DataSet).
        ''' </summary>
        Public Shared Function GetFittingTable() As DataTable
            Return DataFile.Load(FileName).Tables(0)
        End Function

        ''' <summary>
        ''' Saves the added, changed and deleted fittings, then accepts the changes in ds.
        ''' </summary>
        Public Shared Sub UpdateFitting(ByVal ds As DataSet)
            Dim stored As DataSet = DataFile.Load(FileName)
            For Each state As DataViewRowState In {DataViewRowState.Deleted, DataViewRowState.ModifiedCurrent, DataViewRowState.Added}
                DataFile.ApplyRows(ds.Tables(0), stored.Tables(0), state)
            Next
            DataFile.Save(stored, FileName)
            ds.AcceptChanges()
        End Sub

    End Class

End Namespace
