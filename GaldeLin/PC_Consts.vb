''' <summary>
''' Device filter settings for HIDagent. StartHIDagent applies only the VID and PID values and their
''' match flags.
''' </summary>
Module PC_Consts

    'Set the VID & PID to match in a project. The user can also set their values in this file.
    '
    'NOTE: HIDagent only supports these three filters:
    '           Fixed values are:   Bus, Usage
    '           Static values are:  PID, VID, and Manufacture
    '           Wildcard values are:    Version, Produce, and Serial
    '
    'Once you compile the project, the vars set below should show up in the
    'PC_Intf_consts.vb file located in the DLL project.
    '
    'To reflect *any* changes in PC_Intf_consts that you make in the DLL project, 
    'you'll need to rebuild your app project and relaunch in order for new values
    'to show here in the client project.
    '
    'For searches based solely on PID and VID, the Mfr, Prod and Serial
    'fields should all show "N" for No.
    '
    'The manufacturer. used as part of the device retrieval into directory.
    'Change this string value per your requirements.
    'Set the name of the project. The name isn't used for anything, it's just for reference.

    ' *** HOST-READER COMM VARS ***

    Public Const HM_PROJECT_NAME As String = "WeldaRio Contact USB Reader"

    'The vendor ID (VID) of the HID device.
    Public Const MY_VID As Integer = &H4D8

    'Match ANY VID if MATCH_MY_VID is set to 0 or N.
    '
    'If set to 1 or Y, HIDagent will key on a VID of MY_VID.
    Public Const MATCH_MY_VID As Boolean = True


    'The product ID (PID) of the HID device.
    Public Const MY_PID As Integer = &HFECC

    'Match ANY PID if MATCH_MY_PID is set to 0 or N.
    '
    'If set to 1 or Y, HIDagent will key on a PID of MY_PID.
    Public Const MATCH_MY_PID As Boolean = True


    ''' <summary>
    ''' Ignored while MATCH_MY_MFR is False.
    ''' </summary>
    Public Const MY_MFR As String = "WeldaRio, Inc."

    'If set to 1 or Y, HIDagent will key only on those devices
    'with a Mfr name of MY_VENDOR.  If set to 0 or N, MY_VENDOR 
    'is ignored 
    Public Const MATCH_MY_MFR As Boolean = False


    Public Const MY_PROD As String = "WeldaRio Contact USB Reader"

    Public Const MATCH_MY_PROD As Boolean = False


    'The release version string of the HID device 
    Public Const MY_VER As Integer = 1

    Public Const MATCH_MY_VER As Boolean = False


    ' The device serial number. This could be a string if MATCH_MY_SER
    'is set to a “1” (or "Y")
    Public Const MY_SER As String = ""

    'If we're searching by a particular serial number, set this to "Y" which is the same as "1"
    'If not searching by serial number, set this to "N" which is the  same as "0"
    Public Const MATCH_MY_SER As Boolean = False

    ''' <summary>
    ''' 16 labels means indexes 0 to 15: primaries 0 to 14 plus index 15.
    ''' </summary>
    Public Const MaxLabelsConstContact As Integer = 16

    ''' <summary>
    ''' 255 labels means indexes 0 to 254, the top of the global-label scan.
    ''' </summary>
    Public Const MaxLabelsConstWireless As Integer = 255
    ''' <summary>
    ''' Block numbers 0 to 127 fit in the Byte sent with each data request.
    ''' </summary>
    Public Const MaxDataBlockConst As Integer = 128
End Module
