Imports System.Resources

Namespace FnetResources

    ''' <summary>
    ''' Names of the profile quantities; Property_InletTemp is the key XmlUtility.GetFormat takes. Texts are in ResourcesProperty.resx.
    ''' </summary>
    Public NotInheritable Class ResourcesProperty

        ''' <summary>
        ''' Created once per class on first use, it reads the resources embedded under the name
        ''' "FnetResources.ResourcesProperty" in this class's own assembly, so that name must follow
        ''' the .resx file if it is renamed or moved to another namespace.
        ''' </summary>
        Friend Shared ReadOnly ResourceManager As New ResourceManager("FnetResources.ResourcesProperty", GetType(ResourcesProperty).Assembly)

        ''' <summary>
        ''' Each getter repeats the lookup on every read, in the current UI culture with fallback to
        ''' the neutral resources, so a culture switch shows on the next read. The key string must
        ''' match the .resx entry exactly, and an absent entry gives Nothing rather than an error.
        ''' </summary>
        Public Shared ReadOnly Property Property_Pressure As String
            Get
                Return ResourceManager.GetString("Property_Pressure")
            End Get
        End Property

        Public Shared ReadOnly Property Property_Temperature As String
            Get
                Return ResourceManager.GetString("Property_Temperature")
            End Get
        End Property

        Public Shared ReadOnly Property Property_MassFlow As String
            Get
                Return ResourceManager.GetString("Property_MassFlow")
            End Get
        End Property

        Public Shared ReadOnly Property Property_MolarFlow As String
            Get
                Return ResourceManager.GetString("Property_MolarFlow")
            End Get
        End Property

        Public Shared ReadOnly Property Property_MachNo As String
            Get
                Return ResourceManager.GetString("Property_MachNo")
            End Get
        End Property

        Public Shared ReadOnly Property Property_Noise As String
            Get
                Return ResourceManager.GetString("Property_Noise")
            End Get
        End Property

        Public Shared ReadOnly Property Property_RhoV2 As String
            Get
                Return ResourceManager.GetString("Property_RhoV2")
            End Get
        End Property

        Public Shared ReadOnly Property Property_PresTotal As String
            Get
                Return ResourceManager.GetString("Property_PresTotal")
            End Get
        End Property

        Public Shared ReadOnly Property Property_InletTemp As String
            Get
                Return ResourceManager.GetString("Property_InletTemp")
            End Get
        End Property

    End Class

End Namespace
