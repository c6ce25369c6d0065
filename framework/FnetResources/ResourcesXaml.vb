Imports System.Resources

Namespace FnetResources

    ''' <summary>
    ''' Texts shown in place of a profile. Texts are in ResourcesXaml.resx.
    ''' </summary>
    Public NotInheritable Class ResourcesXaml

        ''' <summary>
        ''' Reads the resources embedded as "FnetResources.ResourcesXaml" in this class's assembly.
        ''' As in ResourcesProperty, each getter below repeats the lookup per read in the current UI
        ''' culture and gives Nothing for a key absent from the .resx.
        ''' </summary>
        Friend Shared ReadOnly ResourceManager As New ResourceManager("FnetResources.ResourcesXaml", GetType(ResourcesXaml).Assembly)

        Public Shared ReadOnly Property Label_CalIncomplete As String
            Get
                Return ResourceManager.GetString("Label_CalIncomplete")
            End Get
        End Property

        Public Shared ReadOnly Property Label_NoFlowPath As String
            Get
                Return ResourceManager.GetString("Label_NoFlowPath")
            End Get
        End Property

    End Class

End Namespace
