Imports System.Resources

Namespace FnetResources

    ''' <summary>
    ''' Looks up a text by key in the same resource set as the typed resource classes.
    ''' </summary>
    Public NotInheritable Class ResourceHelper

        Private Shared ReadOnly m_Managers As ResourceManager() = {Resources.ResourceManager, ResourcesMessage.ResourceManager,
                                                                  ResourcesXaml.ResourceManager, ResourcesProperty.ResourceManager}

        ''' <summary>
        ''' Gets the text of a resource key in the current UI culture.
        ''' </summary>
        ''' <param name="key">Resource key, e.g. "Column_name".</param>
        ''' <returns>The text, or the key itself when no resource has that key.</returns>
        Public Shared Function GetString(ByVal key As String) As String
            If String.IsNullOrEmpty(key) Then Return String.Empty
            For Each manager As ResourceManager In m_Managers
                Dim text As String = manager.GetString(key)
                If text IsNot Nothing Then Return text
            Next
            Return key
        End Function

    End Class

End Namespace
