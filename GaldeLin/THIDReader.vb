' Talks to a vendor-defined HID device through an AxHIDagentX control by describing 17 report
' fields as TOneHidVar objects. Each field is keyed by report type, usage page, usage and
' identity. BindVars first checks the interface's vendor and product IDs. It then binds every
' field to the agent and records the report indices of two input reports (A and B) and two output
' reports (C and D), taking each from one field that belongs to it. Read methods select a report,
' read and unpack it, then copy array fields into public arrays. Send methods set field values and
' then pack and send the report. BindVars must run before any read or write, and HidClosed clears
' the indices of reports whose fields lose their handle.
Imports System.Runtime.InteropServices

Friend Class THIDReader
    Private mlClassDebugID As Integer

#Region "Constants"
    ''' <summary>
    ''' Number of fields registered in Variable; every scan runs from 0 to NUM_OF_VARS - 1, so slots
    ''' 0 through 16 are the ones in use.
    ''' </summary>
    Private Const NUM_OF_VARS As Short = 17

    'NumBytes, no. of bytes that passed the reader's checksum
    Private Const NUMBYTES_NAME As String = "NumBytes"
    ''' <summary>
    ''' Each field is defined by a report type (0 is input and 1 is output, matching the cases in
    ''' UnBindRpt), a usage page, a usage, an identity and a name, all passed in that order to
    ''' DoCreate.
    ''' </summary>
    Private Const NUMBYTES_USG_PG As Integer = &HFF01 'Usage Page Number, vendor defined
    Private Const NUMBYTES_USG As Integer = &H4
    Private Const NUMBYTES_RPT_TYPE As Short = &H0 'Input Report
    Private Const NUMBYTES_IDENTITY As Short = &H1

    'ReceivedBlockID, Block ID received from the reader
    Private Const RECEIVEDBLOCKID_NAME As String = "ReceivedBlockID"
    Private Const RECEIVEDBLOCKID_USG_PG As Integer = &HFF00 'Usage Page Number, vendor defined
    Private Const RECEIVEDBLOCKID_USG As Integer = &H3
    Private Const RECEIVEDBLOCKID_RPT_TYPE As Short = &H0 'Input Report
    Private Const RECEIVEDBLOCKID_IDENTITY As Short = &H1

    'ReceivedLabelID, Label ID received from the reader
    Private Const RECEIVEDLABELID_NAME As String = "ReceivedLabelID"
    Private Const RECEIVEDLABELID_USG_PG As Integer = &HFF00 'Usage Page Number, vendor defined
    Private Const RECEIVEDLABELID_USG As Integer = &H2
    Private Const RECEIVEDLABELID_RPT_TYPE As Short = &H0 'Input Report
    Private Const RECEIVEDLABELID_IDENTITY As Short = &H1

    'LabelChecksum, Checksum received from the reader
    Private Const LABELCHECKSUM_NAME As String = "LabelChecksum"
    Private Const LABELCHECKSUM_USG_PG As Integer = &HFF00 'Usage Page Number, vendor defined
    Private Const LABELCHECKSUM_USG As Integer = &H4
    Private Const LABELCHECKSUM_RPT_TYPE As Short = &H0 'Input Report
    Private Const LABELCHECKSUM_IDENTITY As Short = &H1

    'ReaderChecksum, blocked checksum computed by the reader
    Private Const READERCHECKSUM_NAME As String = "ReaderChecksum"
    Private Const READERCHECKSUM_USG_PG As Integer = &HFF00 'Usage Page Number, vendor defined
    Private Const READERCHECKSUM_USG As Integer = &H5
    Private Const READERCHECKSUM_RPT_TYPE As Short = &H0 'Input Report
    Private Const READERCHECKSUM_IDENTITY As Short = &H1

    'RequestedLabelID, Label ID for data request
    Private Const REQUESTEDLABELID_NAME As String = "RequestedLabelID"
    Private Const REQUESTEDLABELID_USG_PG As Integer = &HFF00 'Usage Page Number, vendor defined
    Private Const REQUESTEDLABELID_USG As Integer = &H7
    Private Const REQUESTEDLABELID_RPT_TYPE As Short = &H1 'Output Report
    Private Const REQUESTEDLABELID_IDENTITY As Short = &H1

    'RequestedBlockID, Block ID for data request
    Private Const REQUESTEDBLOCKID_NAME As String = "RequestedBlockID"
    Private Const REQUESTEDBLOCKID_USG_PG As Integer = &HFF00 'Usage Page Number, vendor defined
    Private Const REQUESTEDBLOCKID_USG As Integer = &H8
    Private Const REQUESTEDBLOCKID_RPT_TYPE As Short = &H1 'Output Report
    Private Const REQUESTEDBLOCKID_IDENTITY As Short = &H1

    'LabelID, Label ID for the inserted label
    Private Const LABELID_NAME As String = "LabelID"
    Private Const LABELID_USG_PG As Integer = &HFF01 'Usage Page Number, vendor defined
    Private Const LABELID_USG As Integer = &H2
    Private Const LABELID_RPT_TYPE As Short = &H0 'Input Report
    Private Const LABELID_IDENTITY As Short = &H1

    'NumBlocks, number of blocks in the label
    Private Const NUMBLOCKS_NAME As String = "NumBlocks"
    Private Const NUMBLOCKS_USG_PG As Integer = &HFF01 'Usage Page Number, vendor defined
    Private Const NUMBLOCKS_USG As Integer = &H5
    Private Const NUMBLOCKS_RPT_TYPE As Short = &H0 'Input Report
    Private Const NUMBLOCKS_IDENTITY As Short = &H1

    'StatusRequestLabelID, Label ID with which the next request is associated
    Private Const STATUSREQUESTLABELID_NAME As String = "StatusRequestLabelID"
    Private Const STATUSREQUESTLABELID_USG_PG As Integer = &HFF00 'Usage Page Number, vendor defined
    Private Const STATUSREQUESTLABELID_USG As Integer = &H11
    Private Const STATUSREQUESTLABELID_RPT_TYPE As Short = &H1 'Output Report
    Private Const STATUSREQUESTLABELID_IDENTITY As Short = &H1

    'ChecksumStatus, Checksum status of data on the label
    Private Const CHECKSUMSTATUS_NAME As String = "ChecksumStatus"
    Private Const CHECKSUMSTATUS_USG_PG As Integer = &HFF01 'Usage Page Number, vendor defined
    Private Const CHECKSUMSTATUS_USG As Integer = &H6
    Private Const CHECKSUMSTATUS_RPT_TYPE As Short = &H0 'Input Report
    Private Const CHECKSUMSTATUS_IDENTITY As Short = &H1

    'LabelIDStatus, Label ID status
    Private Const LABELIDSTATUS_NAME As String = "LabelIDStatus"
    Private Const LABELIDSTATUS_USG_PG As Integer = &HFF01 'Usage Page Number, vendor defined
    Private Const LABELIDSTATUS_USG As Integer = &H7
    Private Const LABELIDSTATUS_RPT_TYPE As Short = &H0 'Input Report
    Private Const LABELIDSTATUS_IDENTITY As Short = &H1

    'StatusRequest, Status request
    Private Const STATUSREQUEST_NAME As String = "StatusRequest"
    Private Const STATUSREQUEST_USG_PG As Integer = &HFF00 'Usage Page Number, vendor defined
    Private Const STATUSREQUEST_USG As Integer = &HF
    Private Const STATUSREQUEST_RPT_TYPE As Short = &H1 'Output Report
    Private Const STATUSREQUEST_IDENTITY As Short = &H1

    'EraseRequest, Erase Request
    Private Const ERASEREQUEST_NAME As String = "EraseRequest"
    Private Const ERASEREQUEST_USG_PG As Integer = &HFF00 'Usage Page Number, vendor defined
    Private Const ERASEREQUEST_USG As Integer = &H10
    Private Const ERASEREQUEST_RPT_TYPE As Short = &H1 'Output Report
    Private Const ERASEREQUEST_IDENTITY As Short = &H1

    'FirmwareUpgradeRequest, Firmware Upgrade Request
    Private Const FIRMWAREUPGRADEREQUEST_NAME As String = "FirmwareUpgradeRequest"
    Private Const FIRMWAREUPGRADEREQUEST_USG_PG As Integer = &HFF00 'Usage Page Number, vendor defined
    Private Const FIRMWAREUPGRADEREQUEST_USG As Integer = &H13
    Private Const FIRMWAREUPGRADEREQUEST_RPT_TYPE As Short = &H1 'Output Report
    Private Const FIRMWAREUPGRADEREQUEST_IDENTITY As Short = &H1

    'ReceivedData, Received Data
    Private Const RECEIVEDDATA_REPORT_COUNT As Short = &H3E
    Private Const RECEIVEDDATA_NAME As String = "ReceivedData'"
    ''' <summary>
    ''' ReceivedData is an array field of RECEIVEDDATA_REPORT_COUNT (62) values, which ReadInputRptB
    ''' copies into ReceivedData_Array.
    ''' </summary>
    Private Const RECEIVEDDATA_USG_PG As Integer = &HFF00 'Usage Page Number, vendor defined
    Private Const RECEIVEDDATA_USG As Integer = &H6
    Private Const RECEIVEDDATA_RPT_TYPE As Short = &H0 'Input Report
    Private Const RECEIVEDDATA_IDENTITY As Short = &H1

    'SerialNumber, Serial Number
    Private Const SERIALNUMBER_REPORT_COUNT As Short = &HA
    Private Const SERIALNUMBER_NAME As String = "SerialNumber'"
    ''' <summary>
    ''' SerialNumber is an array field of SERIALNUMBER_REPORT_COUNT (10) values, which ReadInputRptA
    ''' copies into SerialNumber_Array.
    ''' </summary>
    Private Const SERIALNUMBER_USG_PG As Integer = &HFF01 'Usage Page Number, vendor defined
    Private Const SERIALNUMBER_USG As Integer = &H3
    Private Const SERIALNUMBER_RPT_TYPE As Short = &H0 'Input Report
    Private Const SERIALNUMBER_IDENTITY As Short = &H1

#End Region

#Region "Events"
    ''' <summary>
    ''' Raised only through TriggerReportArrivalEvent, which passes this object with the
    ''' interface-relative and overall report indices.
    ''' </summary>
    Public Event OnReportArrival(ByRef Sender As Object, ByRef RptIndexInIntf As Integer, ByRef AllRptIndex As Integer)
    Public Event OnCloseHidInterface(ByRef Sender As Object, ByRef NumStillOpen As Integer, ByRef IntfName As String, ByRef AHidHandle As Integer)

#End Region

    ''' <summary>
    ''' Set to True by BindVars and back to False by Shutdown.
    ''' </summary>
    Private FIsStarted As Boolean
    ''' <summary>
    ''' Assigned in BindVars; every report read and write goes through it, so BindVars has to run
    ''' before those methods reach the agent.
    ''' </summary>
    Private HIDagent As AxHIDagentXControl1.AxHIDagentX
    ''' <summary>
    ''' Stays 0 until BindAllVars binds the first field whose identity is not 3; UnboundVarCount and
    ''' VariableCount then count only fields of this identity or of identity 3.
    ''' </summary>
    Private FDeviceIdentity As Integer

    ''' <summary>
    ''' Packed version word, read from the agent only when BindVars finds no unbound fields;
    ''' GetDeviceVersion splits it into four parts.
    ''' </summary>
    Private m_nReaderVersion As Integer

#Region "Class initialization and termination"
    ''' <summary>
    ''' The four report indices start at -1, which the read and write methods treat as "no report",
    ''' so they return False until BindAllReports sets them. Each field is created from its
    ''' constants and stored at a fixed slot in Variable. That slot order is the order in which
    ''' FindVar and HasHandle scan and stop.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        FIsStarted = False
        FDeviceIdentity = 0
        FInputRptA_Index = -1
        FInputRptB_Index = -1
        FOutputRptC_Index = -1
        FOutputRptD_Index = -1

        FNumBytes.DoCreate(NUMBYTES_RPT_TYPE, NUMBYTES_USG_PG, NUMBYTES_USG, NUMBYTES_IDENTITY, NUMBYTES_NAME)
        Variable(0) = FNumBytes

        FReceivedBlockID.DoCreate(RECEIVEDBLOCKID_RPT_TYPE, RECEIVEDBLOCKID_USG_PG, RECEIVEDBLOCKID_USG, RECEIVEDBLOCKID_IDENTITY, RECEIVEDBLOCKID_NAME)
        Variable(1) = FReceivedBlockID

        FReceivedLabelID.DoCreate(RECEIVEDLABELID_RPT_TYPE, RECEIVEDLABELID_USG_PG, RECEIVEDLABELID_USG, RECEIVEDLABELID_IDENTITY, RECEIVEDLABELID_NAME)
        Variable(2) = FReceivedLabelID

        FLabelChecksum.DoCreate(LABELCHECKSUM_RPT_TYPE, LABELCHECKSUM_USG_PG, LABELCHECKSUM_USG, LABELCHECKSUM_IDENTITY, LABELCHECKSUM_NAME)
        Variable(3) = FLabelChecksum

        FReaderChecksum.DoCreate(READERCHECKSUM_RPT_TYPE, READERCHECKSUM_USG_PG, READERCHECKSUM_USG, READERCHECKSUM_IDENTITY, READERCHECKSUM_NAME)
        Variable(4) = FReaderChecksum

        FReceivedData.DoCreate(RECEIVEDDATA_RPT_TYPE, RECEIVEDDATA_USG_PG, RECEIVEDDATA_USG, RECEIVEDDATA_IDENTITY, RECEIVEDDATA_NAME)
        Variable(5) = FReceivedData

        FRequestedLabelID.DoCreate(REQUESTEDLABELID_RPT_TYPE, REQUESTEDLABELID_USG_PG, REQUESTEDLABELID_USG, REQUESTEDLABELID_IDENTITY, REQUESTEDLABELID_NAME)
        Variable(6) = FRequestedLabelID

        FRequestedBlockID.DoCreate(REQUESTEDBLOCKID_RPT_TYPE, REQUESTEDBLOCKID_USG_PG, REQUESTEDBLOCKID_USG, REQUESTEDBLOCKID_IDENTITY, REQUESTEDBLOCKID_NAME)
        Variable(7) = FRequestedBlockID

        FLabelID.DoCreate(LABELID_RPT_TYPE, LABELID_USG_PG, LABELID_USG, LABELID_IDENTITY, LABELID_NAME)
        Variable(8) = FLabelID

        FSerialNumber.DoCreate(SERIALNUMBER_RPT_TYPE, SERIALNUMBER_USG_PG, SERIALNUMBER_USG, SERIALNUMBER_IDENTITY, SERIALNUMBER_NAME)
        Variable(9) = FSerialNumber

        FNumBlocks.DoCreate(NUMBLOCKS_RPT_TYPE, NUMBLOCKS_USG_PG, NUMBLOCKS_USG, NUMBLOCKS_IDENTITY, NUMBLOCKS_NAME)
        Variable(10) = FNumBlocks

        FStatusRequestLabelID.DoCreate(STATUSREQUESTLABELID_RPT_TYPE, STATUSREQUESTLABELID_USG_PG, STATUSREQUESTLABELID_USG, STATUSREQUESTLABELID_IDENTITY, STATUSREQUESTLABELID_NAME)
        Variable(11) = FStatusRequestLabelID

        FChecksumStatus.DoCreate(CHECKSUMSTATUS_RPT_TYPE, CHECKSUMSTATUS_USG_PG, CHECKSUMSTATUS_USG, CHECKSUMSTATUS_IDENTITY, CHECKSUMSTATUS_NAME)
        Variable(12) = FChecksumStatus

        FLabelIDStatus.DoCreate(LABELIDSTATUS_RPT_TYPE, LABELIDSTATUS_USG_PG, LABELIDSTATUS_USG, LABELIDSTATUS_IDENTITY, LABELIDSTATUS_NAME)
        Variable(13) = FLabelIDStatus

        FStatusRequest.DoCreate(STATUSREQUEST_RPT_TYPE, STATUSREQUEST_USG_PG, STATUSREQUEST_USG, STATUSREQUEST_IDENTITY, STATUSREQUEST_NAME)
        Variable(14) = FStatusRequest

        FEraseRequest.DoCreate(ERASEREQUEST_RPT_TYPE, ERASEREQUEST_USG_PG, ERASEREQUEST_USG, ERASEREQUEST_IDENTITY, ERASEREQUEST_NAME)
        Variable(15) = FEraseRequest

        FFirmwareUpgradeRequest.DoCreate(FIRMWAREUPGRADEREQUEST_RPT_TYPE, FIRMWAREUPGRADEREQUEST_USG_PG, FIRMWAREUPGRADEREQUEST_USG, FIRMWAREUPGRADEREQUEST_IDENTITY, FIRMWAREUPGRADEREQUEST_NAME)
        Variable(16) = FFirmwareUpgradeRequest
        ' Takes a per-instance ID from the shared generator so that debug output can tell
        ' instances apart.
        mlClassDebugID = modClassIDGenerator.GetNextClassDebugID()

    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()

    End Sub

    Private Sub Class_Terminate_Renamed()

    End Sub

    ''' <summary>
    ''' Runs the terminate routine before the base finalizer; that routine does nothing here.
    ''' </summary>
    Protected Overrides Sub Finalize()
        Class_Terminate_Renamed()
        MyBase.Finalize()
    End Sub

    ' Used by the framework to obtain the debug ID of this object
    ReadOnly Property ClassDebugID() As Object
        Get
            Return mlClassDebugID
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Handles the close of an agent interface by scanning every field for the closed handle.
    ''' UnBindRpt runs before UnBind so that it still sees the report index the field was bound to.
    ''' Because fields in the same report share that index, losing any one of them disables the
    ''' whole report.
    ''' </summary>
    Public Sub HidClosed(ByRef Sender As Object, ByRef NumStillOpen As Integer, ByRef AName As String, ByRef AHidHandle As Integer)
        Dim i As Short
        Dim lOneVar As TOneHidVar

        For i = 0 To NUM_OF_VARS - 1
            lOneVar = Variable(i)
            If lOneVar.HidHandle() = AHidHandle Then
                UnBindRpt(lOneVar)
                lOneVar.UnBind()
            End If
        Next i

    End Sub

    Public Sub HidRptArrived(ByRef Sender As Object, ByRef RptIndexInIntf As Integer, ByRef AllRptIndex As Integer)

    End Sub

    ''' <summary>
    ''' Forwards a report arrival to this object's subscribers through OnReportArrival.
    ''' </summary>
    Private Sub TriggerReportArrivalEvent(ByRef RptIndexInIntf As Integer, ByRef AllRptIndex As Integer)
        RaiseEvent OnReportArrival(Me, RptIndexInIntf, AllRptIndex) 'report to the next level.

    End Sub

    Private Sub TriggerCloseHidInterfaceEvent(ByRef NumStillOpen As Integer, ByRef AName As String, ByRef HidHandle As Integer)
    End Sub

    ''' <summary>
    ''' Returns -1 when the last opened interface is not the expected device. Otherwise it returns
    ''' the number of fields still unbound after BindAllVars; for example, 15 of 17 bound gives 2.
    ''' Report indices are always refreshed after binding. The version is read only when
    ''' UnboundVarCount reports nothing left to bind.
    ''' </summary>
    Public Function BindVars(ByRef AHIDagent As Object) As Integer

        FIsStarted = True
        HIDagent = CType(AHIDagent, AxHIDagentXControl1.AxHIDagentX)

        ''Move the current pointer of the array to the last element,
        HIDagent.SelectOpenedIntf(HIDagent.OpenedIntfCount() - 1)

        BindVars = -1
        If DeviceIsMatched() Then
            BindVars = BindAllVars()
            BindAllReports()

            If UnboundVarCount() = 0 Then
                m_nReaderVersion = HIDagent.CurrentIntf_Version()
            End If
        End If

    End Function

    ''' <summary>
    ''' Unbinds every field and clears its report index, then binds again against the agent stored
    ''' by BindVars. BindVars must therefore have run first, and this path repeats no VID/PID check.
    ''' FDeviceIdentity is not reset, so the identity found by the first bind stays in force. It
    ''' returns the unbound count from BindAllVars.
    ''' </summary>
    Public Function ReBind(ByRef AHIDagent As Object) As Integer
        Dim lOneVar As TOneHidVar
        Dim i As Integer

        For i = 0 To NUM_OF_VARS - 1
            lOneVar = Variable(i)
            UnBindRpt(lOneVar)
            lOneVar.UnBind()
        Next i

        ReBind = BindAllVars()
        BindAllReports()

        BindEvents()
    End Function

    Public Sub BindEvents()

    End Sub

    ''' <summary>
    ''' Only clears the started flag; the agent reference, bindings and report indices are left as
    ''' they are.
    ''' </summary>
    Public Sub Shutdown()

        If FIsStarted Then
            FIsStarted = False
        End If
    End Sub

    ''' <summary>
    ''' Splits the version word into four nibbles, most significant first; for example, &amp;H1234
    ''' gives major 1, minor 2, build 3 and beta build 4. Major is not masked, so any bits above bit
    ''' 15 also shift into it. CByte throws OverflowException if the shifted result exceeds 255.
    ''' Before a complete bind the word is 0, and every part comes out 0.
    ''' </summary>
    Public Sub GetDeviceVersion(ByRef major As Byte, ByRef minor As Byte, ByRef build As Byte, ByRef betaBuild As Byte)
        major = CByte((m_nReaderVersion >> 12))
        minor = CByte(((m_nReaderVersion >> 8) And &HF))
        build = CByte(((m_nReaderVersion >> 4) And &HF))
        betaBuild = CByte((m_nReaderVersion And &HF))
    End Sub

    ''' <summary>
    ''' Reads input report A and returns its success. On failure the ByRef outputs are not assigned,
    ''' so they keep whatever the caller passed in.
    ''' </summary>
    Public Function GetDeviceStatus(ByRef labelID As Byte, ByRef inUse As Boolean, ByRef serialNumber As String, ByRef numBytes As Integer, ByRef numBlocks As Integer, ByRef checkSumStatus As Boolean) As Boolean

        GetDeviceStatus = ReadInputRptA()
        If GetDeviceStatus Then
            labelID = CByte(Me.LabelID.UnScaledValue())

            ' Any nonzero status value counts as in use.
            inUse = (LabelIDStatus.UnScaledValue() <> 0)
            If inUse Then
                Try                 ' try to assign element from array
                    ' Builds a six-character serial from elements 3 through 8 of the ten copied
                    ' values, each turned into one character. If any exception occurs, for example
                    ' ChrW getting a value outside its accepted range, the serial becomes "000000"
                    ' and the remaining fields are still filled.
                    serialNumber = ChrW(SerialNumber_Array(3)) & ChrW(SerialNumber_Array(4)) & ChrW(SerialNumber_Array(5)) & ChrW(SerialNumber_Array(6)) & ChrW(SerialNumber_Array(7)) & ChrW(SerialNumber_Array(8))
                Catch ex As Exception
                    'gets execute in case array is out of range
                    serialNumber = "000000"
                End Try
                numBytes = Me.NumBytes.UnScaledValue()
                numBlocks = Me.NumBlocks.UnScaledValue()
                checkSumStatus = (Me.ChecksumStatus.UnScaledValue() <> 0)
            Else
                ' When the label is not in use, labelID has still been set, but the serial is
                ' blank and the counts and checksum flag are zeroed.
                serialNumber = ""
                numBytes = 0
                numBlocks = 0
                checkSumStatus = False
            End If
        End If
        Return GetDeviceStatus
    End Function

    Public Function ReadInputRptA() As Boolean
        'Read Input Report A to get labelID, inuse, serialNumber, numBytes, numBlocks, checkSumStatus
        Dim Index As Integer
        Dim ret As Boolean
        ret = False
        ' An index of -1 means report A was never bound or was cleared by UnBindRpt; the agent is
        ' not touched and False is returned.
        If FInputRptA_Index >= 0 Then
            HIDagent.SetCurrentRptNum(FInputRptA_Index)
            ret = HIDagent.ReadAndUnpackRpt()

            ' The serial values are copied out of the agent whether or not the read succeeded, so
            ' callers go by the return value.
            HIDagent.SetCurrentVarNum(FSerialNumber_Index)
            ' Selects the SerialNumber field by the agent index that BindAllVars recorded (0 if
            ' none was found) and copies its 10 values one by one.
            For Index = 0 To SERIALNUMBER_REPORT_COUNT - 1
                SerialNumber_Array(Index) = HIDagent.GetCurrentVar_ValArray(Index)
            Next
        End If
        ReadInputRptA = ret
    End Function

    ''' <summary>
    ''' Reads input report B; on success it fills the IDs and checksums, each narrowed to Byte with
    ''' CByte, which throws if a value exceeds 255. On failure the outputs are left unassigned.
    ''' </summary>
    Public Function GetData(ByRef labelID As Byte, ByRef blockID As Byte, ByRef labelChecksum As Byte, ByRef readerchecksum As Byte, ByRef data() As Integer) As Boolean

        GetData = ReadInputRptB()
        If GetData Then
            labelID = CByte(ReceivedLabelID.UnScaledValue())
            blockID = CByte(ReceivedBlockID.UnScaledValue())
            labelChecksum = CByte(Me.LabelChecksum.UnScaledValue())
            readerchecksum = CByte(Me.ReaderChecksum.UnScaledValue())
            ' Hands out a reference to the class's own array rather than a copy, so the next
            ' ReadInputRptB overwrites the values the caller holds.
            data = ReceivedData_Array
        End If
    End Function

    ''' <summary>
    ''' Same pattern as ReadInputRptA, for the report whose index BindAllReports took from
    ''' ReaderChecksum. It copies the 62 ReceivedData values after the read whether or not the read
    ''' succeeded.
    ''' </summary>
    Public Function ReadInputRptB() As Boolean
        Dim Index As Integer
        Dim ret As Boolean
        ret = False
        If FInputRptB_Index >= 0 Then
            HIDagent.SetCurrentRptNum(FInputRptB_Index)
            ret = HIDagent.ReadAndUnpackRpt()

            HIDagent.SetCurrentVarNum(FReceivedData_Index)
            For Index = 0 To RECEIVEDDATA_REPORT_COUNT - 1
                ReceivedData_Array(Index) = HIDagent.GetCurrentVar_ValArray(Index)
            Next
        End If
        ReadInputRptB = ret
    End Function

    ''' <summary>
    ''' Stores both requested IDs in their fields and then sends report C. BindAllReports takes
    ''' report C's index from RequestedBlockID, so both fields are expected to be packed into that
    ''' report.
    ''' </summary>
    Public Function SendDataRequest(ByVal labelID As Byte, ByVal blockID As Byte) As Boolean
        RequestedLabelID.UnScaledValue() = labelID
        RequestedBlockID.UnScaledValue() = blockID
        SendDataRequest = WriteOutputRptC()
    End Function

    ''' <summary>
    ''' Returns False without sending when report C has no index; otherwise the agent packs the
    ''' current field values and sends them.
    ''' </summary>
    Public Function WriteOutputRptC() As Boolean
        Dim ret As Boolean
        ret = False
        If FOutputRptC_Index >= 0 Then
            HIDagent.SetCurrentRptNum(FOutputRptC_Index)
            ret = HIDagent.PackAndSendRpt()
        End If
        WriteOutputRptC = ret
    End Function

    ''' <summary>
    ''' Sets four output fields in the order erase, status, label ID, firmware upgrade, and sends
    ''' report D only when all four read back as requested. Each field is written until its
    ''' read-back matches. The fifth write returns False without checking it again. Fields that were
    ''' already set keep their new values even when a later one fails.
    ''' </summary>
    Public Function SendStatusRequest(ByVal statusRequestValue As Boolean, ByVal labelId As Byte, ByVal eraseRequestValue As Boolean, ByVal fwUpgradeRequestValue As Boolean) As Boolean

        'Set Erase Request value
        Dim eraseReq, statusReq, fwUpReq As Integer
        Dim retry As Integer
        ' The Boolean arguments become 1 or 0 because the loops below compare them against the
        ' fields' integer values.
        If eraseRequestValue Then
            eraseReq = &H1
        Else
            eraseReq = &H0
        End If

        'Set status request value
        If statusRequestValue Then
            statusReq = &H1
        Else
            statusReq = &H0
        End If

        'Set Firmware Upgrade Request value
        If fwUpgradeRequestValue Then
            fwUpReq = &H1
        Else
            fwUpReq = &H0
        End If

        'Set Erase Request value
        retry = 0
        Do While EraseRequest.UnScaledValue() <> eraseReq
            EraseRequest.UnScaledValue() = eraseReq
            retry = retry + 1
            If retry > 4 Then
                Return False
            End If

        Loop

        'Set status request value
        retry = 0
        Do While StatusRequest.UnScaledValue() <> statusReq
            StatusRequest.UnScaledValue() = statusReq
            retry = retry + 1
            If retry > 4 Then
                Return False
            End If
        Loop

        'Set label Id to status request
        retry = 0
        Do While StatusRequestLabelID.UnScaledValue() <> labelId
            StatusRequestLabelID.UnScaledValue() = labelId
            retry = retry + 1
            If retry > 4 Then
                Return False
            End If
        Loop
        'Set Firmware Upgrade Request value
        retry = 0
        Do While FirmwareUpgradeRequest.UnScaledValue() <> fwUpReq
            FirmwareUpgradeRequest.UnScaledValue() = fwUpReq
            retry = retry + 1
            If retry > 4 Then
                Return False
            End If
        Loop
        Return WriteOutputRptD()
    End Function

    ''' <summary>
    ''' Report D's index comes from StatusRequestLabelID in BindAllReports; with no index, nothing
    ''' is sent and False is returned.
    ''' </summary>
    Public Function WriteOutputRptD() As Boolean
        Dim ret As Boolean
        ret = False
        If FOutputRptD_Index >= 0 Then
            HIDagent.SetCurrentRptNum(FOutputRptD_Index)
            ret = HIDagent.PackAndSendRpt()
        End If
        WriteOutputRptD = ret
    End Function

    ''' <summary>
    ''' VB's And does not short-circuit, so report B is still read after report A fails; the result
    ''' is True only when both reads succeed.
    ''' </summary>
    Public Function ReadAllReports() As Boolean
        Dim ret As Boolean

        ret = True
        ret = ret And ReadInputRptA()
        ret = ret And ReadInputRptB()
        ReadAllReports = ret
    End Function

    ''' <summary>
    ''' Both reports are always sent, for the same non-short-circuit reason; True only if both sends
    ''' succeed.
    ''' </summary>
    Public Function WriteAllReports() As Boolean
        Dim ret As Boolean
        ret = True
        ret = ret And WriteOutputRptC()
        ret = ret And WriteOutputRptD()
        WriteAllReports = ret
    End Function

    ''' <summary>
    ''' Starts at 17 and subtracts each field that is bound or that belongs to another identity,
    ''' meaning neither FDeviceIdentity nor 3. With device identity 1 and 15 of the 17 fields bound,
    ''' the result is 2. While FDeviceIdentity is still 0, every field here (identity 1) is excluded
    ''' and the result is 0. Any exception, such as a field slot holding Nothing, yields 17.
    ''' </summary>
    Public Function UnboundVarCount() As Integer
        Dim i As Short

        Try
            UnboundVarCount = NUM_OF_VARS
            For i = 0 To NUM_OF_VARS - 1
                If (Variable(i).IsBound() Or (Variable(i).VarIdentity <> FDeviceIdentity And Variable(i).VarIdentity <> 3)) Then

                    UnboundVarCount = UnboundVarCount - 1
                End If
            Next i
        Catch ex As Exception
            UnboundVarCount = NUM_OF_VARS
        End Try
        Return UnboundVarCount
    End Function

    ''' <summary>
    ''' Counts the fields that belong to the device identity or to identity 3, regardless of whether
    ''' they are bound; IsAllUnbound compares this total with UnboundVarCount.
    ''' </summary>
    Public Function VariableCount() As Integer
        Dim i As Short

        VariableCount = NUM_OF_VARS
        For i = 0 To NUM_OF_VARS - 1
            If (Variable(i).VarIdentity() <> DeviceIdentity And Variable(i).VarIdentity() <> 3) Then

                VariableCount = VariableCount - 1
            End If
        Next i
    End Function

    ''' <summary>
    ''' Linear search for the field whose agent variable index equals AVarIndex. It stops at the
    ''' first match and returns Nothing when no slot matches. The Do body runs at least once, so
    ''' slot 0 is always examined.
    ''' </summary>
    Private Function FindVar(ByRef AVarIndex As Integer) As TOneHidVar
        Dim i As Short
        Dim lOneVar As TOneHidVar
        Dim bolFound As Boolean

        FindVar = Nothing

        i = 0
        bolFound = False
        Do
            lOneVar = Variable(i)
            If (AVarIndex = lOneVar.VarIndex()) Then
                bolFound = True
                FindVar = lOneVar
            End If
            i = i + 1
        Loop While Not bolFound And i < NUM_OF_VARS

    End Function

    Private Function DeviceIsMatched() As Boolean
        On Error GoTo ErrorHandler

        ' The current interface must report vendor ID MY_VID and product ID MY_PID; any other
        ' device leaves BindVars returning -1. An error while querying raises error 9999 instead
        ' of returning False.
        DeviceIsMatched = (MY_VID = HIDagent.CurrentIntf_VID()) AndAlso _
            (MY_PID = HIDagent.CurrentIntf_PID())

        Exit Function
ErrorHandler:
        Call RaiseError(9999, "THIDReader:DeviceIsMatched Method")
    End Function

    ''' <summary>
    ''' True when every counted field is unbound; for example, 17 counted and 17 unbound gives True,
    ''' and 17 counted with 2 unbound gives False.
    ''' </summary>
    Public Function IsAllUnbound() As Boolean
        IsAllUnbound = (VariableCount() = UnboundVarCount())
    End Function

    ''' <summary>
    ''' True as soon as any field's handle equals AHidHandle, checking slots in order and stopping
    ''' there; False after all 17 slots fail to match.
    ''' </summary>
    Public Function HasHandle(ByRef AHidHandle As Integer) As Boolean
        Dim lOneVar As TOneHidVar
        Dim i As Short

        i = 0
        HasHandle = False
        Do
            lOneVar = Variable(i)
            HasHandle = (lOneVar.HidHandle = AHidHandle)
            i = i + 1
        Loop While Not HasHandle And i < NUM_OF_VARS
    End Function

    ''' <summary>
    ''' Counts down from 17 for each field that is already bound or binds now; the result is the
    ''' number still unbound. The first field to bind with an identity other than 3 fixes
    ''' FDeviceIdentity. Fields that fail to bind are simply left in the count.
    ''' </summary>
    Private Function BindAllVars() As Integer
        Dim lOneVar As TOneHidVar
        Dim i As Short

        BindAllVars = NUM_OF_VARS
        For i = 0 To NUM_OF_VARS - 1
            lOneVar = Variable(i)
            If (lOneVar.IsBound()) Then
                BindAllVars = BindAllVars - 1
            ElseIf (lOneVar.Bind(HIDagent)) Then
                BindAllVars = BindAllVars - 1
                If (FDeviceIdentity = 0 And lOneVar.VarIdentity() <> 3) Then
                    FDeviceIdentity = lOneVar.VarIdentity()
                End If
            End If
            ' Records the agent variable index of the ReceivedData field, matched by its usage
            ' page, usage and report type. ReadInputRptB needs this index to select the field
            ' before copying its values.
            If (lOneVar.UsagePage = RECEIVEDDATA_USG_PG And lOneVar.IsBound And lOneVar.Usage = RECEIVEDDATA_USG And lOneVar.RptType = RECEIVEDDATA_RPT_TYPE) Then
                FReceivedData_Index = lOneVar.VarIndex
                If (FDeviceIdentity = 0 And lOneVar.VarIdentity() <> 3) Then
                    FDeviceIdentity = lOneVar.VarIdentity()
                End If
            End If

            ' Likewise records the SerialNumber field's agent index, which ReadInputRptA selects
            ' before copying the serial values.
            If (lOneVar.UsagePage = SERIALNUMBER_USG_PG And lOneVar.IsBound And lOneVar.Usage = SERIALNUMBER_USG And lOneVar.RptType = SERIALNUMBER_RPT_TYPE) Then
                FSerialNumber_Index = lOneVar.VarIndex
                If (FDeviceIdentity = 0 And lOneVar.VarIdentity() <> 3) Then
                    FDeviceIdentity = lOneVar.VarIdentity()
                End If
            End If

        Next i
    End Function

    ''' <summary>
    ''' Agent variable indices of the two array fields; they stay 0 until BindAllVars finds a bound
    ''' match.
    ''' </summary>
    Private FReceivedData_Index As Integer
    Private FSerialNumber_Index As Integer
    ''' <summary>
    ''' Report indices in the agent for input reports A and B and output reports C and D. -1 means
    ''' unavailable; BindAllReports sets them and UnBindRpt resets them.
    ''' </summary>
    Private FInputRptA_Index As Integer
    Private FInputRptB_Index As Integer
    Private FOutputRptC_Index As Integer
    Private FOutputRptD_Index As Integer

    ''' <summary>
    ''' Takes each report's index from one representative field: NumBytes for A, ReaderChecksum for
    ''' B, RequestedBlockID for C and StatusRequestLabelID for D. A negative index leaves the
    ''' previous value in place rather than resetting it to -1.
    ''' </summary>
    Private Sub BindAllReports()
        Dim iRptIndex As Integer

        iRptIndex = NumBytes.RptIndex()
        If (iRptIndex >= 0) Then
            FInputRptA_Index = iRptIndex
        End If

        iRptIndex = ReaderChecksum.RptIndex()
        If (iRptIndex >= 0) Then
            FInputRptB_Index = iRptIndex
        End If

        iRptIndex = RequestedBlockID.RptIndex()
        If (iRptIndex >= 0) Then
            FOutputRptC_Index = iRptIndex
        End If

        iRptIndex = StatusRequestLabelID.RptIndex()
        If (iRptIndex >= 0) Then
            FOutputRptD_Index = iRptIndex
        End If
    End Sub

    ''' <summary>
    ''' Clears every report slot of the field's type whose index equals the field's report index.
    ''' Input fields can clear A and B, and output fields can clear C and D. Type 2 changes nothing.
    ''' </summary>
    Public Sub UnBindRpt(ByRef AVar As TOneHidVar)
        Dim iRptIndex As Integer

        iRptIndex = AVar.RptIndex
        Select Case AVar.RptType
            Case 0 'HID_RPT_INPUT
                If FInputRptA_Index = iRptIndex Then
                    FInputRptA_Index = -1
                End If
                If FInputRptB_Index = iRptIndex Then
                    FInputRptB_Index = -1
                End If
            Case 1 'HID_RPT_OUTPUT
                If FOutputRptC_Index = iRptIndex Then
                    FOutputRptC_Index = -1
                End If
                If FOutputRptD_Index = iRptIndex Then
                    FOutputRptD_Index = -1
                End If
            Case 2 'HID_RPT_FEATURE
        End Select
    End Sub

#Region "Property methods"
    ''' <summary>
    ''' Identity fixed by the first bound field; 0 until then.
    ''' </summary>
    ReadOnly Property DeviceIdentity() As Integer
        Get
            DeviceIdentity = FDeviceIdentity
        End Get
    End Property

    ''' <summary>
    ''' Each field property below returns its backing object, and error 9999 is raised if that
    ''' fails. The setter replaces only the backing field, not the object stored in its Variable
    ''' slot, so the binding, unbinding and counting loops keep using the object created at
    ''' construction.
    ''' </summary>
    Public Property NumBytes() As TOneHidVar
        Get
            'NumBytes read. The total number of bytes that passed the reader's checksum
            On Error GoTo ErrorHandler
            Return FNumBytes

ErrorHandler:
            Call RaiseError(9999, "THIDReader:NumBytes Property Get")
        End Get
        Set(ByVal Value As TOneHidVar)
            On Error GoTo ErrorHandler
            FNumBytes = Value

            Exit Property
ErrorHandler:
            Call RaiseError(9999, "THIDReader:NumBytes Property Set")
        End Set
    End Property

    Public Property ReceivedBlockID() As TOneHidVar
        Get
            'ReceivedBlockID read. Block ID received from the reader
            On Error GoTo ErrorHandler
            Return FReceivedBlockID

ErrorHandler:
            Call RaiseError(9999, "THIDReader:ReceivedBlockID Property Get")
        End Get
        Set(ByVal Value As TOneHidVar)
            On Error GoTo ErrorHandler
            FReceivedBlockID = Value

            Exit Property
ErrorHandler:
            Call RaiseError(9999, "THIDReader:ReceivedBlockID Property Set")
        End Set
    End Property

    Public Property ReceivedLabelID() As TOneHidVar
        Get
            'ReceivedLabelID read. Label ID received from the reader
            On Error GoTo ErrorHandler
            Return FReceivedLabelID

ErrorHandler:
            Call RaiseError(9999, "THIDReader:ReceivedLabelID Property Get")
        End Get
        Set(ByVal Value As TOneHidVar)
            On Error GoTo ErrorHandler
            FReceivedLabelID = Value

            Exit Property
ErrorHandler:
            Call RaiseError(9999, "THIDReader:ReceivedLabelID Property Set")
        End Set
    End Property

    Public Property LabelChecksum() As TOneHidVar
        Get
            'LabelChecksum read. Checksum received from the reader
            On Error GoTo ErrorHandler
            Return FLabelChecksum

ErrorHandler:
            Call RaiseError(9999, "THIDReader:LabelChecksum Property Get")
        End Get
        Set(ByVal Value As TOneHidVar)
            On Error GoTo ErrorHandler
            FLabelChecksum = Value

            Exit Property
ErrorHandler:
            Call RaiseError(9999, "THIDReader:LabelChecksum Property Set")
        End Set
    End Property

    Public Property ReaderChecksum() As TOneHidVar
        Get
            'ReaderChecksum read. Blocked checksum computed by the reader
            On Error GoTo ErrorHandler
            Return FReaderChecksum

ErrorHandler:
            Call RaiseError(9999, "THIDReader:ReaderChecksum Property Get")
        End Get
        Set(ByVal Value As TOneHidVar)
            On Error GoTo ErrorHandler
            FReaderChecksum = Value

            Exit Property
ErrorHandler:
            Call RaiseError(9999, "THIDReader:ReaderChecksum Property Set")
        End Set
    End Property

    Public Property RequestedLabelID() As TOneHidVar
        Get
            'RequestedLabelID read. Label ID for data request
            On Error GoTo ErrorHandler
            Return FRequestedLabelID

ErrorHandler:
            Call RaiseError(9999, "THIDReader:RequestedLabelID Property Get")
        End Get
        Set(ByVal Value As TOneHidVar)
            On Error GoTo ErrorHandler
            FRequestedLabelID = Value

            Exit Property
ErrorHandler:
            Call RaiseError(9999, "THIDReader:RequestedLabelID Property Set")
        End Set
    End Property

    Public Property RequestedBlockID() As TOneHidVar
        Get
            'RequestedBlockID read. Block ID for data request
            On Error GoTo ErrorHandler
            Return FRequestedBlockID

ErrorHandler:
            Call RaiseError(9999, "THIDReader:RequestedBlockID Property Get")
        End Get
        Set(ByVal Value As TOneHidVar)
            On Error GoTo ErrorHandler
            FRequestedBlockID = Value

            Exit Property
ErrorHandler:
            Call RaiseError(9999, "THIDReader:RequestedBlockID Property Set")
        End Set
    End Property

    Public Property LabelID() As TOneHidVar
        Get
            'LabelID read. Label ID for the inserted label
            On Error GoTo ErrorHandler
            Return FLabelID

ErrorHandler:
            Call RaiseError(9999, "THIDReader:LabelID Property Get")
        End Get
        Set(ByVal Value As TOneHidVar)
            On Error GoTo ErrorHandler
            FLabelID = Value

            Exit Property
ErrorHandler:
            Call RaiseError(9999, "THIDReader:LabelID Property Set")
        End Set
    End Property

    Public Property NumBlocks() As TOneHidVar
        Get
            'NumBlocks read. Number of blocks in the label
            On Error GoTo ErrorHandler
            Return FNumBlocks

ErrorHandler:
            Call RaiseError(9999, "THIDReader:NumBlocks Property Get")
        End Get
        Set(ByVal Value As TOneHidVar)
            On Error GoTo ErrorHandler
            FNumBlocks = Value

            Exit Property
ErrorHandler:
            Call RaiseError(9999, "THIDReader:NumBlocks Property Set")
        End Set
    End Property

    Public Property StatusRequestLabelID() As TOneHidVar
        Get
            'StatusRequestLabelID read. Label ID for which the next request is associated
            On Error GoTo ErrorHandler
            Return FStatusRequestLabelID

ErrorHandler:
            Call RaiseError(9999, "THIDReader:StatusRequestLabelID Property Get")
        End Get
        Set(ByVal Value As TOneHidVar)
            On Error GoTo ErrorHandler
            FStatusRequestLabelID = Value

            Exit Property
ErrorHandler:
            Call RaiseError(9999, "THIDReader:StatusRequestLabelID Property Set")
        End Set
    End Property

    Public Property ChecksumStatus() As TOneHidVar
        Get
            'ChecksumStatus read. Checksum status of the data on the label
            On Error GoTo ErrorHandler
            Return FChecksumStatus

ErrorHandler:
            Call RaiseError(9999, "THIDReader:ChecksumStatus Property Get")
        End Get
        Set(ByVal Value As TOneHidVar)
            On Error GoTo ErrorHandler
            FChecksumStatus = Value

            Exit Property
ErrorHandler:
            Call RaiseError(9999, "THIDReader:ChecksumStatus Property Set")
        End Set
    End Property

    Public Property LabelIDStatus() As TOneHidVar
        Get
            'LabelIDStatus read. Label ID status
            On Error GoTo ErrorHandler
            Return FLabelIDStatus

ErrorHandler:
            Call RaiseError(9999, "THIDReader:LabelIDStatus Property Get")
        End Get
        Set(ByVal Value As TOneHidVar)
            On Error GoTo ErrorHandler
            FLabelIDStatus = Value

            Exit Property
ErrorHandler:
            Call RaiseError(9999, "THIDReader:LabelIDStatus Property Set")
        End Set
    End Property

    Public Property StatusRequest() As TOneHidVar
        Get
            'StatusRequest read. Status request
            On Error GoTo ErrorHandler
            Return FStatusRequest

ErrorHandler:
            Call RaiseError(9999, "THIDReader:StatusRequest Property Get")
        End Get
        Set(ByVal Value As TOneHidVar)
            On Error GoTo ErrorHandler
            FStatusRequest = Value

            Exit Property
ErrorHandler:
            Call RaiseError(9999, "THIDReader:StatusRequest Property Set")
        End Set
    End Property

    Public Property EraseRequest() As TOneHidVar
        Get
            'EraseRequest read. Erase request
            On Error GoTo ErrorHandler
            Return FEraseRequest

ErrorHandler:
            Call RaiseError(9999, "THIDReader:EraseRequest Property Get")
        End Get
        Set(ByVal Value As TOneHidVar)
            On Error GoTo ErrorHandler
            FEraseRequest = Value

            Exit Property
ErrorHandler:
            Call RaiseError(9999, "THIDReader:EraseRequest Property Set")
        End Set
    End Property

    Public Property FirmwareUpgradeRequest() As TOneHidVar
        Get
            'FirmwareUpgradeRequest read. Firmware Upgrade Request
            On Error GoTo ErrorHandler
            Return FFirmwareUpgradeRequest

ErrorHandler:
            Call RaiseError(9999, "THIDReader:FirmwareUpgradeRequest Property Get")
        End Get
        Set(ByVal Value As TOneHidVar)
            On Error GoTo ErrorHandler
            FFirmwareUpgradeRequest = Value

            Exit Property
ErrorHandler:
            Call RaiseError(9999, "THIDReader:FirmwareUpgradeRequest Property Set")
        End Set
    End Property

    ''' <summary>
    ''' Holds the 62 values copied by ReadInputRptB, indices 0 to 61; GetData hands this same array
    ''' to its caller.
    ''' </summary>
    Public ReceivedData_Array(RECEIVEDDATA_REPORT_COUNT - 1) As Integer

    ''' <summary>
    ''' Plain indexed access; an index outside 0 to 61 throws IndexOutOfRangeException.
    ''' </summary>
    Public Function Get_ReceivedData(ByRef Index As Integer) As Integer
        Get_ReceivedData = ReceivedData_Array(Index)
    End Function

    Public Sub Set_ReceivedData(ByRef Index As Integer, ByRef NewValue As Integer)
        ReceivedData_Array(Index) = NewValue
    End Sub
    ''' <summary>
    ''' Holds the 10 values copied by ReadInputRptA; GetDeviceStatus reads only elements 3 through
    ''' 8.
    ''' </summary>
    Public SerialNumber_Array(SERIALNUMBER_REPORT_COUNT - 1) As Integer

    Public Function Get_SerialNumber(ByRef Index As Integer) As Integer
        Get_SerialNumber = SerialNumber_Array(Index)
    End Function

    Public Sub Set_SerialNumber(ByRef Index As Integer, ByRef NewValue As Integer)
        SerialNumber_Array(Index) = NewValue
    End Sub
#End Region

    ''' <summary>
    ''' Declared with an upper bound of NUM_OF_VARS; the constructor fills slots 0 through 16, and
    ''' every loop stops at NUM_OF_VARS - 1.
    ''' </summary>
    Private Variable(NUM_OF_VARS) As TOneHidVar
    ''' <summary>
    ''' These New initializers run before the constructor body calls Class_Initialize_Renamed, so
    ''' each DoCreate call there has an object to work on.
    ''' </summary>
    Private FNumBytes As New TOneHidVar
    Private FReceivedBlockID As New TOneHidVar
    Private FReceivedLabelID As New TOneHidVar
    Private FLabelChecksum As New TOneHidVar
    Private FReaderChecksum As New TOneHidVar
    Private FReceivedData As New TOneHidVar
    Private FRequestedLabelID As New TOneHidVar
    Private FRequestedBlockID As New TOneHidVar
    Private FLabelID As New TOneHidVar
    Private FSerialNumber As New TOneHidVar
    Private FNumBlocks As New TOneHidVar
    Private FStatusRequestLabelID As New TOneHidVar
    Private FChecksumStatus As New TOneHidVar
    Private FLabelIDStatus As New TOneHidVar
    Private FStatusRequest As New TOneHidVar
    Private FEraseRequest As New TOneHidVar
    Private FFirmwareUpgradeRequest As New TOneHidVar

End Class
