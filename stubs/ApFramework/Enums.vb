' Stand-in for the enums of the Ap framework library (ApFramework9): the key ids that GetResString
' maps to dialog and config keys, the layer and field request flags, and the help content kind.
' Only the names the extension uses; names that share a role share a value.

Namespace ApFramework9

    ''' <summary>
    ''' Key ids. 101, 136, 102, 105, 103 and 132 are the six entries of the layer dialog's collection
    ''' (title, help file, help topic, mode flag, map name, config), 102 is also the config param
    ''' name of a command's help topic; 0 and 1 are the result keys of GetApLayersByCollection;
    ''' 20000 is "cancelled" and 20003 "failed".
    ''' </summary>
    Public Enum ApKeyConstants
        ' result keys
        apKeyLayers = 0
        apKeyError = 1

        ' dialog title
        apDlgTitle = 101
        AP_FNMENU = 101
        apString101 = 101
        AP_KEY_TITLE = 101
        apkFunctionName = 101
        ApParam_HelpTitle = 101
        apKeyTitle = 101

        ' help topic (and the help-topic param name in the config)
        apDlgMessage = 102
        AP_FNPREFIX = 102
        apString102 = 102
        AP_KEY_HELP_TOPIC = 102
        apkFunctionHelpTopic = 102
        ApParam_HelpContextID = 102
        ApKeyHelpTopic = 102
        API102 = 102
        HelpTopic = 102
        ApLoc_Help = 102
        KEY_FUNCTION_ITEM = 102
        ReadSymbolFail = 102
        apHelpTopic = 102
        ApFramework111 = 102
        TOOL_NAME = 102
        CNHelpKey = 102
        apFG_HelpTopic = 102
        cApKeyWordParam = 102
        ApXMLConst_HelpFileName = 102
        apkcHelp = 102
        apResxHMSGroup = 102
        kAPKEY_CONTEXT_HELPTOPIC = 102
        kGARNEMEXHelpTopicKeyStr = 102
        KeyHelpTopic = 102
        RES_Help_Topic = 102
        apGetHelpFileName = 102
        ApHelpTopicKey = 102
        AppPrjConstants_COMMANDTOOLTIP = 102

        ' map (data frame) name
        apDlgLayerName = 103
        AP_FNRESULTNAME = 103
        apString103 = 103
        AP_KEY_DATA_FRAME_NAME = 103
        apkFunctionDataSource = 103
        ApParam_MapName = 103
        apKeyMapName = 103

        ' mode flag
        apDlgLayerCount = 105
        AP_FNSUFFIX = 105
        apString105 = 105
        AP_KEY_HMS_VERSION_NUMBER = 105
        apkFunctionStep = 105
        ApParam_Silent = 105
        apKey_requireAllFields = 105

        ' config file
        apDlgConfigNode = 132
        AP_FNRESULTFOLDER = 132
        apString132 = 132
        AP_KEY_HMS_XML_CONFIG_FILE_NAME = 132
        apkFunctionResultDataSource = 132
        ApParam_ConfigFile = 132
        apKeyConfigFileName = 132

        ' help file
        apDlgIntHelpFile = 136
        AP_FNHELPFILENAME = 136
        apString136 = 136
        AP_KEY_HELP_FILE = 136
        apkFunctionHelpFile = 136
        ApParam_HelpFileName = 136
        apKeyHelpFile = 136

        ' return codes
        apMsgMinimumRequirements = 20000
        apOperationCancelledError = 20000
        apCreateMetfileError = 20003
    End Enum

    ''' <summary>
    ''' Kind of layer requested: 0 feature layer, 1 raster layer, 2 parameter grid (a raster layer
    ''' that may be left unset), 10 table.
    ''' </summary>
    Public Enum ApLayerType
        FeatureLayer = 0
        eGISDtaLayer = 0
        apLtRaster = 1
        ApParameterLayer = 2
    End Enum

    ''' <summary>
    ''' Whether a requested layer is an existing one or one to create: 0 existing, 1 new raster,
    ''' 2 new feature class, 3 new table. Only outputs (bGISLayer False) are created.
    ''' </summary>
    Public Enum ApLayerCreation
        [Input] = 0
        ExistingLayer = 0
        eSkip = 0
        NewLayer = 2
        apLayerCreationNew = 2
        eCreateFile = 2
        apLyrNew = 2
    End Enum

    ''' <summary>Whether a requested field must exist or is added when missing.</summary>
    Public Enum ApFieldMustExist
        apMustExist = 1
        MustExist = 1
        eFieldAlreadyExists = 1
        CreateIfNotExist = 0
        ApFieldMustExistIgnore = 0
        apFieldExistMustAdd = 0
    End Enum

    Public Enum ApHas
        No = 0
    End Enum

    ''' <summary>Error numbers of the layer dialog besides the cancel code 20000.</summary>
    Public Enum ApReturnCode
        eData_Already_Exists = 20001
    End Enum

    Public Enum esriHelpContentEnum
        hcHTML = 0
    End Enum

End Namespace
