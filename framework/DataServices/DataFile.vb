Imports System.Data
Imports System.IO

Namespace DataServices

    ''' <summary>
    ''' Reads and writes the database files (DataSet XML with schema) kept in the Data folder
    ''' beside this assembly, and applies a caller's pending row changes to them.
    ''' </summary>
    Friend NotInheritable Class DataFile

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Full path of a database file. The assembly's original location is used, not a
        ''' shadow copy, so the Data folder copied beside it is found.
        ''' </summary>
        Friend Shared Function FilePath(ByVal fileName As String) As String
            Dim assemblyPath As String = New Uri(GetType(DataFile).Assembly.CodeBase).LocalPath
            Return Path.Combine(Path.GetDirectoryName(assemblyPath), "Data", fileName)
        End Function

        ''' <summary>
        ''' A fresh DataSet read from the file, schema included, with no pending changes.
        ''' </summary>
        Friend Shared Function Load(ByVal fileName As String) As DataSet
            Dim ds As New DataSet()
            ds.ReadXml(FilePath(fileName), XmlReadMode.ReadSchema)
            ds.AcceptChanges()
            Return ds
        End Function

        Friend Shared Sub Save(ByVal ds As DataSet, ByVal fileName As String)
            ds.AcceptChanges()
            ds.WriteXml(FilePath(fileName), XmlWriteMode.WriteSchema)
        End Sub

        ''' <summary>
        ''' Applies the source rows in one state (Added, ModifiedCurrent or Deleted) to the stored
        ''' table. Columns are matched by position, since editors rename them; stored rows are
        ''' found by the stored table's primary key. An added row takes the stored table's next
        ''' auto-increment id, which is written back into the source row (and through the
        ''' DataSet's relations into its child rows).
        ''' </summary>
        Friend Shared Sub ApplyRows(ByVal source As DataTable, ByVal target As DataTable, ByVal state As DataViewRowState)
            For Each row As DataRow In source.Select(Nothing, Nothing, state)
                If state = DataViewRowState.Added Then
                    Dim newRow As DataRow = target.NewRow()
                    CopyValues(row, newRow)
                    target.Rows.Add(newRow)
                    For Each key As DataColumn In target.PrimaryKey
                        If key.AutoIncrement AndAlso Not newRow(key.Ordinal).Equals(row(key.Ordinal)) Then
                            row(key.Ordinal) = newRow(key.Ordinal)
                        End If
                    Next
                Else
                    Dim keyValues As Object() = target.PrimaryKey.Select(Function(c) row(c.Ordinal, DataRowVersion.Original)).ToArray()
                    Dim stored As DataRow = target.Rows.Find(keyValues)
                    If stored Is Nothing Then
                        Throw New InvalidOperationException("Row " & String.Join(", ", keyValues) & " is not in table " & target.TableName & ".")
                    End If
                    If state = DataViewRowState.Deleted Then
                        stored.Delete()
                    Else
                        CopyValues(row, stored)
                    End If
                End If
            Next
        End Sub

        Private Shared Sub CopyValues(ByVal source As DataRow, ByVal target As DataRow)
            For Each column As DataColumn In target.Table.Columns
                If Not column.AutoIncrement Then
                    target(column.Ordinal) = source(column.Ordinal)
                End If
            Next
        End Sub

    End Class

End Namespace
