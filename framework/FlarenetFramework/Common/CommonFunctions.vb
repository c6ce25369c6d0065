Namespace FlarenetFramework.Common

    ''' <summary>
    ''' Helpers shared by the screens.
    ''' </summary>
    Public Module CommonFunctions

        ''' <summary>
        ''' Localized display text of an enum value: the Material_* text for a steel, else the
        ''' resource "Enum_<type without en_>_<member>" or "Enum_<member>", else the member name.
        ''' </summary>
        Public Function EnumToString(ByVal value As Object) As String
            If TypeOf value Is en_Material Then
                Select Case CType(value, en_Material)
                    Case en_Material.CarbonSteel
                        Return FnetResources.Resources.Material_Carbon_Steel
                    Case en_Material.StainlessSteel
                        Return FnetResources.Resources.Material_Stainless_Steel
                End Select
            End If
            Dim name As String = value.ToString()
            For Each key As String In {"Enum_" & value.GetType().Name.Replace("en_", "") & "_" & name, "Enum_" & name}
                Dim text As String = FnetResources.ResourceHelper.GetString(key)
                If Not String.Equals(text, key, StringComparison.OrdinalIgnoreCase) Then Return text
            Next
            Return name
        End Function

        ''' <summary>
        ''' The installed Excel as a year, asked from Excel itself. Without Excel the export still
        ''' runs (it writes the workbook itself), so the answer is then the newest format's year.
        ''' </summary>
        Public Function VersionOfExcel() As Integer
            Dim excel As Object
            Try
                excel = CreateObject("Excel.Application")
            Catch ex As Exception
                Return 2016
            End Try
            Try
                Select Case CInt(Val(excel.Version))
                    Case Is >= 16
                        Return 2016
                    Case 15
                        Return 2013
                    Case 14
                        Return 2010
                    Case 12
                        Return 2007
                    Case 11
                        Return 2003
                    Case 10
                        Return 2002
                    Case Else
                        Return 2000
                End Select
            Finally
                excel.Quit()
            End Try
        End Function

        ''' <summary>
        ''' Path of a new, empty temporary file with the given extension (e.g. ".xlsx").
        ''' </summary>
        Public Function GetTempFileName(ByVal extension As String) As String
            Dim tempFile As String = IO.Path.GetTempFileName()
            Dim file As String = IO.Path.ChangeExtension(tempFile, extension)
            IO.File.Move(tempFile, file)
            Return file
        End Function

    End Module

End Namespace
