Imports System.Data
Imports System.IO
Imports DataServices
Imports Xunit

''' <summary>
''' The database services. Each test works on the shipped files and puts them back afterwards.
''' </summary>
Public Class DataServicesTests
    Implements IDisposable

    ''' <summary>
    ''' CodeBase is a file URI, so it goes through Uri.LocalPath to get a plain path before the
    ''' folder name is taken; the xml files are looked for in a Data folder beside that assembly.
    ''' </summary>
    Private ReadOnly m_Folder As String = Path.Combine(Path.GetDirectoryName(New Uri(GetType(PipeDataService).Assembly.CodeBase).LocalPath), "Data")
    ''' <summary>
    ''' Keyed by full file path, it holds each xml file's bytes as they were when this test object
    ''' was made, for Dispose to write back.
    ''' </summary>
    Private ReadOnly m_Saved As New Dictionary(Of String, Byte())

    ''' <summary>
    ''' xUnit makes a new instance for every test, so this snapshot is taken before each test and
    ''' restored after it. GetFiles looks only in the top folder, so xml files in subfolders are not
    ''' saved.
    ''' </summary>
    Public Sub New()
        For Each file As String In Directory.GetFiles(m_Folder, "*.xml")
            m_Saved(file) = System.IO.File.ReadAllBytes(file)
        Next
    End Sub

    ''' <summary>
    ''' Writing the saved bytes back gives each test the shipped content whatever an earlier test
    ''' saved, which is why one test can add "3 inch" to stainless and another can expect it absent.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each pair In m_Saved
            System.IO.File.WriteAllBytes(pair.Key, pair.Value)
        Next
    End Sub

    <Fact>
    Public Sub FittingSave_AppliesAddedChangedAndDeletedRows()
        ' One changed, one deleted and one added row: after the save the reloaded row count must
        ' equal the starting count (−1 + 1).
        Dim table As DataTable = FittingsDataService.GetFittingTable()
        Dim count As Integer = table.Rows.Count
        table.Rows(0)("Multiply") = 31.5
        ' The id is read before Delete because a deleted DataRow's current values can no longer be
        ' read.
        Dim deletedId As Object = table.Rows(1)("id")
        table.Rows(1).Delete()
        ' The new row's id is left unset here; finding it after the reload relies on the table or
        ' the save giving it one.
        Dim added As DataRow = table.NewRow()
        added("Description") = "User fitting"
        added("Offset") = 1
        added("Multiply") = 0
        added("Reference") = "user"
        added("Changable") = -1
        table.Rows.Add(added)

        FittingsDataService.UpdateFitting(table.DataSet)

        ' The save is expected to accept the changes on the dataset it was given, leaving nothing
        ' pending.
        Assert.False(table.DataSet.HasChanges())
        Dim reloaded As DataTable = FittingsDataService.GetFittingTable()
        Assert.Equal(count, reloaded.Rows.Count)
        ' Row 0 is still the edited row, so its id finds the stored copy, which must carry 31.5.
        Assert.Equal(31.5, CDbl(reloaded.Rows.Find(table.Rows(0)("id"))("Multiply")))
        Assert.Null(reloaded.Rows.Find(deletedId))
        Dim user As DataRow = reloaded.Rows.Find(added("id"))
        Assert.Equal("User fitting", user("Description"))
        Assert.Equal(-1, CInt(user("Changable")))
    End Sub

    <Fact>
    Public Sub ScheduleSave_MapsRenamedDiameterAndThicknessByPosition()
        Dim ds As DataSet = PipeDataService.GetScheduleDataset()
        ' Column 1 holds the size text; the first carbon row is "2 inch".
        Assert.Equal("2 inch", ds.Tables(0).Rows(0)(1))
        ' Columns 3 and 4 get multi-line header names in every table. The reload still reads
        ' Internal_Diameter and Wall_Thickness, so the save must map these two columns by
        ' position, not by name.
        For Each table As DataTable In ds.Tables
            table.Columns(3).ColumnName = "Internal diameter" & vbNewLine & "(mm)"
            table.Columns(4).ColumnName = "Wall thickness" & vbNewLine & "(mm)"
        Next
        Dim stainless As DataTable = ds.Tables(1)
        Dim count As Integer = stainless.Rows.Count
        Dim added As DataRow = stainless.NewRow()
        ' Values go in column order; the id is Nothing, so ItemArray uses the column's default and
        ' the table supplies it. Changable is -1, as for a user row.
        added.ItemArray = {Nothing, "12 inch", "User", 300.0, 11.9, -1, "British"}
        stainless.Rows.Add(added)
        stainless.Rows(0)(3) = 54.0
        Dim deletedId As Object = stainless.Rows(1)("id")
        stainless.Rows(1).Delete()

        PipeDataService.UpdateSchedule(ds)

        Dim reloaded As DataTable = PipeDataService.GetScheduleDataset().Tables(1)
        Assert.Equal(count, reloaded.Rows.Count)
        Assert.Equal(54.0, CDbl(reloaded.Rows.Find(stainless.Rows(0)("id"))("Internal_Diameter")))
        Assert.Null(reloaded.Rows.Find(deletedId))
        Dim user As DataRow = reloaded.Rows.Find(added("id"))
        ' Compared as text: 300.0 reads back as "300" and 11.9 as "11.9".
        Assert.Equal({"User", "300", "11.9"}, {user("Schedule"), user("Internal_Diameter").ToString(), user("Wall_Thickness").ToString()})
    End Sub

    <Fact>
    Public Sub ComponentSave_StoresNewComponentWithItsProperties()
        Dim ds As DataSet = ComponentDataService.GetComponentDataset()
        Dim components As DataTable = ds.Tables(0)
        Dim definitions As DataTable = ComponentDataService.GetPropertyTable()
        ' As the editor's Add does: the new id is read at once and given to the property rows.
        Dim newRow As DataRow = components.NewRow()
        ' Column 1 is the one later selected on name.
        newRow(1) = "Hydrogen sulphide"
        newRow("type") = "Misc"
        newRow("aspen_name") = " "
        newRow("Changable") = -1
        components.Rows.Add(newRow)
        For Each definition As DataRow In definitions.Rows
            ' Values go in table 1's column order. newRow("id") is read right after Rows.Add, so
            ' the component row must already have its id at that point, as the editor's Add
            ' expects.
            ds.Tables(1).Rows.Add(definition("name"), newRow("id"), definition("id"), definition("default_value"))
        Next
        ' Only property 1 of the new component gets a value other than its default; it is the one
        ' checked after the reload.
        ds.Tables(1).Select("property_id = 1 AND component_id = " & newRow("id").ToString())(0)("value") = 34.08

        ComponentDataService.UpdateComponent(ds)

        Dim reloaded As DataSet = ComponentDataService.GetComponentDataset()
        ' Single throws if the component was stored twice or not at all.
        Dim stored As DataRow = reloaded.Tables(0).Select("name = 'Hydrogen sulphide'").Single()
        Dim values As DataRow() = stored.GetChildRows(reloaded.Relations(0))
        ' Every property definition must have produced exactly one stored value row.
        Assert.Equal(definitions.Rows.Count, values.Length)
        Assert.Equal(34.08, CDbl(values.Single(Function(r) CInt(r("property_id")) = 1)("value")))
    End Sub

    <Fact>
    Public Sub ComponentSave_DeletesComponentWithItsProperties()
        Dim ds As DataSet = ComponentDataService.GetComponentDataset()
        Dim count As Integer = ds.Tables(1).Rows.Count
        Dim component As DataRow = ds.Tables(0).Rows(0)
        ' Counted before Delete, since deleting the component is expected to remove these child
        ' rows with it.
        Dim values As Integer = component.GetChildRows(ds.Relations(0)).Length
        component.Delete()

        ComponentDataService.UpdateComponent(ds)

        Dim reloaded As DataSet = ComponentDataService.GetComponentDataset()
        ' The reloaded value table must have lost exactly the deleted component's rows.
        Assert.Equal(count - values, reloaded.Tables(1).Rows.Count)
        ' A deleted DataRow stays in Rows until changes are accepted, so this equality holds only
        ' if the save accepted them and dropped the row from the in-memory table.
        Assert.Equal(ds.Tables(0).Rows.Count, reloaded.Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub PipeSizes_IsValidSizeFollowsTheSavedSchedules()
        ' The list is built before the save and is only updated by the explicit UpdatePipeSizes
        ' call.
        Dim sizes As New FlarenetFramework.PipeSizeList()
        Assert.True(sizes.IsValidSize("12 inch", FlarenetFramework.Common.en_Material.StainlessSteel, "40S"))
        Assert.False(sizes.IsValidSize("3 inch", FlarenetFramework.Common.en_Material.StainlessSteel, "40S"))
        ' "-" as the size or as the schedule is accepted for any combination.
        Assert.True(sizes.IsValidSize("-", FlarenetFramework.Common.en_Material.StainlessSteel, "40S"))
        Assert.True(sizes.IsValidSize("12 inch", FlarenetFramework.Common.en_Material.StainlessSteel, "-"))
        Dim ds As DataSet = PipeDataService.GetScheduleDataset()
        ' The id is Nothing, so the table fills it; the wall thickness is 5.49 mm.
        ds.Tables(1).Rows.Add(Nothing, "3 inch", "40S", 77.92, 5.49, -1, "British")
        PipeDataService.UpdateSchedule(ds)

        sizes.UpdatePipeSizes()

        Assert.True(sizes.IsValidSize("3 inch", FlarenetFramework.Common.en_Material.StainlessSteel, "40S"))
        ' The new entry is expected last, with 5.49 mm held internally as 0.00549 m (checked to 8
        ' places).
        Assert.Equal(0.00549, sizes.AllPipeSizes.Last().Thickness.InternalValue, 8)
    End Sub

    <Fact>
    Public Sub NominalDataset_ListsEachSizeOncePerMaterialAsText()
        Dim ds As DataSet = PipeDataService.GetNominalInfoFromNominalDataset()
        ' Cast(Of String) throws if a size cell is not text, so this also checks that column 0
        ' holds strings.
        Dim carbon As List(Of String) = ds.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r(0)).Cast(Of String).ToList()
        Dim stainless As List(Of String) = ds.Tables(1).Rows.Cast(Of DataRow).Select(Function(r) r(0)).Cast(Of String).ToList()
        Assert.Contains("3 inch", carbon)
        ' The constructor snapshot and Dispose keep other tests' saves out, so stainless still
        ' lacks "3 inch" here.
        Assert.DoesNotContain("3 inch", stainless)
        ' Equal counts mean no size appears twice for one material.
        Assert.Equal(carbon.Distinct().Count(), carbon.Count)
        Assert.Contains("12 inch", stainless)
    End Sub

End Class
