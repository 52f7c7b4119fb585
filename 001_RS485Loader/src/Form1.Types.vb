' Groups the enumerations and the per-row record that Form1 shares across its partial parts:
' device kinds, hex or text display, frame field orders, grid column order and loader command
' codes.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Types"
    Enum DEV_TYPE
        NANO_485 = 0
        PB_485
        PELRETIA_C1
    End Enum

    Public Enum OPT_PROTOCOL_MODE
        HEX_MODE = 0  '16进制显示
        TEXT_MODE     '文本显示
    End Enum

    Enum FMT
        SN = 0
        CMD
        LEN
        CHECK_SUM
        PARAM
    End Enum
    ''' <summary>
    ''' Unlike FMT, the length takes two members here, so CHECK_SUM becomes 4 and PARAM becomes 5.
    ''' </summary>
    Enum FMT_C1
        SN = 0
        CMD
        LEN_H
        LEN_L
        CHECK_SUM
        PARAM
    End Enum

    Enum COLS
        INDEX = 0
        UPGRADE
        ADDR
        DEV_MODEL
        DEVID
        RUN_FLAG
        STATUS
        READ_ALL_CHIP
        READ_APP
        READ_EEPROM
    End Enum

    ''' <summary>
    ''' Members without a value continue from the previous one: READ_FLASH is 97, ERASE_FLASH 98,
    ''' APP_JUMP 2 and WRITE_FEATURE_AREA &amp;H81.
    ''' </summary>
    Enum CMD
        LOADER_CMD_SEARCH = 99
        LOADER_CMD_SET_PARAM = 105
        LOADER_CMD_WRITE_FLASH = 96
        LOADER_CMD_READ_FLASH
        LOADER_CMD_ERASE_FLASH
        LOADER_CMD_READ_EEPROM = 101
        LOADER_CMD_JUMP_TO_APP = 104
        LOADER_CMD_CHECK = 103
        LOADER_CMD_APP_SEARCH = 1
        LOADER_CMD_APP_JUMP

        LOADER_CMD_READ_FEATURE_AREA = &H80
        LOADER_CMD_WRITE_FEATURE_AREA
    End Enum


#End Region


    ''' <summary>
    ''' Its ten fields follow the same order as the COLS members, from index to btnEEP.
    ''' </summary>
    Public Class ROW_ITEM_INFO
        Public index As Integer
        Public upgradeCheck As Boolean

        Public address As Integer
        Public devModel As String
        Public devId As String
        Public runType As String
        Public status As String
        Public btnAllChip As String
        Public btnApp As String
        Public btnEEP As String
    End Class


End Class
