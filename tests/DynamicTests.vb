Imports FlarenetFramework
Imports Xunit

Public Class DynamicTests

    <Fact>
    Public Sub Logger_RemovesVariableAndHistoryThroughCopies()
        ' DynamicVariables gives each logger a copy of the picked variable with a history of it.
        Dim original As New Variable("P-101", "Pipe", "PresCalc", "Hi")
        Dim kept As New Variable("P-101", "Pipe", "TempCalc", "Hi")
        Dim logger As New DataLoggerObject()
        For Each v As Variable In {original, kept}
            Dim copy As New Variable(v.ObjectName, v.ObjectType, v.ObjectProperty, "Hi")
            logger.VariablesList.Add(copy)
            logger.VariableHistoryList.Add(New VariableHistory With {.VariableReference = copy})
        Next

        ' DynamicVariables removes the original and a new history wrapper of it, as DataLoggerChild does.
        logger.VariablesList.Remove(original)
        logger.VariableHistoryList.Remove(New VariableHistory With {.VariableReference = original})

        Assert.Equal({kept}, logger.VariablesList)
        Assert.Equal(kept, logger.VariableHistoryList.Single().VariableReference)
    End Sub

    <Fact>
    Public Sub Logger_GivesAHistoryAddedAfterSamplesAMissingValuePerLoggedTime()
        ' DynamicVariables adds an empty history to loggers that already hold samples.
        Dim logger As New DataLoggerObject()
        logger.TimeArray.AddRange({0.0, 1.0, 2.0})
        Dim history As New VariableHistory With {.VariableReference = New Variable("P-101", "Pipe", "PresCalc", "Hi")}
        logger.VariableHistoryList.Add(history)

        Assert.Equal({-32767.0, -32767.0, -32767.0}, history.Histrory)
    End Sub

    <Fact>
    Public Sub Variable_NotifiesAnEditSoItsGridRowFollows()
        ' VariablesNavigator edits the variable that a logger page's grid row shows.
        Dim v As New Variable("P-101", "Pipe", "PresCalc", "P-101 - PresCalc")
        Dim changed As New List(Of String)
        AddHandler v.PropertyChanged, Sub(s, e) changed.Add(e.PropertyName)
        v.ObjectName = "P-102"
        v.ObjectProperty = "TempCalc"
        v.ObjectName = "P-102"
        Assert.Equal({"ObjectName", "ObjectProperty", "PropertyFriendlyName"}, changed)
    End Sub

End Class
