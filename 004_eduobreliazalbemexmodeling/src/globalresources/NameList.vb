' Holds the labels, option lists, model and tag names, file extensions, dialog filters and
' per-user paths that the rest of the program reads from one place, as shared members of NameList.
' Nearly all are mutable shared strings, or arrays and concatenations built from them, evaluated
' once, top to bottom, when the type is first touched. Later reassigning a field does not reach
' the arrays or joined strings already built from it. The shared constructor runs after every
' field initializer and fills the language list from the cultures the runtime reports. The
' flow-type label and tag arrays are read as a parallel pair, so their order must match.
Imports System.Globalization

Namespace globalresources
''' <summary>
''' Every member is Shared or Const, so the class carries no per-instance state. Callers use it as
''' NameList.X, and touching any member runs the type initializer and the shared constructor first.
''' </summary>
Public Class NameList

    ''' <summary>
    ''' Culture names use the .NET language-region form, such as zh-CN, and for the last one the
    ''' language-script-region form. They are plain strings and nothing here checks them against
    ''' LANGUAGE_OPTIONS.
    ''' </summary>
    Public Shared CULTURE_NAME_EN_US As String = "en-US"
    Public Shared CULTURE_NAME_ITALIAN As String = "it-IT"
    Public Shared CULTURE_NAME_CHINESE As String = "zh-CN"
    Public Shared CULTURE_NAME_FRENCH As String = "fr-FR"
    Public Shared CULTURE_NAME_SERBIAN As String = "sr-Cyrl-BA"

    Public Shared LANGUAGE_OPTION As String = "Language Option"
    ''' <summary>
    ''' Rebuilds LANGUAGE_OPTIONS as the Name of every specific culture, in the order GetCultures
    ''' returns them. It is Public, so callers can run it again, and each run swaps in a new array.
    ''' </summary>
    Public Shared Sub setCultureOptions()
        ' SpecificCultures leaves out neutral cultures such as a bare language code, and also the
        ' invariant culture. Which cultures come back, and their order, depend on the operating
        ' system and runtime.
        Dim ci() As CultureInfo = CultureInfo.GetCultures(CultureTypes.SpecificCultures)
        ' A VB array bound is the last index, so Length - 1 gives exactly one slot per culture. If
        ' no cultures are returned the bound is -1, the array is empty, and the loop below runs
        ' zero times.
        Dim strList(ci.Length - 1) As String
        For i = 0 To ci.Length - 1
            strList(i) = ci(i).Name
        Next
        ' A fresh array reference is assigned rather than the old one being filled. Any caller
        ' that kept the previous array keeps its previous contents.
        LANGUAGE_OPTIONS = strList
    End Sub

    ''' <summary>
    ''' VB emits all shared field initializers ahead of this body in the type initializer. By the
    ''' time this runs, every field above and below is set. LANGUAGE_OPTIONS has no initializer that
    ''' could later overwrite what setCultureOptions stores.
    ''' </summary>
    Shared Sub New()
        setCultureOptions()
    End Sub

    ''' <summary>
    ''' It is declared after the constructor in the source, but that position has no effect. This
    ''' field has no initializer and gets its value only from setCultureOptions.
    ''' </summary>
    Public Shared LANGUAGE_OPTIONS() As String
    Public Shared SETTINGS As String = "Settings"
    Public Shared LANGUAGE As String = "Language"

    ''' <summary>
    ''' These width, colour and interval entries hold label text only. No numeric setting is kept in
    ''' this class.
    ''' </summary>
    Public Shared PARAMETER_LABEL_WIDTH As String = "Label Width"
    Public Shared PARAMETER_VALUE_WIDTH As String = "Value Width"
    Public Shared PARAMETER_UNIT_WIDTH As String = "Unit Width"
    Public Shared OPTIONS_WIDTH As String = "Options Width"

    Public Shared TRACE_BG_CLR As String = "Trace BG Color"
    Public Shared TRACE_FG_CLR As String = "Trace FG Color"

    Public Shared INPUT_PARAM_BG_CLR As String = "Input BG Color"
    Public Shared INPUT_PARAM_FG_CLR As String = "Input FG Color"
    Public Shared INPUT_PARAM_NOVALUE_CLR As String = "No Input BG Color"
    Public Shared OUTPUT_PARAM_BG_CLR As String = "Output BG Color"
    Public Shared OUTPUT_PARAM_FG_CLR As String = "Output FG Color"

    Public Shared DATA_RETRIVE_INTERVAL As String = "Data Retrive Interval"

    Public Shared CURVE_UPDATE_INTERVAL As String = "Curve Refresh Interval"
    Public Shared DATA_OUTPUT_INTERVAL As String = "Data Output Interval"

    Public Shared NUMBER_OF_TICKS_ON_X As String = "Ticks On X"
    Public Shared NUMBER_OF_TICKS_ON_Y As String = "Ticks On Y"

    Public Shared AXIS_X_TO_BOTTOM As String = "Axis-X to Bottom"
    Public Shared AXIS_Y_TO_LEFT As String = "Axis-Y to Left"

    Public Shared GRAPH_LINE_THICKNESS As String = "Line Thickness"

    Public Shared ZOOM_SCALE As String = "Zoom Scale"
    Public Shared SHIFT_FACTOR As String = "Shift Factor"

    Public Shared POINT_RADIUS As String = "Point Radius"

    Public Shared GUI_UPDATE As String = "GUI Update"

    ''' <summary>
    ''' The three values below are copied into GUI_UPDATE_OPTIONS_LINE when the type initializes, so
    ''' renaming one at run time does not change that array.
    ''' </summary>
    Public Shared EVERY_POINT As String = "Every Point"
    Public Shared EVERY_SECTION As String = "Every Section"
    Public Shared END_POINT_ONLY As String = "End Point Only"

    ''' <summary>
    ''' Built in declaration order, so the three strings above must stay above this line. If they
    ''' were moved below, the array would hold Nothing in their slots. Index 0 is "Every Point", 1
    ''' is "Every Section" and 2 is "End Point Only".
    ''' </summary>
    Public Shared GUI_UPDATE_OPTIONS_LINE As String() = {EVERY_POINT, EVERY_SECTION, END_POINT_ONLY}

    Public Shared UPDATE As String = "Update"
    Public Shared DONT_UPDATE As String = "Don't Update"
    ''' <summary>
    ''' Two entries: index 0 is UPDATE and index 1 is DONT_UPDATE, both copied from the fields just
    ''' above at initialization.
    ''' </summary>
    Public Shared GUI_UPDATE_OPTIONS_PARAMETRIC As String() = {UPDATE, DONT_UPDATE}

    Public Shared SAVE_POINT As String = "Save Point Models"

    ''' <summary>
    ''' GetFolderPath(ApplicationData) gives the current user's roaming application-data folder. The
    ''' trailing backslash lets the path fields below append names directly. No folder is created
    ''' here; this only builds the string.
    ''' </summary>
    Public Shared APP_FOLDER_PATH As String = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Multicorp" & "\"
    ''' <summary>
    ''' Uses LocalApplicationData, the non-roaming per-user folder, unlike the roaming folder used
    ''' for APP_FOLDER_PATH. The path is fixed text and nothing here checks that the file exists.
    ''' </summary>
    Public Shared FLOTOOLS_EXECUTABLE As String = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\brilevio\flotools_multicorp\bin\flotools_multicorp.exe"
    ''' <summary>
    ''' Relies on APP_FOLDER_PATH being initialized first. For example, a base of C:\X\ gives
    ''' C:\X\temp\ here and C:\X\settings\ on the next line.
    ''' </summary>
    Public Shared APP_TEMP_FOLDER_PATH As String = APP_FOLDER_PATH & "temp" & "\"
    Public Shared APP_SETTINGS_FOLDER_PATH As String = APP_FOLDER_PATH & "settings" & "\"
    ''' <summary>
    ''' Unlike the neighbouring folder paths, this is a file path with no trailing separator.
    ''' </summary>
    Public Shared APP_RECENTLY_OPENED_PATH As String = APP_FOLDER_PATH & "recent.xml"
    Public Shared APP_FLOTOOLS_WORKSPACE As String = APP_FOLDER_PATH & "flotools" & "\"
    Public Shared NOT_AVAILIBLE As String = "N/A"
    ''' <summary>
    ''' TO_SELECT is index 0 of FLOW_TYPE_OPTIONS, CORROSION_TYPE_OPTIONS, SIMU_TYPE_OPTIONS and
    ''' SIMULATION_ENGINE_OPTIONS. In those lists the real choices start at index 1.
    ''' </summary>
    Public Shared TO_SELECT As String = "[Select]"
    Public Shared DATA As String = "Show Data"
    ''' <summary>
    ''' CAL_COMPOSITION_PANEL, CHEM_CALCUALTION_PANEL, CAL_FLOW_PANEL, CAL_FLOW_BTN_TXT and
    ''' CALCULATE all hold "Calculate". Looking up by text cannot tell them apart; compare by field
    ''' instead.
    ''' </summary>
    Public Shared CAL_COMPOSITION_PANEL As String = "Calculate"

    Public Shared CAL_THERMOCORP_PANEL As String = "Calculate Thermocorp"
    Public Shared CHEM_CALCUALTION_PANEL As String = "Calculate"
    Public Shared EQUILIBRIA_BTN_TXT As String = "Equilibria"
    Public Shared CAL_FLOW_PANEL As String = "Calculate"
    Public Shared CAL_FLOW_BTN_TXT As String = "Calculate"
    Public Shared SHOW_FLOW_MAP_BTN_TXT As String = "Flow Map"

    '----------Control----------'
    Public Shared ORB_MENU_EXIT As String = "Exit"

    Public Shared BTN_RESET As String = "Reset"
    Public Shared BTN_SAVE As String = "Save"
    Public Shared BTN_SAVE_AS As String = "Save As"
    Public Shared BTN_ABOUT As String = "About"
    '----------Control----------'

    '----------Input Panel-----------'
    Public Shared PANEL_INPUT As String = "Case Input"
    Public Shared BTN_NEW As String = "New"
    Public Shared BTN_OPEN As String = "Open"
    Public Shared BTN_USE_DEFAULT_VALUES As String = "Use Default Values"
    '----------Input Panel-----------'

    '----------pH Panel-----------'
    Public Shared PANLE_PH As String = "pH Option"
    ''' <summary>
    ''' These four button labels have the same text as OPT_PH_KNOWN, OPT_BICARB_KNOWN,
    ''' OPT_PH_PURE_WATER and OPT_ALKALINITY_KNOWN below. "Condensed Water" is also the text of
    ''' BTN_CONDENSED_WATER.
    ''' </summary>
    Public Shared BTN_PH_TYPE_KNOWN_PH As String = "Known pH"
    Public Shared BTN_PH_TYPE_KNOWN_HCO3 As String = "Known Bicarbonate"
    Public Shared BTN_PH_TYPE_PURE_PH As String = "Condensed Water"
    Public Shared BTN_PH_TYPE_KNOWN_SPECS As String = "Known Alkalinity"
    '----------pH Panel-----------'

    '----------Chemistry Panel-----------'
    Public Shared PANEL_CHEM As String = "Chemistry"
    Public Shared BTN_BRINE As String = "Brine"
    Public Shared BTN_CONDENSED_WATER As String = "Condensed Water"

    '----------Chemistry Panel-----------'

    '----------Effects Panel-----------'
    Public Shared PANEL_EFFECTS As String = "Effects"
    Public Shared BTN_GLYCOL As String = "Glycol"
    Public Shared BTN_DROPLET As String = "Droplet"
    Public Shared BTN_INHIBITOR As String = "Inhibitor"
    '----------Effects Panel-----------'

    '----------Thermocorp Panel-----------'
    Public Shared BTN_THERMOCORP As String = "Launch ThermoCorp"
    '----------Thermocorp Panel-----------'

    '----------Line Topography-----------'
    Public Shared TOPOGRAPHY As String = "Topography"
    ''' <summary>
    ''' Joined once at initialization, giving "Show Topography". Reassigning TOPOGRAPHY later leaves
    ''' this string, and PANEL_LINE_IMPORT ("Import Line Topography"), unchanged.
    ''' </summary>
    Public Shared BTN_LINE_TOPOGRAPHY As String = "Show " & TOPOGRAPHY
    Public Shared BTN_LINE_IMPORT As String = "Import"
    Public Shared BTN_LINE_TEMPLATE As String = "Template"
    Public Shared PANEL_LINE_IMPORT As String = "Import Line " & TOPOGRAPHY
    '----------Line Topography-----------'

    '----------Model Name Information-----------'
    Public Shared MODEL_TYPE_CORROSION_CASE As String = "CorrosionCase"
    Public Shared MODEL_NAME_CORROSION_CASE As String = "CorrosionCase"

    Public Shared MODEL_TYPE_CHEMISTRY_MODEL As String = "ChemistryModel"
    Public Shared MODEL_NAME_COMPOSITION As String = "Composition"
    Public Shared MODEL_NAME_SUPERCORPCHEMISTRY As String = "SupercorpChemistry"

    Public Shared MODEL_TYPE_FLOW_MODEL As String = "FlowModel"
    Public Shared MODEL_NAME_FLOW_MODEL As String = "FlowModel"
    ''' <summary>
    ''' Each _DISP field is the label a user sees. The matching field without _DISP is the
    ''' identifier-style name. For example, "Water Flow" pairs with "SinglePhaseFlow" and "Oil Water
    ''' Flow" pairs with "LiquidLiquidFlow".
    ''' </summary>
    Public Shared MODEL_NAME_SINGLE_PHASE_FLOW_DISP As String = "Water Flow"
    Public Shared MODEL_NAME_GAS_LIQUID_MODEL_DISP As String = "Gas Water Flow"
    Public Shared MODEL_NAME_LIQUID_LIQUID_MODEL_DISP As String = "Oil Water Flow"
    Public Shared MODEL_NAME_THREE_PHASE_FLOW_DISP As String = "Gas Oil Water Flow"
    ''' <summary>
    ''' This label and the wet-CO2 label are not among the entries of FLOW_TYPE_OPTIONS, so they
    ''' never show up through that list.
    ''' </summary>
    Public Shared MODEL_NAME_OIL_WATER_WW_FLOW_DISP As String = "Oil Water WW Flow (Under Construction)"
    Public Shared MODEL_NAME_WET_CO2_FLOW_DISP As String = "Wet CO2 Flow"
    Public Shared MODEL_NAME_WET_CO2_FLOW As String = "WetCO2Flow"
    Public Shared MODEL_NAME_SINGLE_PHASE_FLOW As String = "SinglePhaseFlow"
    Public Shared MODEL_NAME_GAS_LIQUID_MODEL As String = "GasLiquidFlow"
    Public Shared MODEL_NAME_LIQUID_LIQUID_MODEL As String = "LiquidLiquidFlow"
    Public Shared MODEL_NAME_THREE_PHASE_FLOW As String = "ThreePhaseFlow"
    Public Shared MODEL_NAME_OIL_WATER_WW_FLOW As String = "OilWaterWWFlow"

    Public Shared MODEL_TYPE_CONDENSATION As String = "CondensationModel"
    Public Shared MODEL_NAME_CONDENSATION As String = "CondensationModel"
    Public Shared MODEL_NAME_CO2CONDENSATION As String = "CO2CondensationModel"

    ''' <summary>
    ''' Here the type ("Line") and the name ("PipeLine") differ. "Line" is also the text of
    ''' TABNAME_PIPELINE.
    ''' </summary>
    Public Shared MODEL_TYPE_PIPELINE As String = "Line"
    Public Shared MODEL_NAME_PIPELINE As String = "PipeLine"

    Public Shared MODEL_TYPE_PIPESECTION As String = "PipeSection"
    Public Shared MODEL_NAME_PIPESECTION As String = "PipeSection"

    Public Shared MODEL_TYPE_CORROSION_MODEL As String = "CorrosionModel"
    Public Shared MODEL_NAME_CORROSION_MODEL As String = "CorrosionModel"
    Public Shared MODEL_NAME_POINT_MODEL As String = "PointModel"
    Public Shared MODEL_NAME_MULTICORP As String = "MulticorpModel"
    Public Shared MODEL_NAME_LOCALIZED_CORROSION As String = "LocalizedCorrosionModel"
    Public Shared MODEL_NAME_TOPCORP As String = "TopcorpModel"
    Public Shared MODEL_NAME_MULTIPLEX_MODEL As String = "MultiplexModel"
    Public Shared MODEL_NAME_LINE_MODEL As String = "LineModel"
    Public Shared MODEL_NAME_BATCH_MODEL As String = "BatchModel"
    ''' <summary>
    ''' The display label for BatchModel is "Parametric Model", while BATCH_RUN reads "Parametric
    ''' Run". The two strings are different and will not match each other.
    ''' </summary>
    Public Shared DISPLAY_NAME_BATCH_MODEL As String = "Parametric Model"
    ''' <summary>
    ''' Unlike the other model type and name strings, this pair and the two result names below
    ''' contain spaces.
    ''' </summary>
    Public Shared MODEL_TYPE_CORROSION_RESULT As String = "Corrosion Result"
    Public Shared MODEL_NAME_CORROSION_RESULT As String = "Corrosion Result"
    Public Shared MODEL_NAME_SINGLE_POINT_MODEL_RESULT As String = "Single Point Model Result"
    Public Shared MODEL_NAME_MULTIPLEX_MODEL_RESULT As String = "Multiplex Model Result"

    Public Shared MODEL_TYPE_THERMOCORP_MODEL As String = "ThermocorpModel"
    Public Shared MODEL_NAME_THERMOCORP_MODEL As String = "ThermocorpModel"
    '----------Model Name Information-----------'


    Public Shared MODEL_NAME_POURBAIX_MODEL As String = "PourbaixModel"
    Public Shared MODEL_NAME_SLICE_MODEL As String = "SliceModel"

    '----------Flow Type Options-----------'
    Public Shared FLOW_TYPE As String = "Flow Type"
    ''' <summary>
    ''' This list is read in step with FLOW_TYPE_OPTIONS_TAGS: the label at index i corresponds to
    ''' the tag at index i. Reordering or inserting in one array without the other pairs labels with
    ''' the wrong model name.
    ''' </summary>
    Public Shared FLOW_TYPE_OPTIONS As String() = {TO_SELECT, MODEL_NAME_SINGLE_PHASE_FLOW_DISP, MODEL_NAME_LIQUID_LIQUID_MODEL_DISP, MODEL_NAME_GAS_LIQUID_MODEL_DISP, MODEL_NAME_THREE_PHASE_FLOW_DISP}
    ''' <summary>
    ''' Index 0 pairs the placeholder with an empty tag. As a worked example, a selection at index 3
    ''' shows "Gas Water Flow" and maps to "GasLiquidFlow". Index 4 shows "Gas Oil Water Flow" and
    ''' maps to "ThreePhaseFlow".
    ''' </summary>
    Public Shared FLOW_TYPE_OPTIONS_TAGS As String() = {"", MODEL_NAME_SINGLE_PHASE_FLOW, MODEL_NAME_LIQUID_LIQUID_MODEL, MODEL_NAME_GAS_LIQUID_MODEL, MODEL_NAME_THREE_PHASE_FLOW}

    '----------Flow Type Options-----------'

    '----------Tab Name-----------
    Public Shared TABNAME_FILE As String = "File"

    Public Shared TABNAME_START As String = "Home"
    ''' <summary>
    ''' Copies TABNAME_FILE as it stands at initialization, so both are "File". Later reassigning
    ''' either field does not update the other.
    ''' </summary>
    Public Shared TABNAME_MAIN As String = TABNAME_FILE
    Public Shared TABNAME_CORROSIONCASE As String = "General Input"
    ''' <summary>
    ''' Takes its text from MODEL_NAME_COMPOSITION, so this tab title and that model name are both
    ''' "Composition".
    ''' </summary>
    Public Shared TABNAME_COMPOSITION As String = MODEL_NAME_COMPOSITION
    Public Shared TABNAME_FLOW_MODEL As String = "Flow"
    Public Shared TABNAME_CONDENSATION As String = "Condensation"
    Public Shared TABNAME_PIPELINE As String = "Line"
    Public Shared TABNAME_SIMULATION As String = "Simulation"
    Public Shared TABNAME_LOCALIZED_CORROSION_SIMULATION As String = "Localized Corrosion Simulation"
    Public Shared TABNAME_POURBAIX As String = "Pourbaix"
    Public Shared TABNAME_SLICE As String = "Slice"
    '-----------'Global Parameters'----------'
    Public Shared TEMPERATURE As String = "Temperature"
    Public Shared TOTAL_PRESSURE As String = "Total Pressure"
    '----------'Global Parameters'----------'
    '-----------'Corrosion Case'----------'
    Public Shared CORROSION_TYPE As String = "Corrosion Type"
    Public Shared SELECT_CORROSION_TYPE As String = "[Select Corrosion Type]"
    Public Shared BLC_CORROSION As String = "BLC"
    Public Shared TLC_CORROSION As String = "TLC"
    Public Shared CO2_CORROSION As String = "CO2"
    Public Shared CASE_LANGUAGE As String = "Language"
    ''' <summary>
    ''' Three entries: the placeholder, then BLC_CORROSION and TLC_CORROSION. CO2_CORROSION is not
    ''' one of them.
    ''' </summary>
    Public Shared CORROSION_TYPE_OPTIONS As String() = {TO_SELECT, BLC_CORROSION, TLC_CORROSION}

    Public Shared STEEL_TYPE As String = "Steel Type"
    ''' <summary>
    ''' The first two entries end in trailing spaces. Any equality test against these options must
    ''' include the spaces exactly as written.
    ''' </summary>
    Public Shared STEEL_TYPE_OPTIONS As String() = {"T-M low carbon steel  ", _
                                                    "T-M low carbon steel with 3% Ni ", _
                                                    "F-P carbon steel", _
                                                    "F-P carbon steel with 1% Cz"}

    Public Shared SINGLE_RUN As String = "Point Model"
    Public Shared BATCH_RUN As String = "Parametric Run"
    Public Shared LINE_RUN As String = "Line Run"
    Public Shared RANDOM_RUN As String = "Random Run"
    Public Shared CBR_RUN As String = "CBR Run"

    ''' <summary>
    ''' Four entries: the placeholder, SINGLE_RUN, BATCH_RUN and LINE_RUN. RANDOM_RUN and CBR_RUN
    ''' above are not part of this list.
    ''' </summary>
    Public Shared SIMU_TYPE_OPTIONS As String() = {TO_SELECT, SINGLE_RUN, BATCH_RUN, LINE_RUN}

    Public Shared PIPE_DIAMETER As String = "Pipe Diameter"
    Public Shared PIPE_INCLINATION As String = "Pipe Inclination"

    Public Shared SUPERFICIAL_VELOCITY As String = "Superficial Velocity"
    Public Shared SUPERFICIAL_GAS_VELOCITY As String = "Superficial Gas Velocity"
    Public Shared SUPERFICIAL_WATER_VELOCITY As String = "Superficial Water Velocity"
    Public Shared SUPERFICIAL_OIL_VELOCITY As String = "Superficial Oil Velocity"
    Public Shared OIL_FLOW_RATE As String = "Oil Flow Rate"

    Public Shared VELOCITY_INPUT_TYPE As String = "Velocity Input Type"
    ''' <summary>
    ''' Two-entry option lists such as this one and the next two are read by position, with index 0
    ''' as the first option shown.
    ''' </summary>
    Public Shared VELOCITY_INPUT_TYPE_OPTIONS As String() = {"Oil-Water Input", "Mixture Input"}
    Public Shared INPUT_TYPE As String = "Input Type"
    Public Shared INPUT_TYPE_OPTIONS As String() = {"Velocity", "Flow Rate"}
    Public Shared GAS_PROPERTIES_INPUT As String = "Gas Properties Input"
    Public Shared GAS_PROPERTIES_INPUT_OPTIONS As String() = {"Input", "Calculate"}
    Public Shared MIXTURE_VELOCITY As String = "Mixture Velocity"
    Public Shared MIXTURE_FLOW_RATE As String = "Mixture Flow Rate"
    Public Shared WATER_CUT As String = "Water Cut"
    Public Shared FLOW_PROPERTIES As String = "Flow Properties"
    ''' <summary>
    ''' These are Const rather than Shared. They cannot be reassigned, their text is copied into
    ''' referencing code at compile time, and they can be used where a constant expression is
    ''' required.
    ''' </summary>
    Public Const WATER_PROPERTIES As String = "Water Properties"
    Public Const OIL_PROPERTIES As String = "Oil Properties"
    Public Const GAS_PROPERTIES As String = "Gas Properties"
    Public Const MIXTURE_PROPERTIES As String = "Mixture Properties"
    Public Const INVERSION_INPUT As String = "Inversion Point Input"

    ' flow output variables
    Public Shared OIL_WATER_OUTPUT As String = "Oil Water Output"
    Public Shared THREE_PHASE_OUTPUT As String = "Three Phase Output"
    Public Shared GAS_LIQUID_OUTPUT As String = "Gas Water Output"
    Public Shared FLOW_OUTPUT As String = "Flow Output"

    '----------Flow Model data-----------
    Public Shared PIPE_DATA As String = "Pipe data"
    ''' <summary>
    ''' These four values are identifier-style, with no spaces. This sets them apart from the
    ''' surrounding display labels.
    ''' </summary>
    Public Shared PARAMETER_GROUP As String = "ParamGroup"
    Public Shared PARAMETER_TABLE As String = "ParamTable"
    Public Shared PARAMETER_ROW As String = "ParamRow"
    Public Shared PARAMETER_GROUP_REF As String = "ParamGroupRef"

    Public Shared LIQUID_TYPE As String = "Liquid Type"
    Public Shared LIQUID_TYPE_OPTIONS As String() = {"Generic", "Type2"}
    Public Shared WATER_DENSITY As String = "Water Density"
    Public Shared WETTING_FACTOR As String = "Wetting Factor"
    Public Shared WATER_FLOW_RATE As String = "Water Flow Rate"
    Public Shared WATER_VISCOSITY As String = "Water Viscosity"

    Public Shared OIL_TYPE As String = "Oil Type"
    Public Shared OIL_TYPE_OPTIONS As String() = {"Crude Oil", "Condensate", "Refined Oil"}
    Public Shared OIL_DENSITY As String = "Oil Density"
    Public Shared OIL_VISCOSITY As String = "Oil Viscosity"
    Public Shared INTERFICIAL_TENSION As String = "Interfacial Tension"
    Public Shared OIL_HEAT_CAPACITY As String = "Oil Heat Capacity"

    Public Shared CONTACT_ANGLE As String = "Contact Angle"

    Public Shared MIXTURE_DENSITY As String = "Mixture Density"
    Public Shared MIXTURE_VISCOSITY As String = "Mixture Viscosity"

    Public Shared GAS_DENSITY As String = "Gas Density"
    Public Shared GAS_FLOW_RATE As String = "Gas Flow Rate"
    Public Shared GAS_VISCOSITY As String = "Gas Viscosity"

    Public Shared GAS_LIQUID_SURFACE_TENSION As String = "Gas Liquid Surface Tension"
    Public Shared GAS_OIL_SURFACE_TENSION As String = "Gas Oil Surface Tension"
    Public Shared OIL_WATER_INTERFACIAL_TENSION As String = "Oil Water Interfacial Tension"
    Public Shared OIL_WATER_INVERSION_POINT As String = "Oil Water Inversion Point"
    Public Shared EMULSION_VISCOSITY_CALCULATION As String = "Emulsion Viscosity Calculation"

    Public Shared PRESSURE_DROPRISE_UPSTREAM As String = "Pressure Drop/Rise Upstream the Line"
    ''' <summary>
    ''' Index 0 is "Dissmiss" and index 1 is "Input". The spelling must be matched exactly by any
    ''' text comparison.
    ''' </summary>
    Public Shared PRESSURE_DROPRISE_OPTIONS As String() = {"Dissmiss", "Input"}
    Public Shared PRESSURE_DROPRISE_VALUE As String = "Pressure Drop/Rise"

    Public Shared PRESSURE_GRADIENT As String = "Pressure Gradient"
    Public Shared SINGLE_WALL_SHEAR As String = "Wall Shear Stress"
    Public Shared WATER_FILM_THICKNESS As String = "Water Film Thickness"
    Public Shared WATER_FILM_VELOCITY As String = "In-Situ Water Film Velocity"
    Public Shared WATER_SLUG_VELOCITY As String = "In-Situ Water Slug Front Velocity"

    Public Shared WSS_IN_WATER_LAYER As String = "Wall-shear Stress in Water layer"
    Public Shared WATER_LAYER_THICKNESS As String = "Water Layer Thickness"
    Public Shared LIQUID_HOLDUP As String = "Liquid Holdup"
    Public Shared WATER_HOLDUP As String = "Water Holdup"
    Public Shared CRITICAL_MIXTURE_VELOCITY As String = "Critical Mixture Velocity"
    Public Shared CRITICAL_MIXTURE_FLOW_RATE As String = "Critical Mixture Flow Rate"
    Public Shared FLOW_PATTERN As String = "Flow Pattern"
    Public Shared WETTING_PHASE As String = "Wetting Phase"
    Public Shared ENTRAINMENT_FACTOR As String = "Entrainment Factor"
    Public Shared PRESSURE_DROP As String = "Pressure Drop"
    Public Shared WATER_LAYER_VELOCITY As String = "In-Situ Water Layer Velocity"
    Public Shared MIXTURE_LAYER_VELOCITY As String = "In-Situ Mixture Layer Velocity"
    Public Shared OIL_LAYER_VELOCITY As String = "In-Situ Oil Layer Velocity"
    Public Shared GAS_LAYER_VELOCITY As String = "In-Situ Gas Velocity"
    Public Shared MIXTURE_LAYER_THICKNESS As String = "Mixture Layer Thickness"
    Public Shared SLUG_FREQUENCY As String = "Slug Frequency"
    Public Shared ENTRAINMENT_FRACTION As String = "Entrainment Fraction"
    Public Shared HYDRAULIC_LIQUID_DIAMETER As String = "Hydraulic Liquid Diameter"
    Public Shared RELATIVE_SLUG_LENGTH As String = "Relative Slug Length"
    Public Shared DROPLET_FACTOR As String = "Droplet Factor"

    ''' <summary>
    ''' "Stratified" appears inside FLOW_PATTERN_STRATIFIED, FLOW_PATTERN_STRATIFIED_SMOOTH and
    ''' FLOW_PATTERN_STRATIFIED_WAVY. "Water" appears inside several other labels too, such as the
    ''' water-in-oil patterns and PHASE_WETTING_WATERWETTING.
    ''' </summary>
    Public Shared KEYWORD_STRATIFIED As String = "Stratified"
    Public Shared KEYWORD_WATER As String = "Water"

    Public Shared FLOW_PATTERN_SINGLE_PHASE As String = "Single Phase Flow"

    Public Shared FLOW_PATTERN_STRATIFIED As String = "Stratified Flow"
    Public Shared FLOW_PATTERN_DISPERSED As String = "Dispersed Flow"
    Public Shared FLOW_PATTERN_SLUG As String = "Slug/Intermittent Flow"
    Public Shared FLOW_PATTERN_ANNULAR As String = "Annular Flow"

    Public Shared FLOW_PATTERN_WATER_IN_OIL_DISPERSED As String = "Water-in-Oil Dispersed Flow"
    Public Shared FLOW_PATTERN_WATER_IN_OIL_SEMI_DISPERSED As String = "Water-in-Oil Semi-Dispersed Flow"
    Public Shared FLOW_PATTERN_WATER_IN_OIL_CHURN As String = "Water-in-Oil Churn Flow"

    Public Shared FLOW_PATTERN_OIL_IN_WATER_DISPERSED As String = "Oil-in-Water Dispersed Flow"
    Public Shared FLOW_PATTERN_OIL_IN_WATER_CHURN As String = "Oil-in-Water Churn Flow"

    Public Shared FLOW_PATTERN_DISPERSED_BUBBLE As String = "Dispersed Bubble Flow"
    Public Shared FLOW_PATTERN_STRATIFIED_SMOOTH As String = "Stratified-Smooth Flow"
    Public Shared FLOW_PATTERN_STRATIFIED_WAVY As String = "Stratified-Wavy Flow"
    Public Shared FLOW_PATTERN_ANNULAR_MIST As String = "Annular-Mist Flow"
    Public Shared FLOW_PATTERN_BUBBLY As String = "Bubbly Flow"
    Public Shared FLOW_PATTERN_INTERMITTENT As String = "Intermittent/Slug Flow"

    Public Shared WATER_ACCUMULATION As String = "Water Accumulation at Low Points"

    Public Shared PHASE_WETTING_WATERWETTING As String = "Water Wetting"
    Public Shared PHASE_WETTING_OILWETTING As String = "Oil Wetting"

    Public Shared MATERIAL_TYPE As String = "Surface Roughness"

    Public Shared MATERIAL_TYPE_SMOOTH As String = "Smooth"
    Public Shared MATERIAL_TYPE_PVC_ARYLIC As String = "PVC/Acrylic (e=1.5µm)"
    Public Shared MATERIAL_TYPE_STEEL_NEW As String = "Steel New (e=45µm)"
    Public Shared MATERIAL_TYPE_STEEL_LIGHT_RUST As String = "Steel Light Rust (e=300µm)"
    Public Shared MATERIAL_TYPE_STEEL_RUSTY As String = "Steel Rusty (e=2mm)"
    ''' <summary>
    ''' The roughness value for each entry exists only inside its label text, for example "Steel New
    ''' (e=45µm)". No numeric field is kept beside it.
    ''' </summary>
    Public Shared MATERIAL_TYPE_OPTIONS As String() = {MATERIAL_TYPE_SMOOTH, _
                                                       MATERIAL_TYPE_PVC_ARYLIC, _
                                                       MATERIAL_TYPE_STEEL_NEW, _
                                                       MATERIAL_TYPE_STEEL_LIGHT_RUST, _
                                                       MATERIAL_TYPE_STEEL_RUSTY}
    Public Shared LIQUID_LAYER_VELOCITY As String = "In-Situ Liquid Layer Velocity"
    Public Shared WSS_IN_LIQUID_LAYER As String = "Wall Shear Stress in Liquid Layer"
    Public Shared DROPLET_DEPOSITION_RATE As String = "Rate of Droplet Deposition"
    Public Shared WATER_CONCENTRATION_BOTTOM As String = "Water Concentration at Pipe Bottom"

    '-----------'brine related parameters'---------------
    Public Shared EMPTY_SPECS_LIST As String() = {}

    Public Shared PH_TYPE As String = "pH Calculation"
    Public Shared OPT_PH_KNOWN As String = "Known pH"
    Public Shared OPT_BICARB_KNOWN As String = "Known Bicarbonate"
    Public Shared OPT_ALKALINITY_KNOWN As String = "Known Alkalinity"
    Public Shared OPT_PH_PURE_WATER As String = "Condensed Water"
    ''' <summary>
    ''' Three options in order: known pH, condensed water, known alkalinity. OPT_BICARB_KNOWN is not
    ''' included.
    ''' </summary>
    Public Shared PH_TYPE_OPTIONS As String() = {OPT_PH_KNOWN, OPT_PH_PURE_WATER, OPT_ALKALINITY_KNOWN}

    '----------Gas Compositions-----------
    Public Shared H2S_GAS_CONTENT As String = "H2S Gas Content"
    Public Shared CO2_GAS_CONTENT As String = "CO2 Gas Content"
    Public Shared N2_GAS_CONTENT As String = "N2 Gas Content"
    Public Shared PH As String = "pH"
    Public Shared H2O_GAS_CONTENT As String = "H2O Gas Content"
    Public Shared HAC_GAS_CONTENT As String = "HAc Gas Content"
    Public Shared CH4_GAS_CONTENT As String = "CH4 Gas Content"
    Public Shared C2H6_GAS_CONTENT As String = "C2H6 Gas Content"
    Public Shared C3H8_GAS_CONTENT As String = "C3H8 Gas Content"
    Public Shared C4H10_GAS_CONTENT As String = "C4H10 Gas Content"
    Public Shared C5H12_GAS_CONTENT As String = "C5H12 Gas Content"
    Public Shared C6H14_GAS_CONTENT As String = "C6H14 Gas Content"
    Public Shared C7H16_GAS_CONTENT As String = "C7H16 Gas Content"
    Public Shared C8H18_GAS_CONTENT As String = "C8H18 Gas Content"
    Public Shared MEG_GAS_CONTENT As String = "MEG Gas Content"

    Public Shared IONIC_STRENGTH As String = "Ionic Strength"
    Public Shared ALKALINITY As String = "Alkalinity"

    '----------Water Species-----------
    Public Shared WATER_SPEC_H As String = "H+"
    Public Shared WATER_SPEC_OH As String = "OH-"
    Public Shared WATER_SPEC_CO2 As String = "CO2"
    Public Shared WATER_SPEC_H2CO3 As String = "H2CO3"
    Public Shared WATER_SPEC_HCO3 As String = "HCO3-"
    Public Shared WATER_SPEC_CO3 As String = "CO32-"
    Public Shared WATER_SPEC_FE2 As String = "Fe2+"

    Public Shared WATER_SPEC_HAC As String = "HAc"
    Public Shared WATER_SPEC_AC As String = "Ac-"
    Public Shared WATER_SPEC_H2S As String = "H2S"
    Public Shared WATER_SPEC_HS As String = "HS-"
    Public Shared WATER_SPEC_S2 As String = "S2-"
    Public Shared WATER_SPEC_NA As String = "Na+"
    Public Shared WATER_SPEC_Cl As String = "Cl-"

    Public Shared WATER_SPEC_CA2 As String = "Ca2+"
    Public Shared WATER_SPEC_BA As String = "Ba2+"
    Public Shared WATER_SPEC_K As String = "K+"

    Public Shared WATER_SPEC_SO4 As String = "SO42-"
    Public Shared WATER_SPEC_Mg As String = "Mg2+"
    Public Shared WATER_SPEC_SR As String = "Sr2+"

    Public Shared WATER_SPEC_HAC_AC As String = "Total HAc+Ac"
    Public Shared WATER_SPEC_H2S_HS_S As String = "H2S+HS+S"


    Public Shared WATER_SPEC_H2O As String = "H2O"

    Public Shared WATER_SPECS As String = "WaterSpecies"
    ''' <summary>
    ''' Twenty species, taken from the fields above at initialization. WATER_SPEC_HAC_AC,
    ''' WATER_SPEC_H2S_HS_S and WATER_SPEC_H2O are not among them, so code that loops over this list
    ''' never sees those three.
    ''' </summary>
    Public Shared WATER_SPECS_LIST As String() = {WATER_SPEC_H, WATER_SPEC_OH,
                                                       WATER_SPEC_CO2, WATER_SPEC_H2CO3,
                                                       WATER_SPEC_HCO3, WATER_SPEC_CO3,
                                                       WATER_SPEC_FE2,
                                                       WATER_SPEC_HAC, WATER_SPEC_AC,
                                                       WATER_SPEC_H2S, WATER_SPEC_HS, WATER_SPEC_S2,
                                                       WATER_SPEC_NA, WATER_SPEC_Cl,
                                                       WATER_SPEC_CA2, WATER_SPEC_BA, WATER_SPEC_K,
                                                       WATER_SPEC_SO4, WATER_SPEC_Mg, WATER_SPEC_SR
                                                       }


    '----------Water Liquid Equilibrium-----------
    Public Shared WATER_LIQUID_EQUILIBRIUM() As String = {}

    Public Shared GROUP_WATER_SPECIES As String = "Aqueous Species"
    Public Shared GROUP_WATER_PROPERTIES As String = "Water properties"
    Public Shared GROUP_PH As String = "pH"
    Public Shared GROUP_HAc As String = "HAc Species"
    Public Shared GROUP_H2S As String = "H2S Species"
    Public Shared GROUP_CO2S_PEC As String = "CO2 Species"
    Public Shared GROUP_OTHER_BRINE As String = "Other Brine Species"

    '-----------'Thermocorp BRINE'-----------
    Public Shared FECO3_SATURATION_LEVEL As String = "FeCO3 Saturation Level"
    Public Shared CACO3_SATURATION_LEVEL As String = "CaCO3 Saturation Level"
    Public Shared CASO4_SATURATION_LEVEL As String = "CaSO4 Saturation Level"
    Public Shared FES_SATURATION_LEVEL As String = "FeS Saturation Level"
    Public Shared CO2_GAS_CONTENT_THERMOCORP As String = "CO2 Gas Content(Thermocorp)"
    Public Shared H2S_GAS_CONTENT_THERMOCORP As String = "H2S Gas Content(Thermocorp)"
    Public Shared FE2PLUS As String = "Fe2+"
    Public Shared FE3PLUS As String = "Fe3+"
    Public Shared MAX_POTENTIAL As String = "Maximum Potential"
    Public Shared MIN_POTENTIAL As String = "Minimum Potential"
    Public Shared POTENTIAL As String = "Potential"
    Public Shared MAX_PH As String = "Maximum pH"
    Public Shared MIN_PH As String = "Minimum pH"
    Public Shared PH_THERMOCORP As String = "pH(Thermocorp)"
    Public Shared PYRRHOTITE As String = "Pyrrhotite"
    Public Shared GREGITE As String = "Gregite"
    Public Shared PYRITE As String = "Pyrite"
    Public Shared Y_AXIS_PARAMETER As String = "Y Axis Parameter"
    Public Shared X_AXIS_PARAMETER As String = "X Axis Parameter"
    ''' <summary>
    ''' These four limit labels begin with a space, and so do SECTION_NAME and SECTION_POINT below.
    ''' The space is part of each value and of any comparison made against it.
    ''' </summary>
    Public Shared Y_AXIS_UPPER_LIMIT As String = " Y Upper Limit"
    Public Shared Y_AXIS_LOWER_LIMIT As String = " Y Lower Limit"
    Public Shared X_AXIS_UPPER_LIMIT As String = " X Upper Limit"
    Public Shared X_AXIS_LOWER_LIMIT As String = " X Lower Limit"
    ''' <summary>
    ''' Seven entries copied from fields declared earlier, with TEMPERATURE, the gas contents and
    ''' the species all above this line. If any of them were moved below, its slot here would be
    ''' Nothing.
    ''' </summary>
    Public Shared SLICE_PARAMETERS As String() = {TEMPERATURE, FE2PLUS, FE3PLUS, CO2_GAS_CONTENT, H2S_GAS_CONTENT, PH, POTENTIAL}

    '-----------'Thermocorp'------------'
    Public Shared ENVIRONMENT_TYPE As String = "Environment Type"
    ''' <summary>
    ''' Three entries, in the order Sea, River, Air. Index 0 is the first one shown.
    ''' </summary>
    Public Shared ENVIRONMENT_TYPE_OPTIONS As String() = {"Sea", _
                                                          "River", _
                                                          "Air"}
    Public Shared MEG_DEG As String = "MEG% at bottom of line"
    Public Shared OUTSIDE_TEMPERATURE As String = "Outside Temperature"
    Public Shared CURRENT_WIND_VELOCITY As String = "Current/Wind Velocity"
    Public Shared BURIAL_RATIO As String = "Burial ratio"
    Public Shared SOIL_THICKNESS As String = "Soil Thickness"
    Public Shared SOIL_CONDUCTIVITY As String = "Soil Conductivity"

    '-----------'Topcorp'------------'
    Public Shared SECTION_DIAMETER As String = "Section Diameter"
    ''' <summary>
    ''' Differs from PIPESECTION_NAME only by the leading space, so the two never compare equal.
    ''' </summary>
    Public Shared SECTION_NAME As String = " Section Name"
    Public Shared SECTION_POINT As String = " Section Point"
    Public Shared PIPE_CONDUCTIVITY As String = "Pipe Conductivity"
    Public Shared PIPE_THICKNESS As String = "Pipe Thickness"
    Public Shared PIPE_ROUGHNESS As String = "Pipe Roughness"
    Public Shared INSULATION As String = "Insulation"
    Public Shared INSULATION_LAYER As String = "Insulation Layer"
    Public Shared INSULATION_TYPE As String = "Insulation Type"
    ''' <summary>
    ''' Two entries, Coating at index 0 and Concrete at index 1.
    ''' </summary>
    Public Shared INSULATION_TYPE_OPTIONS As String() = {"Coating", _
                                                         "Concrete"}
    Public Shared INSULATION_CONDUCTIVITY As String = "Insulation Conductivity"
    Public Shared INSULATION_THICKNESS As String = "Insulation Thickness"
    Public Shared PIPESECTION_NAME As String = "Section Name"
    Public Shared PIPESECTION_STARTINGPOINT_X As String = "Starting Point - X"
    Public Shared PIPESECTION_STARTINGPOINT_Y As String = "Starting Point - ElevationY"
    Public Shared PIPESECTION_ENDINGPOINT_X As String = "Ending Point - X"
    Public Shared PIPESECTION_ENDINGPOINT_Y As String = "Ending Point - ElevationY"
    Public Shared PIPESECTION_NUMBER_STEP As String = "Number of steps"
    Public Shared PIPESECTION_CURRENT_NAME As String = "Current Section"

    '-----------'Condensation'--------
    Public Shared CONDENSATION_OUTPUT As String = "Condensation Output"
    Public Shared INTERFACE_TEMPERATURE As String = "Interface Temperature"
    Public Shared CONDENSATION_RATE As String = "Water Condensation Rate"
    Public Shared TOTAL_HYDROCARBON_CONDENSATION_RATE As String = "Total hydrocarbon Condensation Rate"
    Public Shared MEG_CONDENSATION_RATE As String = "MEG Condensation Rate"
    Public Shared MEG_CONTENT_TOP As String = "MEG% at top of line"
    Public Shared MAX_DROPLET As String = "Maximum Radius of Droplet"
    Public Shared CONDENSATION_REGIME As String = "Condensation Regime"
    ''' <summary>
    ''' Index 0 is the stagnant regime and index 1 is the sliding regime.
    ''' </summary>
    Public Shared CONDENSATION_REGIME_OPTIONS As String() = {"Stagnant droplet", "Sliding droplet"}
    Public Shared WATER_CONCENTRATION As String = "Water Vapor Concentration"

    '-----------'Line'--------
    Public Shared LINE_TOPOGRAPHY_IMPORT_FILTER = "Excel Workbook|*.xls|Comma Separated Values|*.csv"
    Public Shared LINE_OIL_HEAT_CAPACITY As String = "Oil Heat Capacity"

    Public Shared STEP_LENGTH As String = "Step Length"
    Public Shared LENGTH As String = "Length"
    Public Shared INCLINATION As String = "Inclination"
    Public Shared SECTION_LENGTH As String = "Section Length"
    Public Shared SECTION_INCLINATION As String = "Section Inclination"

    '-----------Pipeline Parameters---------'
    Public Shared PIPELINE_CONTROL_PANEL As String = "Pipeline Control Panel"

    Public Shared SECTION_INPUT_TYPE As String = "Section Input Type"
    Public Shared LENGTH_AND_INCLINATION As String = "Length and Inclination"
    Public Shared Coordinates As String = "Coordinates"
    ''' <summary>
    ''' Built from the two fields above in this order, so LENGTH_AND_INCLINATION is index 0 and
    ''' Coordinates is index 1.
    ''' </summary>
    Public Shared SECTION_INPUT_TYPES As String() = {LENGTH_AND_INCLINATION, Coordinates}

    '-----------Output Parameters---------'
    Public Shared PIPESECTION_DISPLAY_PARAMETERS = "PipeSection Display Parameters"

    '----------Pos-Processing-----------
    Public Shared TABNAME_POST_PROCESSING As String = "Post-Processing"
    Public Shared POST_PROCESSING As String = "Post-Processing"
    Public Shared LOAD_OUTPUT_DATA As String = "Load Output"
    Public Shared OUTPUT_OPTION As String = "Output Option"
    Public Shared CURRENT_OUTPUT As String = "Current"
    Public Shared SELECT_OUTPUT As String = "Select"
    Public Shared DATA_HISTORY As String = "History"
    Public Shared DATA_PROFILE As String = "Profile"
    Public Shared DATA_DYNAMIC As String = "Dynamic"
    Public Shared GENERATE_REPORT As String = "Generate Report"
    Public Shared FLOTOOLS_REPORT As String = "Flotools Report"
    Public Shared DISTANCE As String = "Distance"
    Public Shared TIME As String = "Time"
    Public Shared SELECT_DATA As String = "Select data"
    Public Shared DATA_GRAPH As String = "Data graph"
    Public Shared PRIMARY_AXIS As String = "Primary Axis"
    Public Shared SECONDARY_AXIS As String = "Secondary Axis"
    Public Shared X_AXIS As String = "X-Axis"
    Public Shared PRIMARY_YAXIS As String = "Primary Y-Axis"
    Public Shared SECONDARY_YAXIS As String = "Secondary Y-Axis"
    Public Shared UNSELECT As String = "Unselect"

    Public Shared PH_FROM_SIMULATION As String = "pH"
    Public Shared POROSITY As String = "Porosity"
    Public Shared CONCENTRATION As String = "Concentration"
    Public Shared FLUX As String = "Flux"

    Public Shared START_X_PARAMETER As String = "Start X"
    Public Shared START_Y_PARAMETER As String = "Start Y"
    Public Shared END_X_PARAMETER As String = "End X"
    Public Shared END_Y_PARAMETER As String = "End Y"
    Public Shared X_PARAMETER As String = "X"
    Public Shared Y_PARAMETER As String = "Y"

    ''' <summary>
    ''' These five status messages are plain text. They carry no state and are not linked to any
    ''' simulation control in this class.
    ''' </summary>
    Public Shared SimulationRunning As String = "Simulation is running"
    Public Shared SimulationAborted As String = "Simulation was aborted"
    Public Shared SimulationFailed As String = "Simulation has failed!"
    Public Shared SimulationFinished As String = "Simulation has finished"
    Public Shared SimulationPaused As String = "Simulation paused"

    Public Shared MAX_PENETRATION_RATE As String = "Maximum Penetration Rate"
    Public Shared SCALING_TENDENCY As String = "Scaling Tendency"
    Public Shared LOCALIZED_CORROSION As String = "Localized Corrosion"
    Public Shared UNIFORM_CORROSION As String = "Uniform Corrosion"

    Public Shared LOGNORMAL_DIST As String = "Log Normal"
    Public Shared NORMAL_DIST As String = "Normal"
    Public Shared TRIANGULAR_DIST As String = "Triangular"
    Public Shared UNIFORM_DIST As String = "Uniform"
    Public Shared WEIBULL_DIST As String = "Weibull"

    ''' <summary>
    ''' Five distributions in a fixed order, Log Normal first and Weibull last, each copied from the
    ''' field above at initialization.
    ''' </summary>
    Public Shared DIST_OPS As String() = {LOGNORMAL_DIST, NORMAL_DIST, TRIANGULAR_DIST, UNIFORM_DIST, WEIBULL_DIST}

    Public Shared CASE_CREATE_TITLE As String = "Create a New Case"
    Public Shared REPORT_CREATE_TITLE As String = "Create a New Report"
    Public Shared FLOTOOLS_REPORT_CREATE_TITLE As String = "Save Flotools Report"
    Public Shared BTN_CANCEL As String = "Cancel"
    Public Shared CASE_OPEN_TITLE As String = "Open an Existing Case"
    Public Shared SAVE_AS_TITLE As String = "Save as"

    ''' <summary>
    ''' The two vbCrLf in a row put a blank line between the two sentences of the prompt.
    ''' </summary>
    Public Shared CASE_EXPORT_PROMPT As String = "Changes have been made to your current case." & vbCrLf & vbCrLf & _
        "Would you like to save your current case before exporting it?"
    Public Shared CASE_EXPORT_PROMPT_TITLE As String = "Save Current Case"

    Public Shared PANEL_GLOBLA_PARAMETERS_TITLE As String = "Global Parameters"
    Public Shared PANEL_WATER_CHEMISTRY_TITLE As String = "Water Chemistry"
    Public Shared PANEL_FLOW_MODEL_TITLE As String = "Flow Model"

    Public Shared PANEL_WATER_SPECIFICATION_TITLE As String = "Water Specification"
    '----------TAB CORROSION'------
    Public Shared PANEL_BATCH_PROCESSING_TITLE As String = "Batch Processing"
    Public Shared TOPCORP As String = "TOPCORP"
    Public Shared GEN_CASE_FILE As String = "Generate Case File"
    Public Shared SIMU_START As String = "Start"
    Public Shared SIMU_STOP As String = "Stop"
    Public Shared SIMU_PAUSE As String = "Pause"
    Public Shared SIMU_CONTINUE As String = "Continue"
    Public Shared SIMU_TYPE As String = "Simulation Type"

    Public Shared ROW_IINDEX As String = "Index"
    '----------Batch Processing Panel----------'
    Public Shared CASE_FILE_DATA_SEPARATOR As String = ","
    Public Shared CASE_FILE_COMMENTS_STARTER As String = "#"

    Public Shared BTN_LOAD_TEXT As String = "Load"
    Public Shared BTN_SHOW_WATERCHEMISTRY As String = "Water Chemistry"
    Public Shared FLOW_REGIME_MAP As String = "Flow Regime Map"
    Public Shared FLOW_REGIME As String = "Flow Regime"
    Public Shared LABEL_PHASE_WETTING As String = "Phase wetting"
    Public Shared SIMU_COUNT_TOTAL As String = "Total Simulation Count"
    Public Shared SIMU_COUNT_CURRENT As String = "Current Simulation Number"
    Public Shared SIMULATION_MODE As String = "Simulation Mode"
    ''' <summary>
    ''' Index 0 is the flow-only mode and index 1 adds the corrosion-rate calculation.
    ''' </summary>
    Public Shared SIMULATION_MODE_OPTIONS As String() = {"Flow Calculation Only", "Corrosion Rate and Flow Calculation"}
    ''' <summary>
    ''' Index 0 is "Yes" and index 1 is "No".
    ''' </summary>
    Public Shared YES_NO_OPTIONS As String() = {"Yes", "No"}

    Public Shared SIMU_DURATION As String = "Simulation Duration"
    Public Shared SIMU_TIME As String = "Current Simulation Time"

    Public Shared CORROSION_RATE As String = "Corrosion Rate"
    Public Shared SURFACE_PH As String = "Surface Ph"
    Public Shared POROSITY_FECO3 As String = "Surface Porosity FeCO3"
    Public Shared POROSITY_FES As String = "Surface Porosity FeS"
    Public Shared PRECIPITATION_RATE_FECO3 As String = "Precipitation Rate FeCO3"
    Public Shared PRECIPITATION_RATE_FES As String = "Precipitation Rate FeS"

    Public Shared INHIBITED_CORROSION_RATE As String = "Inhibited Corrosion Rate"
    Public Shared TIME_INHIBITOR_IS_ADDED As String = "Time Inhibitor is Added"
    Public Shared LIFE_TIME_OF_LINE As String = "Life Time of Line"
    Public Shared INHIBITOR_AVAILABILITY As String = "Inhibitor Availability"
    Public Shared CORROSION_ALLOWANCE As String = "Corrosion Allowance"
    Public Shared OVERALL_CORROSION_RATE As String = "Overall Corrosion Rate"
    Public Shared FINAL_CORROSION_RATE As String = "Final Corrosion Rate"

    Public Shared SIMULATION_CURVE As String = "History Curve of Simulation"


    Public Shared OUTPUT_OPTIONS As String = "Output Options"
    Public Shared OUTPUT_CHOICE_LIST As String = "Output Choice List"
    Public Shared PARAMETERS As String = "Parameters"

    Public Shared MESSAGE_CENTER As String = "Message Center"
    Public Shared TRACE As String = "Trace"
    Public Shared TRACE_CLEAR As String = "clear"
    Public Shared TRACE_SAVE As String = "save"

    '----------Main Panel-----------
    Public Shared PROCESS As String = "Process"
    ' Flow modelling Process
    Public Const PROCESS_SET_GENERAL_INPUT As String = "Set General Input"
    Public Const PROCESS_SET_COMPOSITION As String = "Set Composition"
    Public Const PROCESS_SET_FLOW_MODEL As String = "Set Flow Model"
    Public Const PROCESS_SET_PIPELINE_MODEL As String = "Set Line"
    Public Const PROCESS_SET_CONDENSATION As String = "Set Condensation"
    Public Const PROCESS_SIMULATION As String = "Set Simulation"
    Public Const PROCESS_POST_PROCESSING As String = "Post Processing"


    '-----------Button Name----------
    Public Shared BTN_HELP As String = "Help"
    Public Shared INSTRUCTION As String = "Instruction"
    Public Shared NOTES As String = "Notes"
    ''' <summary>
    ''' A fixed marker text for a missing tooltip, rather than an empty string.
    ''' </summary>
    Public Shared TOOLTIP_EMPTY As String = "ToolTip not set!"
    Public Shared BTN_OK As String = "Ok"
    Public Shared APPLY As String = "Apply"
    Public Shared CALCULATE As String = "Calculate"
    Public Shared CALCULATION As String = "Calculation"
    Public Shared ADD As String = "Add"
    Public Shared DELETE As String = "Delete"
    Public Shared COPYSECTION As String = "Copy"
    Public Shared DELETE_ALL As String = "Delete All"
    Public Shared RESET As String = "Reset"
    Public Shared UNUSED_OLD_PARAMETERS As String = "Unused Old Parameters"

    '-----------File Extension-----------
    Public Shared POURBAIX_DIAGRAM As String = "Pourbaix Diagram"
    Public Shared SLICE_DIAGRAM As String = "Slice Diagram"

    ''' <summary>
    ''' Each extension includes its leading dot. It compares directly with the result of
    ''' Path.GetExtension and can be appended straight onto a file name.
    ''' </summary>
    Public Shared MULTICORP_INPUT_FILE_EXT As String = ".mcinput"
    Public Shared MULTICORP_ARCHIVE_FILE_EXT As String = ".mcorp"
    Public Shared MULTICORP_OUTPUT_FILE_EXT As String = ".output"
    Public Shared MULTICORP_CASE_FILE_EXT As String = ".mccase"
    Public Shared TEXT_FILE_EXT As String = ".txt"
    ''' <summary>
    ''' This and the next two extensions, like the filter names below, are typed Object. Joining
    ''' them with &amp; in the filters below is therefore late-bound and requires Option Strict Off.
    ''' </summary>
    Public Shared MULTICORP_TRACE_FILE_EXT As Object = ".log"
    Public Shared EXCEL_FILE_EXT As Object = ".xlsx"
    Public Shared FLOTOOLS_FILE_EXT As Object = ".mflo"

    Public Shared MULTICORP_INPUT_FILE_FILTER_NAME As Object = "Multicorp Input File"
    Public Shared MULTICORP_ARCHIVE_FILE_FILTER_NAME As Object = "Multicorp Archive File"
    Public Shared MULTICORP_OUTPUT_FILE_FILTER_NAME As Object = "Multicorp Output File"
    Public Shared MULTICORP_CASE_FILE_FILTER_NAME As Object = "Multicorp Case File"
    Public Shared TEXT_FILE_FILTER_NAME As Object = "Text File"
    Public Shared EXCEL_FILE_FILTER_NAME As Object = "MS Excel File"
    Public Shared FLOTOOLS_FILE_NAME As Object = "Flotools Interface File"

    '-----------File Filter-----------
    Public Shared FILTER_ALL_FILES As String = "|All Files (*.*)|*.*"

    ''' <summary>
    ''' This produces the file-dialog pattern "&lt;name&gt; (*.mcinput) | *.mcinput|All Files
    ''' (*.*)|*.*", which gives two choices with the input type listed first. The same recipe builds
    ''' the other single-type filters below.
    ''' </summary>
    Public Shared FILTER_MULTICORP_INPUT As String = MULTICORP_INPUT_FILE_FILTER_NAME & " (*" & MULTICORP_INPUT_FILE_EXT & ") | *" & MULTICORP_INPUT_FILE_EXT & _
        FILTER_ALL_FILES

    ''' <summary>
    ''' FILTER_MULTICORP_INPUT is appended after a bar, so this dialog offers three choices:
    ''' archive, input, then all files. It depends on FILTER_MULTICORP_INPUT being declared above.
    ''' </summary>
    Public Shared FILTER_MULTICORP_ARCHIVE As String = MULTICORP_ARCHIVE_FILE_FILTER_NAME & " (*" & MULTICORP_ARCHIVE_FILE_EXT & ") | *" & MULTICORP_ARCHIVE_FILE_EXT & "|" & FILTER_MULTICORP_INPUT

    Public Shared FILTER_MULTICORP_OUTPUT As String = MULTICORP_OUTPUT_FILE_FILTER_NAME & " (*" & MULTICORP_OUTPUT_FILE_EXT & ") | *" & MULTICORP_OUTPUT_FILE_EXT & _
        FILTER_ALL_FILES

    Public Shared FILTER_TEXT_OUTPUT As String = TEXT_FILE_FILTER_NAME & " (*" & TEXT_FILE_EXT & ") | *" & TEXT_FILE_EXT & _
        FILTER_ALL_FILES

    Public Shared FILTER_MULTICORP_CASE As String = MULTICORP_CASE_FILE_FILTER_NAME & " (*" & MULTICORP_CASE_FILE_EXT & ") | *" & MULTICORP_CASE_FILE_EXT & _
        FILTER_ALL_FILES

    Public Shared FILTER_EXCEL As String = EXCEL_FILE_FILTER_NAME & " (*" & EXCEL_FILE_EXT & ") | *" & EXCEL_FILE_EXT & _
        FILTER_ALL_FILES

    Public Shared FILTER_FLOTOOLS As String = FLOTOOLS_FILE_NAME & " (*" & FLOTOOLS_FILE_EXT & ") | *" & FLOTOOLS_FILE_EXT & _
        FILTER_ALL_FILES

    '-----------Form About---------
    Public Shared FORM_ABOUT_COPYRIGHT As String = "Contoso Labs © " & (System.DateTime.Now.Year.ToString()) & ". All Rights Reserved."
    Public Shared FORM_ABOUT_AUTHOR As String = "Created by" & vbCrLf & "Fabrikam Research Group" & vbCrLf & "at Contoso Labs"
    ''' <summary>
    ''' Inside NameList, "Application" resolves to the nested NameList.Application class, not the
    ''' Windows Forms one. Its Name is set by that nested class's own type initializer, so it is
    ''' ready here regardless of field order.
    ''' </summary>
    Public Shared FORM_ABOUT_DESCRIPTION As String = Application.Name & " is a corrosion prediction engine that enables the simulation of corrosion under various conditions and in various environments." & _
    "This software was produced under collaborative joint agreement between the Fabrikam Research Group (FRG) and its industrial partners under Fabrikam Partner Program (FPP)." & _
    "The owner of the software is the FRG and it gives the license to use software to its FPP members under specification in FPP contract that each industrial partner has signed." & _
    "For more information please visit us online at www.fabrikam.example or email us at Multicorp@fabrikam.example"

    Public Shared FORM_ABOUT_CONTACT_EMAIL As String = "Multicorp@fabrikam.example"

    ''' <summary>
    ''' This field has no As clause, so it is Object, and each line of its text ends with vbCrLf.
    ''' </summary>
    Public Shared FORM_ABOUT_CONTACT = "Contoso Labs Campus" & vbCrLf & _
    "100 Example Street" & vbCrLf & _
    "Springfield, EX 00000" & vbCrLf & _
    "T: +1.555.555.0100" & vbCrLf

    ''' <summary>
    ''' These are unit labels for time axes only. Nothing here converts between minutes, hours and
    ''' days.
    ''' </summary>
    Public Shared AXIS_TIME_MIN As String = "min"
    Public Shared AXIS_TIME_HR As String = "hr"
    Public Shared AXIS_TIME_DAY As String = "day"

    Public Shared EMPTY_STRING As String = ""
    Public Shared UNSELECTED As String = "Unselected"

    Public Shared I1 As String = "Annular / Slug (Intermittent)"
    Public Shared I2 As String = "Annular / Slug (Intermittent)"
    Public Shared T1 As String = "Stratified / Non Stratified"
    Public Shared T2 As String = "Stratified / Non Stratified"
    Public Shared T3 As String = "Smooth / Wavy Stratified"


    Public Shared DT As String = "Onset of Droplet Deposition"
    Public Shared DB1_DB2 As Object = "Slug / Dispersed-Bubble"
    Public Shared BU As Object = "Bubble / Slug (Intermittent)"
    Public Shared DB As Object = "Dispersed-Bubble"

    Public Shared OPERATING_CONDITION As Object = "Operating Condition"


    Public Shared O_IN_W_W_IN_O As Object = "Oil-Water Inversion Line"
    ''' <summary>
    ''' W_IN_O and W_IN_O_SD hold identical text. Like the other flow-map labels here they are typed
    ''' Object and need a conversion wherever a String is required.
    ''' </summary>
    Public Shared W_IN_O As Object = "Stratifed / W-in-O Dispersed"

    Public Shared W_IN_O_SD As Object = "Stratifed / W-in-O Dispersed"
    Public Shared W_IN_O_SDD As Object = "W-in-O Semi-Dispersed / W-in-O Dispersed"
    Public Shared W_IN_O_SSD As Object = "Stratifed / W-in-O Semi-Dispersed"
    Public Shared W_IN_O_CD As Object = "W-in-O Churn / W-in-O Dispersed"
    Public Shared W_IN_O_CSD As Object = "W-in-O Churn / W-in-O Semi-Dispersed"

    Public Shared O_IN_W As Object = "Stratified / O-in-W Dispersed"
    Public Shared O_IN_W_C As Object = "O-in-W Churn / O-in-W Dispersed"

    ''' <summary>
    ''' Unit labels stored with their parentheses already included, so they can be appended directly
    ''' after a name.
    ''' </summary>
    Public Shared MICEO_METER As Object = "(um)"
    Public Shared KMOL_PER_METER_SECOND As Object = "(kmol/m^2s)"

    '-----------XML Tag Names-----------
    Public Shared XML_NEW_LINE_CHAR As String = "\n"

    Public Shared TAG_NAME_MULTICORP_INPUT As String = "MulticorpInput"
    ''' <summary>
    ''' Each tag name is read from the matching model name at initialization. Changing one of those
    ''' model-name strings in the source changes the tag text too.
    ''' </summary>
    Public Shared TAG_NAME_CORROSION_CASE As String = MODEL_NAME_CORROSION_CASE
    Public Shared TAG_NAME_COMPOSITION As String = MODEL_NAME_COMPOSITION
    Public Shared TAG_NAME_CONDENSATION As String = MODEL_NAME_CONDENSATION
    Public Shared TAG_NAME_FLOW_MODEL As String = MODEL_NAME_FLOW_MODEL
    Public Shared TAG_NAME_SINGLE_PHASE_FLOW As String = MODEL_NAME_SINGLE_PHASE_FLOW
    Public Shared TAG_NAME_GAS_LIQUID_FLOW As String = MODEL_NAME_GAS_LIQUID_MODEL
    Public Shared TAG_NAME_LIQUID_LIQUID_FLOW As String = MODEL_NAME_LIQUID_LIQUID_MODEL

    ''' <summary>
    ''' The Desc_ values are identifier-style keys, not display text. They are matched by exact
    ''' text, including case and underscores.
    ''' </summary>
    Public Shared GENERAL_DESC As String = "Desc_GeneralInput"

    Public Shared COMPOSITION_DESC As String = "Desc_Composition"

    Public Shared WATER_FLOW_DESC As String = "Desc_WaterFlow"
    Public Shared WATER_FLOW_DESC_FLOWONLY As String = "Desc_WaterFlow_FlowOnly"
    Public Shared OIL_WATER_FLOW_DESC As String = "Desc_OilWaterFlow"
    Public Shared OIL_WATER_FLOW_DESC_FLOWONLY As String = "Desc_OilWaterFlow_FlowOnly"
    Public Shared GAS_LIQUID_FLOW_DESC As String = "Desc_GasLiquidFlow"
    Public Shared THREE_PHASE_FLOW_DESC As String = "Desc_ThreePhaseFlow"

    Public Shared SIMULATION_POINT_MODEL_DESC As String = "Desc_SimulationPointModel"
    Public Shared SIMULATION_PARAMETRIC_MODEL_DESC As String = "Desc_ParametricModel"
    Public Shared POST_PROCESSING_PARAMETRIC_MODEL_DESC As String = "Desc_PostProcessingParametricModel"

    Public Shared POST_PROCESSING_LINE_MODEL_DESC As String = "Desc_PostProcessingLineModel"

    Public Shared SINGLE_POINT_MODEL_RESULT_DESC As String = "Desc_PostProcessingPointModel"

    Public Shared PIPELINE_LINE_RUN_DESC As String = "Desc_PipelineModel"

    Public Shared DESC_CONDENSATION_MODEL As String = "Desc_CondensationModel"
    Public Shared DESC_LINE_MODEL As String = "Desc_LineModel"
    Public Shared DESC_MULTICORP_MODEL As String = "Desc_MulticorpModel"

    Public Shared DESC_SUPERCORPCHEMISTRY As String = "Desc_SupercorpChemistry"
    Public Shared DESC_CO2CONDENSATIONMODEL As String = "Desc_CO2Condensation"
    Public Shared DESC_WETCO2FLOW As String = "Desc_WetCO2Flow"

    Public Shared DESC_GENERALINPUT_SUPERCORP As String = "Desc_GeneralInput_SuperCorp"
    Public Shared DESC_GENERALINPUT_FLOWONLY As String = "Desc_GeneralInput_FlowOnly"

    Public Shared DESC_MULTICORPMODEL_SUPERCORP As String = "Desc_MulticorpModel_Supercorp"

    Public Shared DESC_LINEMODEL_SUPERCORP As String = "Desc_LineModel_SuperCorp"

    ''' <summary>
    ''' Friend, so it is visible only within this assembly. It has no initializer and holds Nothing
    ''' until some code assigns it.
    ''' </summary>
    Friend Shared COPY As String
    Public Shared CASE_DATA As String = "Case Data"
    Public Shared SIM_DATA_PREFIX As String = "SIM DATA"

    ''' <summary>
    ''' Looks up the class by its full name string with Type.GetType and returns that type's
    ''' AssemblyQualifiedName. Type.GetType returns Nothing when the name does not resolve. Given no
    ''' assembly part, it searches only the calling assembly and the core library, so the string
    ''' must match this class's real namespace.
    ''' </summary>
    Public Shared Function getAssemblyName() As String
        Return Type.GetType("edu.obrelia.zalbemex.modeling.globalresources.NameList").AssemblyQualifiedName
    End Function

    ''' <summary>
    ''' This is an untyped Hashtable, so keys and values are Object. There is no initializer, so it
    ''' stays Nothing until assigned elsewhere.
    ''' </summary>
    Public Shared Tag_Name_Dict As Hashtable

    ''' <summary>
    ''' Because this nested class is named Application, any code inside NameList that writes
    ''' Application.X reaches it rather than System.Windows.Forms.Application.
    ''' </summary>
    Public Class Application
        Public Shared Name As String = "Multicorp"
        Public Shared Description As String = ""

        ''' <summary>
        ''' These are short identifier strings, such as "WW" and "FlowOnly". Checks against them
        ''' must match the exact text, including case.
        ''' </summary>
        Public Class Modules
            Public Shared Topcorp As String = "Topcorp"
            Public Shared TopcorpOnly As String = "TopcorpOnly"
            Public Shared WaterWetting As String = "WW"
            Public Shared Supercorp As String = "Supercorp"
            Public Shared FlowOnly As String = "FlowOnly"
        End Class
    End Class

    ''' <summary>
    ''' The Prompt uses two vbCrLf to leave a blank line between its sentences. Title, Prompt and
    ''' Url are separate shared strings, and they are set when this nested class first initializes.
    ''' </summary>
    Public Class UpdateInfo
        Public Shared Title As String = "New Multicorp Available for Download"
        Public Shared Prompt As String = "There is a new version of Multicorp available!" & vbCrLf & vbCrLf & "Would you like to go online and download it now?"
        Public Shared Url As String = "https://www.fabrikam.example/web/software"
    End Class

    ' Names the code uses from another version (free flow, free composition, freecorp, transient /
    ' steady-state analysis, simulation engine) and the default settings file beside this assembly.
    Public Shared APP_DIR_DEFAULT_SETTINGS_FILE As String = System.IO.Path.GetDirectoryName(GetType(NameList).Assembly.Location) & "\MulticorpProperties.xml"
    Public Shared SHOW_LESS As String = "Show Less"
    Public Shared SIMULATION_ENGINE As String = "Simulation Engine"
    ' Engine 1 runs the point, parametric and line models; engine 2 is the free post-processing (CorrosionCase.genCorrosionResultByType).
    Public Shared SIMULATION_ENGINE_OPTIONS As String() = {TO_SELECT, "Multicorp", "Freecorp"}
    ''' <summary>
    ''' Copies OPT_PH_PURE_WATER, which is declared earlier, so both hold "Condensed Water".
    ''' Reassigning one later does not change the other.
    ''' </summary>
    Public Shared OPT_CONDENSED_WATER As String = OPT_PH_PURE_WATER
    Public Shared MODEL_NAME_FREECORP As String = "FreecorpModel"
    Public Shared MODEL_NAME_FREECORP_STEADY_STATE As String = "FreecorpSteadyStateModel"
    Public Shared MODEL_NAME_FREE_COMPOSITION As String = "FreeComposition"
    Public Shared MODEL_NAME_FREE_FLOW_MODEL As String = "FreeFlowModel"
    Public Shared MODEL_NAME_STEADYSTATE_MODEL_RESULT As String = "Steady State Model Result"
    ''' <summary>
    ''' These two analysis labels, and the steady-state option labels below, are display text only.
    ''' Nothing in this class orders them or ties them to a calculation.
    ''' </summary>
    Public Shared TRANSIENT_ANALYSIS As String = "Transient Analysis"
    Public Shared STEADY_STATE_ANALYSIS As String = "Steady State Analysis"
    Public Shared STEADYSTATE_OPTION_NODE_IRON_DISSOLUTION As String = "Iron Dissolution"
    Public Shared STEADYSTATE_OPTION_NODE_HPLUS_REDUCTION As String = "H+ Reduction"
    Public Shared STEADYSTATE_OPTION_NODE_H2O_REDUCTION As String = "H2O Reduction"
    Public Shared STEADYSTATE_OPTION_NODE_H2CO3_REDUCTION As String = "H2CO3 Reduction"
    Public Shared STEADYSTATE_OPTION_NODE_H2S_REDUCTION As String = "H2S Reduction"
    Public Shared STEADYSTATE_OPTION_NODE_O2_REDUCTION As String = "O2 Reduction"
    Public Shared STEADYSTATE_OPTION_NODE_HAC_REDUCTION As String = "HAc Reduction"
    Public Shared STEADYSTATE_OPTION_NODE_NET_ANODIC_CURVE As String = "Net Anodic Curve"
    Public Shared STEADYSTATE_OPTION_NODE_NET_CATHODIC_CURVE As String = "Net Cathodic Curve"
    Public Shared STEADYSTATE_OPTION_NODE_SWEEP_CURVE As String = "Sweep Curve"

End Class
End Namespace
