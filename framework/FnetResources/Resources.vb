Imports System.Resources

Namespace FnetResources

    ''' <summary>
    ''' Captions, column names, enum texts, labels and titles of the screens. Texts are in Resources.resx.
    ''' </summary>
    Public NotInheritable Class Resources

        ''' <summary>
        ''' The base name "FnetResources.Resources" must match the manifest name of the resources
        ''' embedded in this assembly, or the first GetString call throws
        ''' MissingManifestResourceException. The manager is Friend so that ResourceHelper can reach
        ''' it, and ResourceHelper searches it before the other three managers. A key present here
        ''' and in another set therefore resolves to this set's text there.
        ''' </summary>
        Friend Shared ReadOnly ResourceManager As New ResourceManager("FnetResources.Resources", GetType(Resources).Assembly)

        ''' <summary>
        ''' Logo drawn in the printed page header: a blank (transparent) placeholder image.
        ''' </summary>
        Public Shared ReadOnly Property aspenone_white As System.Drawing.Bitmap
            Get
                ' Each read makes a new 120 by 32 pixel bitmap whose pixels start zeroed in the
                ' default 32-bit ARGB format. The caller owns that instance, and disposing it
                ' leaves later reads unaffected.
                Return New System.Drawing.Bitmap(120, 32)
            End Get
        End Property

        ''' <summary>
        ''' Every getter asks the manager afresh in the current UI culture, falling back to the
        ''' neutral resources, so a culture switch shows at the next read. No text is cached in this
        ''' class.
        ''' </summary>
        Public Shared ReadOnly Property Caption_Component_Name As String
            Get
                Return ResourceManager.GetString("Caption_Component_Name")
            End Get
        End Property

        Public Shared ReadOnly Property Caption_Property_Name As String
            Get
                Return ResourceManager.GetString("Caption_Property_Name")
            End Get
        End Property

        ''' <summary>
        ''' The key literal, not the property name, picks the entry. Renaming a property keeps its
        ''' text, while changing a literal to a key with no resx entry makes the property return
        ''' Nothing.
        ''' </summary>
        Public Shared ReadOnly Property Caption_Fitting_Description As String
            Get
                Return ResourceManager.GetString("Caption_Fitting_Description")
            End Get
        End Property

        ''' <summary>
        ''' When no culture's set holds the key, ResourceManager.GetString returns Nothing.
        ''' ResourceHelper.GetString differs here: it falls back to the key itself.
        ''' </summary>
        Public Shared ReadOnly Property Caption_Fitting_Offset As String
            Get
                Return ResourceManager.GetString("Caption_Fitting_Offset")
            End Get
        End Property

        Public Shared ReadOnly Property Caption_Fitting_Multiply As String
            Get
                Return ResourceManager.GetString("Caption_Fitting_Multiply")
            End Get
        End Property

        Public Shared ReadOnly Property Caption_Fitting_Reference As String
            Get
                Return ResourceManager.GetString("Caption_Fitting_Reference")
            End Get
        End Property

        Public Shared ReadOnly Property Caption_Internal_Diameter As String
            Get
                Return ResourceManager.GetString("Caption_Internal_Diameter")
            End Get
        End Property

        Public Shared ReadOnly Property Caption_Wall_Thickness As String
            Get
                Return ResourceManager.GetString("Caption_Wall_Thickness")
            End Get
        End Property

        Public Shared ReadOnly Property Caption_Node As String
            Get
                Return ResourceManager.GetString("Caption_Node")
            End Get
        End Property

        ''' <summary>
        ''' The same texts are reachable by key through ResourceHelper.GetString. For example,
        ''' GetString("Column_name") returns what Column_name returns here, since this manager is
        ''' searched first.
        ''' </summary>
        Public Shared ReadOnly Property Column_number As String
            Get
                Return ResourceManager.GetString("Column_number")
            End Get
        End Property

        Public Shared ReadOnly Property Column_description As String
            Get
                Return ResourceManager.GetString("Column_description")
            End Get
        End Property

        Public Shared ReadOnly Property Column_name As String
            Get
                Return ResourceManager.GetString("Column_name")
            End Get
        End Property

        Public Shared ReadOnly Property Column_NumberofActiveSources As String
            Get
                Return ResourceManager.GetString("Column_NumberofActiveSources")
            End Get
        End Property

        Public Shared ReadOnly Property Column_TotalFlowrate As String
            Get
                Return ResourceManager.GetString("Column_TotalFlowrate")
            End Get
        End Property

        Public Shared ReadOnly Property Column_VolumeFlow As String
            Get
                Return ResourceManager.GetString("Column_VolumeFlow")
            End Get
        End Property

        ''' <summary>
        ''' Enum_Pressure and Enum_SourceProperty_Pressure are distinct keys, so the two can hold
        ''' different texts. Each is looked up on its own.
        ''' </summary>
        Public Shared ReadOnly Property Enum_MassFlow As String
            Get
                Return ResourceManager.GetString("Enum_MassFlow")
            End Get
        End Property

        Public Shared ReadOnly Property Enum_Pressure As String
            Get
                Return ResourceManager.GetString("Enum_Pressure")
            End Get
        End Property

        Public Shared ReadOnly Property Enum_Tank As String
            Get
                Return ResourceManager.GetString("Enum_Tank")
            End Get
        End Property

        Public Shared ReadOnly Property Enum_StaticPressure As String
            Get
                Return ResourceManager.GetString("Enum_StaticPressure")
            End Get
        End Property

        ''' <summary>
        ''' Fallback works per key: a culture whose set lacks one of these Enum_SourceProperty_
        ''' entries shows the neutral text for that entry only. The others still show that culture's
        ''' text.
        ''' </summary>
        Public Shared ReadOnly Property Enum_SourceProperty_Pressure As String
            Get
                Return ResourceManager.GetString("Enum_SourceProperty_Pressure")
            End Get
        End Property

        Public Shared ReadOnly Property Enum_SourceProperty_Temperature As String
            Get
                Return ResourceManager.GetString("Enum_SourceProperty_Temperature")
            End Get
        End Property

        Public Shared ReadOnly Property Enum_SourceProperty_MassFlow As String
            Get
                Return ResourceManager.GetString("Enum_SourceProperty_MassFlow")
            End Get
        End Property

        Public Shared ReadOnly Property Enum_SourceProperty_MolarFlow As String
            Get
                Return ResourceManager.GetString("Enum_SourceProperty_MolarFlow")
            End Get
        End Property

        Public Shared ReadOnly Property Enum_SourceProperty_MachNo As String
            Get
                Return ResourceManager.GetString("Enum_SourceProperty_MachNo")
            End Get
        End Property

        Public Shared ReadOnly Property Enum_SourceProperty_Noise As String
            Get
                Return ResourceManager.GetString("Enum_SourceProperty_Noise")
            End Get
        End Property

        Public Shared ReadOnly Property Enum_SourceProperty_RhoV2 As String
            Get
                Return ResourceManager.GetString("Enum_SourceProperty_RhoV2")
            End Get
        End Property

        Public Shared ReadOnly Property Enum_SourceProperty_PresTotal As String
            Get
                Return ResourceManager.GetString("Enum_SourceProperty_PresTotal")
            End Get
        End Property

        Public Shared ReadOnly Property Label_PressureAllow As String
            Get
                Return ResourceManager.GetString("Label_PressureAllow")
            End Get
        End Property

        ''' <summary>
        ''' Label_TemperatureMaxAllow and Label_TemperatureMinAllow are separate entries, so a
        ''' translation has to supply both. Otherwise the missing one alone falls back to the
        ''' neutral text.
        ''' </summary>
        Public Shared ReadOnly Property Label_TemperatureMaxAllow As String
            Get
                Return ResourceManager.GetString("Label_TemperatureMaxAllow")
            End Get
        End Property

        Public Shared ReadOnly Property Label_TemperatureMinAllow As String
            Get
                Return ResourceManager.GetString("Label_TemperatureMinAllow")
            End Get
        End Property

        Public Shared ReadOnly Property Material_Carbon_Steel As String
            Get
                Return ResourceManager.GetString("Material_Carbon_Steel")
            End Get
        End Property

        Public Shared ReadOnly Property Material_Stainless_Steel As String
            Get
                Return ResourceManager.GetString("Material_Stainless_Steel")
            End Get
        End Property

        ''' <summary>
        ''' Two reads give equal strings, but the class keeps no copy of either. Each comes from the
        ''' manager at the time of the read.
        ''' </summary>
        Public Shared ReadOnly Property New_Fitting_Name As String
            Get
                Return ResourceManager.GetString("New_Fitting_Name")
            End Get
        End Property

        Public Shared ReadOnly Property New_Fitting_Reference As String
            Get
                Return ResourceManager.GetString("New_Fitting_Reference")
            End Get
        End Property

        Public Shared ReadOnly Property Title_SaveProfileImage As String
            Get
                Return ResourceManager.GetString("Title_SaveProfileImage")
            End Get
        End Property

        Public Shared ReadOnly Property Title_SaveProfileTxt As String
            Get
                Return ResourceManager.GetString("Title_SaveProfileTxt")
            End Get
        End Property

        Public Shared ReadOnly Property Title_SaveFlowMapImage As String
            Get
                Return ResourceManager.GetString("Title_SaveFlowMapImage")
            End Get
        End Property

        ''' <summary>
        ''' After the first read in a culture, the manager keeps that culture's resource set loaded.
        ''' Later reads of any property here therefore don't reload the resources.
        ''' </summary>
        Public Shared ReadOnly Property Wizard_AspenFlareSystemAnalyzer As String
            Get
                Return ResourceManager.GetString("Wizard_AspenFlareSystemAnalyzer")
            End Get
        End Property

    End Class

End Namespace
