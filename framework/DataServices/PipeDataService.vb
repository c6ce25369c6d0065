Imports System.Data

Namespace DataServices

    ''' <summary>
    ''' The pipe-schedule database: table 0 carbon steel, table 1 stainless steel, with internal
    ''' diameter and wall thickness in mm. Changable is 0 for shipped rows and -1 for user rows.
    ''' </summary>
    Public NotInheritable Class PipeDataService

        Private Const FileName As String = "PipeSchedule.xml"

        Private Sub New()
        End Sub

        ''' <summary>
        ''' A fresh DataSet with the schedules of both materials, carbon steel first.
        ''' </summary>
        Public Shared Function GetScheduleDataset() As DataSet
            Return DataFile.Load(FileName)
        End Function

        ''' <summary>
        ''' The nominal sizes found in the schedules, one table per material (carbon steel
        ''' first), each size once, as text in column 0.
        ''' </summary>
        Public Shared Function GetNominalInfoFromNominalDataset() As DataSet
            Dim schedules As DataSet = DataFile.Load(FileName)
            Dim nominals As New DataSet("NominalDatabase")
            For Each table As DataTable In schedules.Tables
                nominals.Tables.Add(table.DefaultView.ToTable(table.TableName, True, "Nominal"))
            Next
            Return nominals
        End Function

        ''' <summary>
        ''' Saves the added, changed and deleted schedules of both tables, then accepts the
        ''' changes in ds. Diameter and thickness are matched by position (the editor renames
        ''' them) and must be in mm.
        ''' </summary>
        Public Shared Sub UpdateSchedule(ByVal ds As DataSet)
            Dim stored As DataSet = DataFile.Load(FileName)
            For i As Integer = 0 To stored.Tables.Count - 1
                For Each state As DataViewRowState In {DataViewRowState.Deleted, DataViewRowState.ModifiedCurrent, DataViewRowState.Added}
                    DataFile.ApplyRows(ds.Tables(i), stored.Tables(i), state)
                Next
            Next
            DataFile.Save(stored, FileName)
            ds.AcceptChanges()
        End Sub

    End Class

End Namespace
