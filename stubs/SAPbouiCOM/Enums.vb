' Stand-in for the SAP Business One UI API (SAPbouiCOM interop): the enumerations the suite uses,
' with the values of SAP's SDK documentation.

Public Enum BoEventTypes
    ''' <summary>
    ''' Only some members of each SAP Business One SDK enumeration are declared in this stub, so
    ''' code that names any other member of these enumerations compiles against the real interop but
    ''' not against this stub.
    ''' </summary>
    et_ALL_EVENTS = 0
    et_ITEM_PRESSED = 1
    et_COMBO_SELECT = 5
    et_CLICK = 6
    et_DOUBLE_CLICK = 7
    et_VALIDATE = 10
    et_FORM_CLOSE = 20
    et_FORM_DATA_LOAD = 36
    et_PICKER_CLICKED = 37
End Enum

Public Enum BoFormItemTypes
    it_BUTTON = 4
    it_STATIC = 8
    it_EDIT = 16
    it_COMBO_BOX = 113
    it_PICTURE = 117
    it_EXTEDIT = 118
    it_CHECK_BOX = 121
    it_OPTION_BUTTON = 122
    it_MATRIX = 127
    it_GRID = 128
    it_BUTTON_COMBO = 129
End Enum

Public Enum BoFieldsType
    ft_NotDefined = 0
    ft_AlphaNumeric = 1
    ft_Integer = 2
    ft_Text = 3
    ft_Date = 4
    ft_Float = 5
    ft_ShortNumber = 6
    ft_Quantity = 7
    ft_Price = 8
    ft_Rate = 9
    ft_Measure = 10
    ft_Sum = 11
    ft_Percent = 12
End Enum

Public Enum BoDataType
    dt_LONG_NUMBER = 0
    dt_SHORT_NUMBER = 1
    dt_QUANTITY = 2
    dt_PRICE = 3
    dt_RATE = 4
    dt_MEASURE = 5
    dt_SUM = 6
    dt_PERCENT = 7
    dt_LONG_TEXT = 8
    dt_SHORT_TEXT = 9
    dt_DATE = 10
End Enum

Public Enum BoMessageTime
    bmt_Short = 5
    bmt_Medium = 20
    bmt_Long = 50
End Enum

Public Enum BoStatusBarMessageType
    smt_Warning = 1
    smt_Error = 2
    smt_Success = 3
End Enum

Public Enum BoFormMode
    fm_FIND_MODE = 0
    fm_OK_MODE = 1
    fm_UPDATE_MODE = 2
    fm_ADD_MODE = 3
    fm_VIEW_MODE = 4
End Enum

Public Enum BoFormStateEnum
    fs_Minimized = 1
    fs_Maximized = 2
    fs_Restore = 3
End Enum

Public Enum BoFormBorderStyle
    fbs_Sizable = 0
End Enum

Public Enum BoFormTypes
    ft_Sizable = 0
    ft_Fixed = 4
End Enum

Public Enum BoMatrixSelect
    ms_None = 0
    ms_Auto = 1
    ms_Single = 2
End Enum

Public Enum BoOrderType
    ot_SelectionOrder = 0
    ot_RowOrder = 1
End Enum

Public Enum BoCellClickType
    ct_Regular = 0
    ct_Double = 1
    ct_Right = 4
End Enum

Public Enum BoModifiersEnum
    mt_None = 0
    mt_CTRL = 4096
End Enum

' Older name of the modifier keys; same values as BoModifiersEnum.
Public Enum BoModifiersType
    mt_None = 0
    mt_CTRL = 4096
End Enum

Public Enum BoGridColumnType
    gct_EditText = 16
    gct_ComboBox = 113
    gct_CheckBox = 121
End Enum

Public Enum BoExpandType
    et_ValueDescription = 0
End Enum

Public Enum BoSearchKey
    psk_ByValue = 0
    psk_ByDescription = 1
    psk_Index = 2
End Enum

Public Enum BoDataTableXmlSelect
    dxs_All = 0
    dxs_MetaData = 1
    dxs_DataOnly = 2
End Enum

Public Enum BoCreatableObjectType
    cot_MenuCreationParams = 0
End Enum

Public Enum BoMenuType
    mt_STRING = 1
    mt_POPUP = 2
End Enum

Public Enum BoComboDisplayType
    cdt_Value = 0
    cdt_Description = 1
End Enum
