Imports System.Resources

Namespace FnetResources

    ''' <summary>
    ''' Messages the screens show in message boxes. Texts are in ResourcesMessage.resx.
    ''' </summary>
    Public NotInheritable Class ResourcesMessage

        ''' <summary>
        ''' The base name must match the embedded ResourcesMessage resources. ResourceHelper
        ''' searches this manager second, so a key also held in Resources gets the Resources text
        ''' there, while the properties below read only this set.
        ''' </summary>
        Friend Shared ReadOnly ResourceManager As New ResourceManager("FnetResources.ResourcesMessage", GetType(ResourcesMessage).Assembly)

        ''' <summary>
        ''' Each read looks the key up in the current UI culture and yields Nothing when no set
        ''' holds it.
        ''' </summary>
        Public Shared ReadOnly Property Message_Wrong_Excel_Version As String
            Get
                Return ResourceManager.GetString("Message_Wrong_Excel_Version")
            End Get
        End Property

        Public Shared ReadOnly Property Message_Incomplete_PipeClass As String
            Get
                Return ResourceManager.GetString("Message_Incomplete_PipeClass")
            End Get
        End Property

        Public Shared ReadOnly Property Message_DataInvalid As String
            Get
                Return ResourceManager.GetString("Message_DataInvalid")
            End Get
        End Property

        Public Shared ReadOnly Property Message_FailtoSave As String
            Get
                Return ResourceManager.GetString("Message_FailtoSave")
            End Get
        End Property

        Public Shared ReadOnly Property Message_NoPrinter As String
            Get
                Return ResourceManager.GetString("Message_NoPrinter")
            End Get
        End Property

        ''' <summary>
        ''' A key missing here but present in Resources, ResourcesXaml or ResourcesProperty still
        ''' gives Nothing from a property of this class. ResourceHelper.GetString would find it.
        ''' </summary>
        Public Shared ReadOnly Property Message_Confirm_PSW_Failed As String
            Get
                Return ResourceManager.GetString("Message_Confirm_PSW_Failed")
            End Get
        End Property

        Public Shared ReadOnly Property Message_Update_DB_Failed As String
            Get
                Return ResourceManager.GetString("Message_Update_DB_Failed")
            End Get
        End Property

        Public Shared ReadOnly Property Message_Update_Database_Success As String
            Get
                Return ResourceManager.GetString("Message_Update_Database_Success")
            End Get
        End Property

    End Class

End Namespace
