' Stand-in for Revit 2019's enumerations in Autodesk.Revit.DB that the add-in names, and for the storage type Revit gives
' each built-in parameter (ParameterStorage.StorageOf). Only the members the add-in (or this stand-in) uses.
' Numbers: Revit's where the add-in's output, casts or comparisons depend on them (BuiltInParameter, BuiltInCategory,
' DisplayUnitType, CompoundStructureError); other names (the add-in's own where the real API lacks them, kept as it
' writes them) get distinct stand-in values (BuiltInParameter from -1900001 down, BuiltInCategory from -2009001 down).
' Two aliases join what the add-in writes under one name and reads under another:
' PROPERTY_SET_ASSET_CLASS = PHY_MATERIAL_PARAM_CLASS, ES_GUID_PARAM = LOAD_COMMENTS.
' The material enums (StructuralAssetClass, StructuralBehavior, MaterialAspect, MaterialFunctionAssignment) are in Materials.vb.

Namespace Autodesk.Revit.DB

    Public Enum BuiltInParameter
        ALL_MODEL_INSTANCE_COMMENTS = -1010106
        COLUMN_BASE_FX = -1900001
        COLUMN_BASE_FY = -1900002
        COLUMN_BASE_FZ = -1900003
        COLUMN_BASE_MX = -1900004
        COLUMN_BASE_MY = -1900005
        COLUMN_BASE_MZ = -1900006
        COLUMN_BASE_RELEASE = -1900007
        COLUMN_TOP_FX = -1900008
        COLUMN_TOP_FY = -1900009
        COLUMN_TOP_FZ = -1900010
        COLUMN_TOP_MX = -1900011
        COLUMN_TOP_MY = -1900012
        COLUMN_TOP_MZ = -1900013
        COLUMN_TOP_RELEASE = -1900014
        END_FX = -1900015
        END_FY = -1900016
        END_FZ = -1900017
        END_MX = -1900018
        END_MY = -1900019
        END_MZ = -1900020
        ES_GUID_PARAM = LOAD_COMMENTS
        FAMILY_BASE_LEVEL_OFFSET_PARAM = -1001357
        FAMILY_BASE_LEVEL_PARAM = -1001350
        FAMILY_TOP_LEVEL_OFFSET_PARAM = -1001358
        FAMILY_TOP_LEVEL_PARAM = -1001351
        FLOOR_ATTR_THICKNESS_PARAM = -1001900
        FLOOR_PARAM_SPAN_DIRECTION = -1001955
        IFC_EXPORT_ELEMENT_AS = -1900021
        INSTANCE_REFERENCE_LEVEL_PARAM = -1001383
        LOAD_COMMENTS = -1015083
        LOAD_FORCE_FX = -1015010
        LOAD_FORCE_FY = -1015011
        LOAD_FORCE_FZ = -1015012
        LOAD_MOMENT_MX = -1015013
        LOAD_MOMENT_MY = -1015014
        LOAD_MOMENT_MZ = -1015015
        LOAD_USE_LOCAL_COORDINATE_SYSTEM = -1015001
        MATERIAL_PARAM_POISSONMODULUS = -1900022
        MATERIAL_PARAM_SHEARMODULUS = -1900023
        MATERIAL_PARAM_YOUNGMODULUS = -1900024
        MEMBER_BOTTOM_RELEASES_PARAM = -1900025
        MEMBER_COLUMN_BOTTOM_RELEASED_DIRECTION_X = -1900026
        MEMBER_COLUMN_BOTTOM_RELEASED_DIRECTION_Y = -1900027
        MEMBER_COLUMN_BOTTOM_RELEASED_DIRECTION_Z = -1900028
        MEMBER_COLUMN_BOTTOM_RELEASED_ROTATION_X = -1900029
        MEMBER_COLUMN_BOTTOM_RELEASED_ROTATION_Y = -1900030
        MEMBER_COLUMN_BOTTOM_RELEASED_ROTATION_Z = -1900031
        MEMBER_COLUMN_TOP_RELEASED_DIRECTION_X = -1900032
        MEMBER_COLUMN_TOP_RELEASED_DIRECTION_Y = -1900033
        MEMBER_COLUMN_TOP_RELEASED_DIRECTION_Z = -1900034
        MEMBER_COLUMN_TOP_RELEASED_ROTATION_X = -1900035
        MEMBER_COLUMN_TOP_RELEASED_ROTATION_Y = -1900036
        MEMBER_COLUMN_TOP_RELEASED_ROTATION_Z = -1900037
        MEMBER_TOP_RELEASES_PARAM = -1900038
        OMNICLASS_CODE = -1002502
        PHY_MATERIAL_PARAM_CLASS = -1150464
        PROPERTY_SET_ASSET_CLASS = PHY_MATERIAL_PARAM_CLASS
        PROPERTY_SET_CONCRETE_COMPRESSION = -1900039
        PROPERTY_SET_ISOTROPIC_ELASTIC_MODULUS = -1900040
        PROPERTY_SET_ISOTROPIC_POISSON_RATIO = -1900041
        PROPERTY_SET_ISOTROPIC_SHEAR_MODULUS = -1900042
        PROPERTY_SET_ISOTROPIC_THERMAL_EXPANSION_COEFF = -1900043
        PROPERTY_SET_LIGHTWEIGHT = -1900044
        PROPERTY_SET_MASS_DENSITY = -1900045
        PROPERTY_SET_MATERIAL_BEHAVIOR = -1900046
        PROPERTY_SET_NU12 = -1900047
        PROPERTY_SET_NU13 = -1900048
        PROPERTY_SET_NU23 = -1900049
        PROPERTY_SET_SHEAR_STRENGTH_REDUCTION = -1900050
        PROPERTY_SET_STRUCTURAL_ULTIMATE_STRENGTH = -1900051
        PROPERTY_SET_STRUCTURAL_YIELD_STRENGTH = -1900052
        PROPERTY_SET_XDIRECTION_ELASTIC_MODULUS = -1900053
        PROPERTY_SET_XDIRECTION_THERMAL_EXPANSION_COEFF = -1900054
        PROPERTY_SET_XYDIRECTION_SHEAR_MODULUS = -1900055
        PROPERTY_SET_XZDIRECTION_SHEAR_MODULUS = -1900056
        PROPERTY_SET_YDIRECTION_ELASTIC_MODULUS = -1900057
        PROPERTY_SET_YDIRECTION_THERMAL_EXPANSION_COEFF = -1900058
        PROPERTY_SET_YZDIRECTION_SHEAR_MODULUS = -1900059
        PROPERTY_SET_ZDIRECTION_ELASTIC_MODULUS = -1900060
        PROPERTY_SET_ZDIRECTION_THERMAL_EXPANSION_COEFF = -1900061
        ROOF_SLOPE = -1006016
        SCHEDULE_BASE_LEVEL_OFFSET_PARAM = -1002065
        SCHEDULE_LEVEL_PARAM = -1002062
        SCHEDULE_TOP_LEVEL_OFFSET_PARAM = -1002066
        SLANTED_COLUMN_TYPE_PARAM = -1150171
        START_FX = -1900062
        START_FY = -1900063
        START_FZ = -1900064
        START_MX = -1900065
        START_MY = -1900066
        START_MZ = -1900067
        STRUCTURAL_ANALYSIS_CARDINAL_POINT = -1900068
        STRUCTURAL_BEAM_END0_ELEVATION = -1001571
        STRUCTURAL_BEAM_END0_JUSTIFY = -1900069
        STRUCTURAL_BEAM_END0_PERPENDICULAR_JUSTIFY = -1900070
        STRUCTURAL_BEAM_END0_PERPENDICULAR_OFFSET = -1900071
        STRUCTURAL_BEAM_END1_ELEVATION = -1001572
        STRUCTURAL_BEAM_END1_PERPENDICULAR_OFFSET = -1900072
        STRUCTURAL_BEHAVIOR_LEFTSIDE_RELEASED = -1900073
        STRUCTURAL_BEHAVIOR_RIGHTSIDE_RELEASED = -1900074
        STRUCTURAL_BEND_DIR_ANGLE = -1001586
        STRUCTURAL_BEND_DIR_RELEASE = -1900075
        STRUCTURAL_CAMBER = -1001530
        STRUCTURAL_COLUMN_JUSTIFICATION_NZ = -1900076
        STRUCTURAL_COLUMN_JUSTIFY_NY = -1900077
        STRUCTURAL_COLUMN_LOCATION_OFFSET_X = -1900078
        STRUCTURAL_COLUMN_LOCATION_OFFSET_Y = -1900079
        STRUCTURAL_CONNECTION_USE_TYPE_DEFINITION = -1900080
        STRUCTURAL_DECK_CONCRETE_THICKNESS = -1900081
        STRUCTURAL_MATERIAL_PARAM = -1005500
        STRUCTURAL_MATERIAL_PARAM_BEHAVIOR = -1900082
        STRUCTURAL_MATERIAL_PARAM_CONCRETE_COMPRESSION = -1900083
        STRUCTURAL_MATERIAL_PARAM_CONCRETE_REINFORCEMENT = -1900084
        STRUCTURAL_MATERIAL_PARAM_CONCRETE_STEEL_SHEAR = -1900085
        STRUCTURAL_MATERIAL_PARAM_DAMPINGRATIO = -1900086
        STRUCTURAL_MATERIAL_PARAM_LIGHTWEIGHT = -1900087
        STRUCTURAL_MATERIAL_PARAM_MINIMUM_TENSILE_STRESS = -1900088
        STRUCTURAL_MATERIAL_PARAM_MINIMUM_YIELD_STRESS = -1900089
        STRUCTURAL_MATERIAL_PARAM_POISSON_X = -1900090
        STRUCTURAL_MATERIAL_PARAM_POISSON_Y = -1900091
        STRUCTURAL_MATERIAL_PARAM_POISSON_Z = -1900092
        STRUCTURAL_MATERIAL_PARAM_REDUCTION_FACTOR = -1900093
        STRUCTURAL_MATERIAL_PARAM_SHEARMODULUS_X = -1900094
        STRUCTURAL_MATERIAL_PARAM_SHEARMODULUS_Y = -1900095
        STRUCTURAL_MATERIAL_PARAM_SHEARMODULUS_Z = -1900096
        STRUCTURAL_MATERIAL_PARAM_SHEAR_STRENGTH_REDUCTION = -1900097
        STRUCTURAL_MATERIAL_PARAM_STEEL_REDUCTION_FACTOR = -1900098
        STRUCTURAL_MATERIAL_PARAM_THERMEXPANCOEF_X = -1900099
        STRUCTURAL_MATERIAL_PARAM_THERMEXPANCOEF_Y = -1900100
        STRUCTURAL_MATERIAL_PARAM_THERMEXPANCOEF_Z = -1900101
        STRUCTURAL_MATERIAL_PARAM_UNITWEIGHT = -1900102
        STRUCTURAL_MATERIAL_PARAM_YOUNGMODULUS_X = -1900103
        STRUCTURAL_MATERIAL_PARAM_YOUNGMODULUS_Y = -1900104
        STRUCTURAL_MATERIAL_PARAM_YOUNGMODULUS_Z = -1900105
        STRUCTURAL_MATERIAL_TYPE_PARAM = -1900106
        STRUCTURAL_MEMBER_END_RELEASE_ROTATION_X = -1900107
        STRUCTURAL_MEMBER_END_RELEASE_ROTATION_Y = -1900108
        STRUCTURAL_MEMBER_END_RELEASE_ROTATION_Z = -1900109
        STRUCTURAL_MEMBER_END_RELEASE_TRANSLATION_X = -1900110
        STRUCTURAL_MEMBER_END_RELEASE_TRANSLATION_Y = -1900111
        STRUCTURAL_MEMBER_END_RELEASE_TRANSLATION_Z = -1900112
        STRUCTURAL_MEMBER_RELEASE_END = -1900113
        STRUCTURAL_MEMBER_RELEASE_START = -1900114
        STRUCTURAL_MEMBER_START_RELEASE_ROTATION_X = -1900115
        STRUCTURAL_MEMBER_START_RELEASE_ROTATION_Y = -1900116
        STRUCTURAL_MEMBER_START_RELEASE_ROTATION_Z = -1900117
        STRUCTURAL_MEMBER_START_RELEASE_TRANSLATION_X = -1900118
        STRUCTURAL_MEMBER_START_RELEASE_TRANSLATION_Y = -1900119
        STRUCTURAL_MEMBER_START_RELEASE_TRANSLATION_Z = -1900120
        STRUCTURAL_NUMBER_OF_STUDS = -1001529
        STRUCTURAL_PARAM_THERMAL_COEFF_REVITTEMP = -1900121
        STRUCTURAL_ROTATION_ANGLE = -1900122
        STRUCTURAL_WARPING_RELEASE = -1900123
        WALL_BASE_CONSTRAINT = -1001107
        WALL_BASE_OFFSET = -1001108
        WALL_HEIGHT_TYPE = -1001103
        WALL_TOP_OFFSET = -1001109
        WALL_USER_HEIGHT_PARAM = -1001105
        Y_JUSTIFICATION = -1152362
        Z_JUSTIFICATION = -1152364
    End Enum

    ''' <summary>Category ids equal these values.</summary>
    Public Enum BuiltInCategory
        OST_Walls = -2000011
        OST_Floors = -2000032
        OST_Grids = -2000220
        OST_SWallRectOpening = -2000997
        OST_StructuralFraming = -2001320
        OST_StructuralColumns = -2001330
        OST_LoadCases = -2005210
        OST_FormDeckProfiles = -2009001
        OST_Levels = -2009002
        OST_FloorOpening = -2009003
    End Enum

    Public Enum StorageType
        [Integer] = 1
        [Double] = 2
        [String] = 3
        ElementId = 4
    End Enum

    Public Enum ParameterType
        Invalid = 0
        Text = 1
        Angle = 2
        Material = 3
    End Enum

    Public Enum BuiltInParameterGroup
        INVALID = -1
        PG_GEOMETRY = 1
        PG_MATERIALS = 2
    End Enum

    Public Enum UnitType
        UT_Force = 1
    End Enum

    ''' <summary>Force units; the number is written to the exported model.</summary>
    Public Enum DisplayUnitType
        DUT_NEWTONS = 87
        DUT_DECANEWTONS = 88
        DUT_KILONEWTONS = 89
        DUT_MEGANEWTONS = 90
        DUT_KIPS = 91
        DUT_KILOGRAMS_FORCE = 92
        DUT_TONNES_FORCE = 93
        DUT_POUNDS_FORCE = 94
    End Enum

    ''' <summary>Why CompoundStructure.IsValid fails (the codes the add-in explains).</summary>
    Public Enum CompoundStructureError
        CoreTooThin = 1
        MembraneTooThick = 3
        NonmembraneTooThin = 4
        OuterLayerTooThin = 6
        ZeroThicknessLayer = 14
        InvalidMaterialId = 15
        InvalidProfileId = 18
    End Enum

    ''' <summary>How a deck layer sits in the slab. The add-in reads a bound deck as Bound or Embedded and a
    ''' standalone one as Standalone or Unembeded, so each pair shares a value; bound is a new layer's default.</summary>
    Public Enum StructDeckEmbeddingType
        Bound = 0
        Embedded = 0
        Standalone = 1
        Unembeded = 1
    End Enum

    Public Enum FamilySource
        Family = 0
        Project = 1
    End Enum

    Public Enum TransactionStatus
        Uninitialized = 0
        Started = 1
        RolledBack = 2
        Committed = 3
    End Enum

    ''' <summary>The storage type each built-in parameter has in Revit, as the add-in's accessors expect it.</summary>
    Public Module ParameterStorage
        Public Function StorageOf(bip As BuiltInParameter) As StorageType
            Select Case bip
                ' Release flags, justifications, material flags and classes.
                Case BuiltInParameter.COLUMN_BASE_FX, BuiltInParameter.COLUMN_BASE_FY, BuiltInParameter.COLUMN_BASE_FZ,
                     BuiltInParameter.COLUMN_BASE_MX, BuiltInParameter.COLUMN_BASE_MY, BuiltInParameter.COLUMN_BASE_MZ,
                     BuiltInParameter.COLUMN_BASE_RELEASE, BuiltInParameter.COLUMN_TOP_FX, BuiltInParameter.COLUMN_TOP_FY,
                     BuiltInParameter.COLUMN_TOP_FZ, BuiltInParameter.COLUMN_TOP_MX, BuiltInParameter.COLUMN_TOP_MY, BuiltInParameter.COLUMN_TOP_MZ,
                     BuiltInParameter.COLUMN_TOP_RELEASE, BuiltInParameter.END_FX, BuiltInParameter.END_FY, BuiltInParameter.END_FZ,
                     BuiltInParameter.END_MX, BuiltInParameter.END_MY, BuiltInParameter.END_MZ, BuiltInParameter.LOAD_USE_LOCAL_COORDINATE_SYSTEM,
                     BuiltInParameter.MEMBER_BOTTOM_RELEASES_PARAM, BuiltInParameter.MEMBER_COLUMN_BOTTOM_RELEASED_DIRECTION_X,
                     BuiltInParameter.MEMBER_COLUMN_BOTTOM_RELEASED_DIRECTION_Y, BuiltInParameter.MEMBER_COLUMN_BOTTOM_RELEASED_DIRECTION_Z,
                     BuiltInParameter.MEMBER_COLUMN_BOTTOM_RELEASED_ROTATION_X, BuiltInParameter.MEMBER_COLUMN_BOTTOM_RELEASED_ROTATION_Y,
                     BuiltInParameter.MEMBER_COLUMN_BOTTOM_RELEASED_ROTATION_Z, BuiltInParameter.MEMBER_COLUMN_TOP_RELEASED_DIRECTION_X,
                     BuiltInParameter.MEMBER_COLUMN_TOP_RELEASED_DIRECTION_Y, BuiltInParameter.MEMBER_COLUMN_TOP_RELEASED_DIRECTION_Z,
                     BuiltInParameter.MEMBER_COLUMN_TOP_RELEASED_ROTATION_X, BuiltInParameter.MEMBER_COLUMN_TOP_RELEASED_ROTATION_Y,
                     BuiltInParameter.MEMBER_COLUMN_TOP_RELEASED_ROTATION_Z, BuiltInParameter.MEMBER_TOP_RELEASES_PARAM,
                     BuiltInParameter.PHY_MATERIAL_PARAM_CLASS, BuiltInParameter.PROPERTY_SET_ASSET_CLASS, BuiltInParameter.PROPERTY_SET_LIGHTWEIGHT,
                     BuiltInParameter.PROPERTY_SET_MATERIAL_BEHAVIOR, BuiltInParameter.SLANTED_COLUMN_TYPE_PARAM, BuiltInParameter.START_FX,
                     BuiltInParameter.START_FY, BuiltInParameter.START_FZ, BuiltInParameter.START_MX, BuiltInParameter.START_MY,
                     BuiltInParameter.START_MZ, BuiltInParameter.STRUCTURAL_ANALYSIS_CARDINAL_POINT, BuiltInParameter.STRUCTURAL_BEAM_END0_JUSTIFY,
                     BuiltInParameter.STRUCTURAL_BEAM_END0_PERPENDICULAR_JUSTIFY, BuiltInParameter.STRUCTURAL_BEHAVIOR_LEFTSIDE_RELEASED,
                     BuiltInParameter.STRUCTURAL_BEHAVIOR_RIGHTSIDE_RELEASED, BuiltInParameter.STRUCTURAL_BEND_DIR_RELEASE,
                     BuiltInParameter.STRUCTURAL_COLUMN_JUSTIFICATION_NZ, BuiltInParameter.STRUCTURAL_COLUMN_JUSTIFY_NY,
                     BuiltInParameter.STRUCTURAL_CONNECTION_USE_TYPE_DEFINITION, BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_BEHAVIOR,
                     BuiltInParameter.STRUCTURAL_MATERIAL_PARAM_LIGHTWEIGHT, BuiltInParameter.STRUCTURAL_MATERIAL_TYPE_PARAM,
                     BuiltInParameter.STRUCTURAL_MEMBER_END_RELEASE_ROTATION_X, BuiltInParameter.STRUCTURAL_MEMBER_END_RELEASE_ROTATION_Y,
                     BuiltInParameter.STRUCTURAL_MEMBER_END_RELEASE_ROTATION_Z, BuiltInParameter.STRUCTURAL_MEMBER_END_RELEASE_TRANSLATION_X,
                     BuiltInParameter.STRUCTURAL_MEMBER_END_RELEASE_TRANSLATION_Y, BuiltInParameter.STRUCTURAL_MEMBER_END_RELEASE_TRANSLATION_Z,
                     BuiltInParameter.STRUCTURAL_MEMBER_RELEASE_END, BuiltInParameter.STRUCTURAL_MEMBER_RELEASE_START,
                     BuiltInParameter.STRUCTURAL_MEMBER_START_RELEASE_ROTATION_X, BuiltInParameter.STRUCTURAL_MEMBER_START_RELEASE_ROTATION_Y,
                     BuiltInParameter.STRUCTURAL_MEMBER_START_RELEASE_ROTATION_Z, BuiltInParameter.STRUCTURAL_MEMBER_START_RELEASE_TRANSLATION_X,
                     BuiltInParameter.STRUCTURAL_MEMBER_START_RELEASE_TRANSLATION_Y, BuiltInParameter.STRUCTURAL_MEMBER_START_RELEASE_TRANSLATION_Z,
                     BuiltInParameter.STRUCTURAL_WARPING_RELEASE, BuiltInParameter.Y_JUSTIFICATION, BuiltInParameter.Z_JUSTIFICATION
                    Return StorageType.Integer
                ' Levels and materials.
                Case BuiltInParameter.FAMILY_BASE_LEVEL_PARAM, BuiltInParameter.FAMILY_TOP_LEVEL_PARAM,
                     BuiltInParameter.INSTANCE_REFERENCE_LEVEL_PARAM, BuiltInParameter.SCHEDULE_LEVEL_PARAM,
                     BuiltInParameter.STRUCTURAL_MATERIAL_PARAM, BuiltInParameter.WALL_BASE_CONSTRAINT, BuiltInParameter.WALL_HEIGHT_TYPE
                    Return StorageType.ElementId
                ' GUID holders and texts (ALL_MODEL_INSTANCE_COMMENTS is Revit's comment text).
                Case BuiltInParameter.ALL_MODEL_INSTANCE_COMMENTS, BuiltInParameter.ES_GUID_PARAM, BuiltInParameter.IFC_EXPORT_ELEMENT_AS,
                     BuiltInParameter.LOAD_COMMENTS, BuiltInParameter.OMNICLASS_CODE, BuiltInParameter.STRUCTURAL_CAMBER,
                     BuiltInParameter.STRUCTURAL_NUMBER_OF_STUDS
                    Return StorageType.String
                Case Else
                    ' Lengths, offsets, angles, loads and material values.
                    Return StorageType.Double
            End Select
        End Function
    End Module

End Namespace
