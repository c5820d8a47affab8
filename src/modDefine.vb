''' <summary>
''' Holds the constants, structures and globals that the other modules share: device identifier
''' strings, message codes for SubMsg, target and command bytes for each flash area, wait codes for
''' SoftWait, TCP timeouts, progress-bar style codes, the TYPE_ codes that ReadResource switches on,
''' destination and channel-plan codes, and packet and checksum bytes. Nearly everything is Const,
''' so only the globals at the end change at run time. InitDefine copies the identifier strings into
''' TargetInfo and has to run before anything reads TargetInfo.
''' </summary>
Module modDefine

    ''''''''''''''''''''''''''''''''''''''''
    '                                      '
    '             Version Info             '
    '                                      '
    ''''''''''''''''''''''''''''''''''''''''
    Public Const strTargetKind As String = "RX" ' for Production Target Kind
    ''' <summary>
    ''' SubMsg joins STR_TARGET, STR_GUI_VERSION and STR_EMBEDDED_PACKAGE_VERSION into the first
    ''' line of the detailed version box, and InitDefine copies the first two into TargetInfo.
    ''' </summary>
    Public Const STR_TARGET As String = "ZALMENEX-R03D"
    Public Const STR_GUI_VERSION As String = "1.00"
    Public Const STR_EMBEDDED_PACKAGE_VERSION As String = "1.30"

    '-----< ZALMENEX-R03D >------------------------------------------------------------
    Public Const STR_DATE = "200917A"
    ''' <summary>
    ''' InitDefine copies these three into TargetInfo.strMainCpu, strFpga and strRmCpu.
    ''' </summary>
    Public Const STR_ZALMENEX_R01D_MAIN_CPU = "ZALMENEX-R03D_CPU"
    Public Const STR_FPGA = "ZALMENEX-R03D_FPGA"
    Public Const STR_ZALMENEX_R01D_RM_CPU = "ZALMENEX-R01D_RM"
    Public Const STR_CHANNEL_PLAN_HEAD = "Channel_Plan_"

    ''' <summary>
    ''' InitDefine stores this count in TargetInfo.intFileNum.
    ''' </summary>
    Public Const ZALMENEX_R01D_FILE_NUM = 4 ' xxx_cpu xxx_rm_cpu fpga(main) fpga(boot)

    ''' <summary>
    ''' These are the selectors for SubMsg, and each one is matched by one Case there. The codes
    ''' from 128 upward are the error texts, and SubMsg shows all of them with the Critical style.
    ''' </summary>
    Public Const MSG_GUI_VERSION = 0
    Public Const MSG_COMPLETE = 1
    Public Const MSG_APL_VERSION = 5
    Public Const MSG_GUI_DETAIL_VERSION = 10
    Public Const MSG_ERR_IPADDRESS = 128
    Public Const MSG_ERR_TARGET = 140
    Public Const MSG_ERR_UPDATE = 141
    Public Const MSG_ERR_BOOT = 142

    ''' <summary>
    ''' This is the last word of the first line of the detailed version box that SubMsg builds.
    ''' </summary>
    Public Const STR_UPDATER As String = "Updater"

    ''' <summary>
    ''' The range is inclusive: &amp;HFFFFF - &amp;H20000 + 1 = &amp;HE0000 = 917504 bytes. That is
    ''' 896 pages of MAIN_CPU_PAGE_SIZE (1024) bytes.
    ''' </summary>
    Public Const APL_START_ADDRESS As Long = &H20000         ' Application Start Address
    Public Const APL_END_ADDRESS As Long = &HFFFFF           ' Application End Address

    Public Const PACKET_KIND As Byte = &H1           ' Date Kind                                                                  


    '-----< TARGET >-------------------------------------------------------------
    Public Const TARGET_FPGA_CFG As Byte = &H1       ' for ZALMENEX-R03D FPGA Config Flash
    ''' <summary>
    ''' The target bytes are distinct, but the command bytes in each section below restart at
    ''' &amp;H0. So &amp;H1 means sector erase for the FPGA config flash, bulk erase for the remote
    ''' CPU flash and page write for the main CPU flash, and a command byte has to be read together
    ''' with its target byte.
    ''' </summary>
    Public Const TARGET_RM_FLASH As Byte = &H2           ' for ZALMENEX-R01D Remote CPU Flash
    Public Const TARGET_TEST As Byte = &H3          ' for Test Command
    Public Const TARGET_MAIN_CPU As Byte = &H5           ' for ZALMENEX-R01D Main CPU Flash

    '-----< ZALMENEX-R03D FPGA CFG Flash >---------------------------------------------
    Public Const CMD_CFG_FLASH_TYPE_READ As Byte = &H0
    Public Const CMD_CFG_FLASH_SECTOR_ERASE As Byte = &H1
    Public Const CMD_CFG_FLASH_BULK_ERASE As Byte = &H2
    Public Const CMD_CFG_FLASH_PAGE_PROGRAM As Byte = &H3
    Public Const CMD_CFG_FLASH_PAGE_READ As Byte = &H4


    '-----< ZALMENEX-R01D RM CPU Flash >-----------------------------------------------
    Public Const CMD_RM_CPU_TYPE_READ As Byte = &H0
    Public Const CMD_RM_FLASH_BULK_ERASE As Byte = &H1
    Public Const CMD_RM_FLASH_PAGE_PROGRAM As Byte = &H2
    Public Const CMD_RM_FLASH_PAGE_READ As Byte = &H3

    '-----< Test Command >--------------------------------------------------------
    Public Const CMD_TEST_READ_MAIN_CPU_VERSION As Byte = &H0
    Public Const CMD_TEST_READ_RM_CPU_VERSION As Byte = &H2
    Public Const CMD_TEST_READ_CPU_EEPROM_PAGE As Byte = &H3
    Public Const CMD_TEST_WRITE_CPU_EEPROM_PAGE As Byte = &H4
    Public Const CMD_TEST_READ_RX_EEPROM_PAGE As Byte = &H5
    Public Const CMD_TEST_WRITE_RX_EEPROM_PAGE As Byte = &H6

    '-----< ZALMENEX-R03D MAIN CPU Flash >---------------------------------------------
    ' Command
    Public Const CMD_MAIN_CPU_FLASH_SECTOR_ERASE As Byte = &H0
    Public Const CMD_MAIN_CPU_FLASH_PAGE_WRITE As Byte = &H1
    Public Const CMD_MAIN_CPU_FLASH_PAGE_READ As Byte = &H2
    Public Const CMD_MAIN_CPU_FLASH_WORD_WRITE As Byte = &H3
    Public Const CMD_MAIN_CPU_FLASH_WORD_READ As Byte = &H4
    Public Const CMD_MAIN_CPU_REBOOT_REQUEST As Byte = &H5
    Public Const CMD_MAIN_CPU_ENTER_SELF_PROGRAM As Byte = &H6
    Public Const CMD_MAIN_CPU_BOOT_VERSION_INFO As Byte = &H7
    Public Const CMD_MAIN_CPU_CFG_FLASH_SELECT As Byte = &H8

    Public Const CFG_FLASH_A As Byte = &H1
    Public Const CFG_FLASH_B As Byte = &H2

    ' Data
    Public Const START_SECTOR_AREA As Byte = &H20
    ''' <summary>
    ''' &amp;H20 and &amp;HFF equal bits 12 to 19 of APL_START_ADDRESS and APL_END_ADDRESS
    ''' (&amp;H20000 and &amp;HFFFFF). Sector numbers &amp;H0 to &amp;H1F give 32 values.
    ''' </summary>
    Public Const END_SECTOR_AREA As Byte = &HFF
    Public Const START_SECTOR_NUMBER As Byte = &H0
    Public Const END_SECTOR_NUMBER As Byte = &H1F


    '-----< Wait time >-----------------------------------------------------------
    Public Const WAIT_2SEC As Integer = 1
    ''' <summary>
    ''' In each WAIT_ constant the value is one less than the seconds in its name: WAIT_2SEC is 1
    ''' and WAIT_9SEC is 8. This value is what SoftWait receives; ConnectTarget passes WAIT_2SEC.
    ''' </summary>
    Public Const WAIT_3SEC As Integer = 2
    Public Const WAIT_5SEC As Integer = 4
    Public Const WAIT_6SEC As Integer = 5
    Public Const WAIT_9SEC As Integer = 8

    '-----< Ethernet >-----------------------------------------------------------
    Public Const TCP_SEND_TIMEOUT = 10000       ' Tic [ms]
    ''' <summary>
    ''' Both timeouts are 10000 ms, or 10 s. SendEthernetPacket sets them on the client before every
    ''' exchange, so a write or read that stalls longer throws, and the call returns False.
    ''' </summary>
    Public Const TCP_RCV_TIMEOUT = 10000        ' Tic [ms]

    '-----< Progress Bar >--------------------------------------------------------
    Public Const STYLE_BLOCKS As Integer = 1
    ''' <summary>
    ''' ControlBarStyleProgressBar maps these three codes to ProgressBarStyle values; any other code
    ''' leaves the style as it is.
    ''' </summary>
    Public Const STYLE_CONTINUOUTS As Integer = 2
    Public Const STYLE_MARQUEE As Integer = 3

    Public Enum E_CMD_RET As Short
        E_ACK = &H0
        E_NAK = &H1
        E_NG = &H2
    End Enum

    ''' <summary>
    ''' InitDefine sets six of the eight fields and leaves strBootVer and strAplVer as they are.
    ''' </summary>
    Public Structure T_TARGET_INFO
        Public strTarget As String
        Public strVersion As String
        Public strMainCpu As String
        Public strRmCpu As String
        Public strFpga As String
        Public intFileNum As Integer
        Public strBootVer As String
        Public strAplVer As String
    End Structure

    '-----< Update >--------------------------------------------------------
    Public Const VERIFY_MAIN_CPU As Short = &H0
    Public Const VERIFY_FPGA As Short = &H1
    Public Const VERIFY_RM_CPU As Short = &H2
    Public Const VERIFY_CH_PLAN As Short = &H3

    Public Const UPDATE_MSG_TYPE_MAIN_CPU As String = "MAIN CPU Update :"
    Public Const UPDATE_MSG_TYPE_FPGA_1 As String = "FPGA1 Update :"
    Public Const UPDATE_MSG_TYPE_FPGA_2 As String = "FPGA2 Update :"
    Public Const UPDATE_MSG_TYPE_RM_CPU As String = "Remote CPU Update :"
    Public Const UPDATE_MSG_TYPE_CH_PLAN As String = "Channel plan Update :"

    Public Const UPDATE_MSG_ERASE As String = "Erasing old data ..."
    Public Const UPDATE_MSG_WRITE As String = "Writing update data ..."
    Public Const UPDATE_MSG_READ As String = "Reading update data ..."
    Public Const UPDATE_MSG_VERIFY As String = "Verifying update data ..."
    Public Const UPDATE_MSG_ENTER_BOOT As String = "Entring to boot loader mode ..."
    Public Const UPDATE_MSG_RESET As String = "Now reseting  ..."
    Public Const UPDATE_MSG_TCP_CONECT As String = "Now TCP connecting ..."
    Public Const UPDATE_MSG_PREPARE_FPGA As String = "Now preparing for FPGA Update ..."

    '-----< Page size >-----------------------------------------------------------
    Public Const CFG_PAGE_SIZE As Integer = 256      ' [Byte]
    ''' <summary>
    ''' The config flash and remote CPU pages are 256 bytes and the RX EEPROM page is 32.
    ''' RX_EEPROM_PAGE_SIZE has no As clause, so its type comes from the literal (Integer).
    ''' </summary>
    Public Const RM_CPU_PAGE_SIZE As Integer = 256 ' [Byte]
    Public Const RX_EEPROM_PAGE_SIZE = 32             ' [Byte]


    '-----< Target Type >--------------------------------------------------------
    Public Const TYPE_MAIN_CPU As Short = &H0
    ''' <summary>
    ''' The TYPE_ codes are the type argument of ReadResource, which has a Case only for
    ''' TYPE_MAIN_CPU, TYPE_FPGA, TYPE_FPGA_2, TYPE_RM_CPU, TYPE_CH_PLAN_J_WL_WM_WH,
    ''' TYPE_CH_PLAN_J_WH_B_1_2G, TYPE_CH_PLAN_U1450, TYPE_CH_PLAN_CE2148 and TYPE_CH_PLAN_CN2935_W.
    ''' Every other code, such as TYPE_CH_PLAN_CE3338 (&amp;HA), makes it return False.
    ''' </summary>
    Public Const TYPE_FPGA As Short = &H2
    Public Const TYPE_RM_CPU As Short = &H3
    Public Const TYPE_FPGA_2 As Short = &H4
    Public Const TYPE_CH_PLAN_CE2127 As Short = &H1A
    Public Const TYPE_CH_PLAN_CE3338 As Short = &HA
    Public Const TYPE_CH_PLAN_CE4248 As Short = &HB
    Public Const TYPE_CH_PLAN_CE5157 As Short = &HC
    Public Const TYPE_CH_PLAN_CE6267 As Short = &HD
    Public Const TYPE_CH_PLAN_U1424 As Short = &HE
    Public Const TYPE_CH_PLAN_U3040 As Short = &HF
    Public Const TYPE_CH_PLAN_U4250 As Short = &H10
    Public Const TYPE_CH_PLAN_J1234B As Short = &H11
    Public Const TYPE_CH_PLAN_CN2935 As Short = &H13
    Public Const TYPE_CH_PLAN_J_WL_WM_WH As Short = &H14
    Public Const TYPE_CH_PLAN_J_WH_B_1_2G As Short = &H15
    Public Const TYPE_CH_PLAN_U1450 As Short = &H16
    Public Const TYPE_CH_PLAN_CE2148 As Short = &H17
    Public Const TYPE_CH_PLAN_CN2935_W As Short = &H18
    Public Const TYPE_CH_PLAN_U1438 As Short = &H19

    ''' <summary>
    ''' Destination of a device, as CheckDestination reads it. Each value is the TYPE_CH_PLAN_ code of
    ''' its channel plan, so WriteDestinationType can be handed to ReadResource.
    ''' </summary>
    Public Enum Destination_ID
        ''' <summary>
        ''' Of these thirteen destinations, only _DEST_W_2148, _DEST_W_1450, _DEST_WH and _DEST_WHG
        ''' carry a code that ReadResource loads. _DEST_2935 is &amp;H13 (TYPE_CH_PLAN_CN2935), not
        ''' the &amp;H18 that ReadResource handles, so it gets False like the rest.
        ''' </summary>
        _DEST_3338 = TYPE_CH_PLAN_CE3338
        _DEST_4248 = TYPE_CH_PLAN_CE4248
        _DEST_5157 = TYPE_CH_PLAN_CE5157
        _DEST_6267 = TYPE_CH_PLAN_CE6267
        _DEST_W_2148 = TYPE_CH_PLAN_CE2148
        _DEST_1424 = TYPE_CH_PLAN_U1424
        _DEST_3040 = TYPE_CH_PLAN_U3040
        _DEST_4250 = TYPE_CH_PLAN_U4250
        _DEST_W_1450 = TYPE_CH_PLAN_U1450
        _DEST_1234 = TYPE_CH_PLAN_J1234B
        _DEST_2935 = TYPE_CH_PLAN_CN2935
        _DEST_WH = TYPE_CH_PLAN_J_WL_WM_WH
        _DEST_WHG = TYPE_CH_PLAN_J_WH_B_1_2G
    End Enum

    '-----< Channel List  >------------------------------------------------------------
    Public Const CH_PLAN_CE21 As Short = &H31
    Public Const CH_PLAN_CE24 As Short = &H32
    Public Const CH_PLAN_CE27 As Short = &H33
    Public Const CH_PLAN_CE33 As Short = &H29
    Public Const CH_PLAN_CE36 As Short = &H2A
    Public Const CH_PLAN_CE38 As Short = &H2B
    Public Const CH_PLAN_CE42 As Short = &H25
    Public Const CH_PLAN_CE45 As Short = &H26
    Public Const CH_PLAN_CE48 As Short = &H27
    Public Const CH_PLAN_CE2148 As Short = &H35
    Public Const CH_PLAN_CE2151 As Short = &H3A
    Public Const CH_PLAN_CE51 As Short = &H2D
    Public Const CH_PLAN_CE54 As Short = &H2E
    Public Const CH_PLAN_CE57 As Short = &H2F
    Public Const CH_PLAN_CE62 As Short = &H21
    Public Const CH_PLAN_CE67 As Short = &H23

    Public Const CH_PLAN_U1416 As Short = &H19
    Public Const CH_PLAN_U1820 As Short = &H1A
    Public Const CH_PLAN_U2224 As Short = &H1B
    Public Const CH_PLAN_U3032 As Short = &H11
    Public Const CH_PLAN_U3436 As Short = &H12
    Public Const CH_PLAN_U3840 As Short = &H13
    Public Const CH_PLAN_U4244 As Short = &H14
    Public Const CH_PLAN_U4648 As Short = &H15
    Public Const CH_PLAN_U5052 As Short = &H16
    Public Const CH_PLAN_U1450 As Short = &H1E
    Public Const CH_PLAN_U1438 As Short = &H91

    ''' <summary>
    ''' J1 to J4 are each &amp;H40 plus a single bit (1, 2, 4, 8), so no two of them share a low
    ''' bit. JB (&amp;H3) lies outside that pattern.
    ''' </summary>
    Public Const CH_PLAN_J1 As Short = &H41
    Public Const CH_PLAN_J2 As Short = &H42
    Public Const CH_PLAN_J3 As Short = &H44
    Public Const CH_PLAN_J4 As Short = &H48
    Public Const CH_PLAN_JB As Short = &H3

    Public Const CH_PLAN_CN29 As Short = &H81
    Public Const CH_PLAN_CN32 As Short = &H82
    Public Const CH_PLAN_CN35 As Short = &H83
    Public Const CH_PLAN_CN2935_W As Short = &H85

    Public Const CH_PLAN_WL_WM_WH As Short = &H73
    Public Const CH_PLAN_WH_B_1_2G As Short = &H74
    Public Const CH_PLAN_WL_WM_WH_2 As Short = &H76


    '-----< Packet >-----------------------------------------------------------
    Public Const PACKET_KIND_R01DGUI_R01D As Byte = &H1
    Public Const PACKET_KIND_R01D_PRODUCTION As Byte = &H3
    Public Const PACKET_CH As Byte = &H0
    Public Const PACKET_READ As Byte = &H0            ' Read     
    Public Const PACKET_WRITE As Byte = &H1           ' Write    
    '-----< Command  >------------------------------------------------------------
    Public Const CMD_DETECT_DEVICE As Byte = &HA      ' Detect Device
    Public Const CMD_CONNECTION_REQUEST As Byte = &HB      ' Connection Request
    Public Const CMD_MAIN_CPU_VERSION As Byte = &H73     ' Main CPU Version
    Public Const CMD_REMOTE_CPU_VERSION As Byte = &H75     ' Remote CPU Version
    '-----< Check Sum >-----------------------------------------------------------
    Public Const DATA_DUMMY As Byte = &HFF           ' no data
    Public Const CHECK_SUM_DUMMY As Byte = &HAA           ' no data
    Public Const CHECK_SUM_SIZE As Byte = 2        ' [byte]
    '-----< Others  >--------------------------------------------------------
    Public Const FORM_TYPE_MAIN As Integer = &H0       ' Form Type
    ''' <summary>
    ''' After each failed ping, ConnectTarget compares its retry counter with this value. The
    ''' counter goes from 0 to 5 with a WAIT_2SEC pause at each step, so up to six pings are sent
    ''' before it gives up.
    ''' </summary>
    Public Const MAX_CONNECT_CNT As Integer = 5       ' Connect Count

    Public Structure T_DATA
        Public address As Long
        Public size As Integer
        Public data() As Byte
    End Structure

    Public Structure T_FILE_PATH
        Public mainCpu As String
        Public rmCpu As String
    End Structure

    '-----< Main CPU >------------------------------------------------------------
    Public Const MAIN_CPU_PAGE_SIZE As Integer = 1024     ' [Byte]

    '--- < Global > <--------------------------------------------------------------
    Public TargetInfo As T_TARGET_INFO
    ''' <summary>
    ''' SubMsg reads these three strings for MSG_APL_VERSION. Nothing in this module sets them, and
    ''' one that is still Nothing shows as blank text there.
    ''' </summary>
    Public PackageVersion As String       ' Embedded Package Version
    Public MainCpuVersion As String     ' ex.1.1
    Public RemoteCpuVersion As String     ' ex.1.1
    ''' <summary>
    ''' This starts at &amp;HFF (255), which matches no TYPE_ code, so ReadResource returns False
    ''' for it until a destination code is stored.
    ''' </summary>
    Public WriteDestinationType As Integer = &HFF

    ''' <summary>
    ''' Until this runs, TargetInfo's string fields are Nothing and intFileNum is 0. Running it
    ''' again only rewrites the same values.
    ''' </summary>
    Sub InitDefine()

        '--- < Target Info > <---------------------------------------------------------

        TargetInfo.strTarget = STR_TARGET
        TargetInfo.strVersion = STR_GUI_VERSION
        TargetInfo.strMainCpu = STR_ZALMENEX_R01D_MAIN_CPU
        TargetInfo.strFpga = STR_FPGA
        TargetInfo.strRmCpu = STR_ZALMENEX_R01D_RM_CPU
        TargetInfo.intFileNum = ZALMENEX_R01D_FILE_NUM
    End Sub
End Module
