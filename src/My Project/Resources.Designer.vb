' The project's resources: the strings of Resources.resx, and the plug-in's logo (a blank placeholder icon).
Imports System.Globalization
Imports System.Resources

Namespace My.Resources
    <HideModuleName()>
    Friend Module Resources
        Private _resourceManager As ResourceManager

        Friend ReadOnly Property ResourceManager As ResourceManager
            Get
                If _resourceManager Is Nothing Then _resourceManager = New ResourceManager("MarineWeightSchedule.Resources", GetType(Resources).Assembly)
                Return _resourceManager
            End Get
        End Property

        Friend Property Culture As CultureInfo

        Friend ReadOnly Property Logo_Plugin_Report As System.Drawing.Icon
            Get
                Return New System.Drawing.Icon(GetType(Resources).Assembly.GetManifestResourceStream("Logo_Plugin_Report.ico"))
            End Get
        End Property

        Friend ReadOnly Property Gblock_Str_BlockMass As String
            Get
                Return ResourceManager.GetString("Gblock_Str_BlockMass", Culture)
            End Get
        End Property

        Friend ReadOnly Property Gblock_Str_GBlockName As String
            Get
                Return ResourceManager.GetString("Gblock_Str_GBlockName", Culture)
            End Get
        End Property

        Friend ReadOnly Property Gblock_Str_GroupGLocation As String
            Get
                Return ResourceManager.GetString("Gblock_Str_GroupGLocation", Culture)
            End Get
        End Property

        Friend ReadOnly Property Gblock_Str_IsAGBlock As String
            Get
                Return ResourceManager.GetString("Gblock_Str_IsAGBlock", Culture)
            End Get
        End Property

        Friend ReadOnly Property Gblock_Str_IsNotAGBlock As String
            Get
                Return ResourceManager.GetString("Gblock_Str_IsNotAGBlock", Culture)
            End Get
        End Property

        Friend ReadOnly Property Gblock_Str_MissingGCenterData As String
            Get
                Return ResourceManager.GetString("Gblock_Str_MissingGCenterData", Culture)
            End Get
        End Property

        Friend ReadOnly Property Gblock_Str_ModelEveryGBlocValid As String
            Get
                Return ResourceManager.GetString("Gblock_Str_ModelEveryGBlocValid", Culture)
            End Get
        End Property

        Friend ReadOnly Property Gblock_Str_SelectABlockInst As String
            Get
                Return ResourceManager.GetString("Gblock_Str_SelectABlockInst", Culture)
            End Get
        End Property

        Friend ReadOnly Property Gblock_Str_SelectBlockGravityCenter As String
            Get
                Return ResourceManager.GetString("Gblock_Str_SelectBlockGravityCenter", Culture)
            End Get
        End Property

        Friend ReadOnly Property Gblock_Str_SelectGBlockInList As String
            Get
                Return ResourceManager.GetString("Gblock_Str_SelectGBlockInList", Culture)
            End Get
        End Property

        Friend ReadOnly Property Gblock_Str_SelectOneGBlockInList As String
            Get
                Return ResourceManager.GetString("Gblock_Str_SelectOneGBlockInList", Culture)
            End Get
        End Property

        Friend ReadOnly Property Gblock_Title_ModelAnalysis As String
            Get
                Return ResourceManager.GetString("Gblock_Title_ModelAnalysis", Culture)
            End Get
        End Property

        Friend ReadOnly Property Hydro_SelectUnderwaterProfile As String
            Get
                Return ResourceManager.GetString("Hydro_SelectUnderwaterProfile", Culture)
            End Get
        End Property

        Friend ReadOnly Property STD_Mass As String
            Get
                Return ResourceManager.GetString("STD_Mass", Culture)
            End Get
        End Property

        Friend ReadOnly Property STD_Name As String
            Get
                Return ResourceManager.GetString("STD_Name", Culture)
            End Get
        End Property
    End Module
End Namespace
