Imports ZenleZa
Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' Singleton around the HIDagent ActiveX control. It keeps the connected readers and the label
''' statuses found by the last GetDeviceStatus call.
''' </summary>
Public Class WeldaRioReaderInterface
    Implements IWeldaRioReaderInterface

    ''' <summary>
    ''' Filled by the reader's status reply. iLabel is the label index that GetDataRequest and the
    ''' label map are keyed on.
    ''' </summary>
    Private Structure LabelStatus
        Public iLabel As Byte
        Public mLabelIndexInUse As Boolean
        Public mChecksumEnabled As Boolean
        Public mSerialNumber As String
        Public mNumBytes As Integer
        Public mNumBlocks As Integer
    End Structure


    Private WithEvents _hidAgent As AxHIDagentXControl1.AxHIDagentX
    ''' <summary>
    ''' Built when the type is first used. An exception rethrown by the constructor reaches callers
    ''' wrapped in a TypeInitializationException.
    ''' </summary>
    Private Shared _instance As New WeldaRioReaderInterface()
    Private _connectedReaders As New List(Of THIDReader)
    ''' <summary>
    ''' Only GetDeviceStatus fills this, so GetRawLabel needs a prior GetDeviceStatus call for the
    ''' same label index.
    ''' </summary>
    Private _labelStatusMap As New Dictionary(Of Byte, LabelStatus)
#Region "Event Delcarations"
    Public Event DeviceConnected As EventHandler(Of DeviceConnectionEventArgs) Implements IWeldaRioReaderInterface.DeviceConnected
    Public Event DeviceDisconnected As EventHandler(Of DeviceConnectionEventArgs) Implements IWeldaRioReaderInterface.DeviceDisconnected
    Public Event UpdateStatus As EventHandler(Of ZenleZa.UpdateStatusEventArgs) Implements IWeldaRioReaderInterface.UpdateStatus
#End Region

    Private Sub New()
        ' instantiate the control at runtime. We must do this because
        ' this is a library, not an application, so we can't use the
        ' designer to build the form for us.
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(HIDAgentHiddenForm))
        Try
            Me._hidAgent = New AxHIDagentXControl1.AxHIDagentX()
            ' The control state comes from HIDAgentHiddenForm's resources, so that resource key
            ' must stay in step with the hidden form.
            Me._hidAgent.OcxState = CType(resources.GetObject("AxHIDagentX1.OcxState"), System.Windows.Forms.AxHost.State)
            ' The control is created before StartHIDagent because its ActiveX properties and
            ' methods need a live control.
            Me._hidAgent.CreateControl()

            'setup HIDagent control with runtime variables
            StartHIDagent()
        Catch ex As System.IO.FileNotFoundException
            Throw ex
        Catch ex As System.Runtime.InteropServices.COMException
            Throw ex
        End Try

    End Sub

    Public Shared ReadOnly Property Instance As WeldaRioReaderInterface
        Get
            Return _instance
        End Get
    End Property

    ''' <summary>
    ''' The map is cleared first, so indexes from an earlier reader never linger. No reader returns
    ''' success with nothing added; several readers return multipleDevicesFound and leave the map
    ''' empty.
    ''' </summary>
    Public Function GetDeviceStatus(ByVal connectedDeviceInfo As List(Of ConnectedDeviceInfo)) As UInt32 Implements IWeldaRioReaderInterface.GetDeviceStatus
        _labelStatusMap.Clear()

        If _connectedReaders.Count = 1 Then

            If _connectedReaders.First().UnboundVarCount = 0 Then
                Dim deviceInfo As New ConnectedDeviceInfo()
                deviceInfo.DeviceType = DeviceType.Reader
                _connectedReaders.First().GetDeviceVersion(deviceInfo.DeviceVersion.MajorVersion, deviceInfo.DeviceVersion.MinorVersion, deviceInfo.DeviceVersion.BuildNumber, deviceInfo.DeviceVersion.BetaBuild)

                Dim mLabelList As New List(Of LabelStatus)
                GetReaderStatus(mLabelList)

                ' With no labels in use this gives an empty array, not Nothing.
                ReDim deviceInfo.LabelInformation(mLabelList.Count - 1)
                ' store all the connected sensors in the deviceInfo object
                For i As Integer = 0 To mLabelList.Count() - 1
                    Dim li As New LabelInformation(mLabelList(i).mSerialNumber, mLabelList(i).iLabel, mLabelList(i).mNumBlocks)
                    deviceInfo.LabelInformation(i) = li
                    _labelStatusMap(li.Index) = mLabelList(i)
                Next
                connectedDeviceInfo.Add(deviceInfo)
            Else
                Throw New InvalidOperationException("HIDMaker Reader object contains unbound variables.  Cannot get reader status.")
            End If
        ElseIf _connectedReaders.Count > 1 Then
            Return StatusCode.multipleDevicesFound
        End If

        Return StatusCode.success
    End Function

    Private Sub GetReaderStatus(ByVal labels As List(Of LabelStatus))
        labels.Clear()
        Dim ok As Boolean

        ' Primary indexes 0 to 14 are always all queried, and any failed query throws.
        Dim index As Integer = 0
        'Get status of the primary labels 
        Do
            Dim status As New LabelStatus()

            ok = Me.GetLabelStatus(index, status, _connectedReaders.First())

            If ok Then
                If status.mLabelIndexInUse Then labels.Add(status)
            Else
                Throw New InvalidOperationException("GetReaderStatus1 failed for label index: " & index)
            End If
            index += 1
        Loop While index <= 14

        'Get status of global labels, starting from the end of the list
        'and working back to the primary labels
        For index = 15 To 254 'Wireless readers have more than 254 labels. Contact readers don't, even though they can accept an index to 255
            Dim status As New LabelStatus()
            ok = Me.GetLabelStatus(index, status, _connectedReaders.First())

            ' Past the primary range, a failed query at index 16 ends the scan quietly; a failure
            ' at any other index throws.
            If ok = False And index = 16 Then
                Exit For
            End If

            If ok Then
                If status.mLabelIndexInUse Then
                    labels.Add(status)
                Else
                    ' Global labels are taken as contiguous from 15, so the first unused index
                    ' ends the scan.
                    Exit For  'stop asking for label status
                End If
            Else
                Throw New InvalidOperationException("GetReaderStatus2 failed for label index: " & index)
            End If

            'Look for global labels programmed after primary labels
        Next index

    End Sub


    ''' <summary>
    ''' Returns True for unused indexes too; callers must check mLabelIndexInUse. False means the
    ''' request, the reply or the echoed index failed, and each case is logged.
    ''' </summary>
    Private Function GetLabelStatus(ByVal labelIndex As Integer, ByRef status As LabelStatus, ByRef device As THIDReader) As Boolean

        'Get the status of the label at labelIndex

        If device.SendStatusRequest(True, CType(labelIndex, Byte), False, False) Then

            Dim ok = device.GetDeviceStatus(status.iLabel,
                                            status.mLabelIndexInUse,
                                            status.mSerialNumber,
                                            status.mNumBytes,
                                            status.mNumBlocks,
                                            status.mChecksumEnabled)
            ' The reply must name the index asked for, so a reply about another label is never
            ' stored under this one.
            If ok And (status.iLabel = labelIndex) Then
                'ok, we'll have status about this label.  mLabelIndexInUse is True or False
                If status.mLabelIndexInUse Then
                    'ok, we got status back about labelIndex and it is programmed.  Read the serial number.

                    'verify that serthe number has alphabetic, numeric, or null characters.
                    Dim extendedASCIICharFlag As Boolean = True
                    For i As Integer = 0 To status.mSerialNumber.Length - 1
                        If Not ((status.mSerialNumber(i) >= "A"c) And (status.mSerialNumber(i) <= "Z"c)) _
                        And Not ((status.mSerialNumber(i) >= "a"c) And (status.mSerialNumber(i) <= "z"c)) _
                        And Not ((status.mSerialNumber(i) >= "0"c) And (status.mSerialNumber(i) <= "9"c)) _
                        And Not (status.mSerialNumber(i) = " "c) Then
                            extendedASCIICharFlag = False
                            Exit For
                        End If
                    Next

                    ' A serial that fails the character test or is not exactly six characters
                    ' long, including an empty one, becomes "000000". Several labels can then
                    ' share a serial, so tell them apart by index.
                    If Not status.mSerialNumber.Length = 6 Or Not (extendedASCIICharFlag) Then
                        'the serial number is incorrect - replace it with zeros
                        status.mSerialNumber = "000000"
                    End If

                End If
                Return True
            ElseIf Not ok Then
                My.Application.Log.WriteEntry("Error:  WeldaRioReaderInterface.GetLabelStatus : GetDeviceStatus returned an error.", TraceEventType.Error)
                Return False
            Else
                My.Application.Log.WriteEntry("Error:  WeldaRioReaderInterface.GetLabelStatus : status.iLabel <> labelIndex.", TraceEventType.Error)
                Return False
            End If
        Else
            My.Application.Log.WriteEntry("Error:  WeldaRioReaderInterface.GetLabelStatus : SendStatusRequest returned an error.", TraceEventType.Error)
            Return False
        End If
    End Function

    ''' <summary>
    ''' An index not found by the last GetDeviceStatus raises KeyNotFoundException, rethrown
    ''' unchanged.
    ''' </summary>
    Public Function GetRawLabel(ByVal labelInfo As LabelInformation, ByRef rawLabel As RawLabel) As UInt32 Implements IWeldaRioReaderInterface.GetRawLabel
        Try
            Return DownloadLabel(_labelStatusMap(labelInfo.Index), rawLabel)
        Catch exc As ArgumentNullException
            Throw
        Catch exc As KeyNotFoundException
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Unlike GetDeviceStatus, no reader gives noDevices here. The label map is not cleared, so its
    ''' entries stay until the next GetDeviceStatus.
    ''' </summary>
    Public Function ClearReader() As UInt32 Implements IWeldaRioReaderInterface.ClearReader
        If _connectedReaders.Count = 1 Then
            ' Index 255 lies outside the 0 to 254 range scanned for labels.
            Dim ok As Boolean = _connectedReaders.First().SendStatusRequest(False, CType(255, Byte), True, False)
            If Not ok Then
                Throw New InvalidOperationException("ClearDevice failed.")
            End If
        Else
            If _connectedReaders.Count > 1 Then
                Return StatusCode.multipleDevicesFound
            Else
                Return StatusCode.noDevices
            End If

        End If
        Return StatusCode.success
    End Function

#Region "HIDAgentX events"

    Private Sub HIDagent_OnCloseIntf(ByVal sender As Object, ByVal eventArgs As AxHIDagentXControl1.IHIDagentXEvents_OnCloseIntfEvent) Handles _hidAgent.OnCloseIntf
        ' Readers are walked from the end so RemoveAt does not shift readers not yet visited.
        ' Every reader gets HidClosed before the handle check.
        Try


            ' find the WeldaRio that just disconnected
            For index As Integer = _connectedReaders.Count - 1 To 0 Step -1
                Dim reader As THIDReader = _connectedReaders(index)
                ' we can't send WeldaRio commands here - the reader is gone and there's no interface name.
                reader.HidClosed(Me, eventArgs.numStillOpen, eventArgs.intfName, eventArgs.intfHandle)
                If reader.HasHandle(eventArgs.intfHandle) Then
                    ' get rid of this reader
                    reader.Shutdown()
                    _connectedReaders.RemoveAt(index)
                    reader = Nothing
                End If
            Next

            ' now rebind the primary variables to the primary handles
            Dim selectedIntf As Integer
            ' Opened interface n is bound to reader n, so the list order must match HIDagent's
            ' order of opened interfaces.
            For index As Integer = 0 To _connectedReaders.Count - 1
                Dim reader As THIDReader = _connectedReaders(index)
                selectedIntf = _hidAgent.SelectOpenedIntf(index)
                _hidAgent.SetCurrentIntfNum(selectedIntf)
                reader.ReBind((Me._hidAgent))
            Next
            ' Raised whether or not any reader owned the closed handle. An exception above skips
            ' it and is logged.
            RaiseEvent DeviceDisconnected(Me, New DeviceConnectionEventArgs(DeviceType.Reader))
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Error, "WeldaRioReaderInterface.HIDagent_OnCloseIntf")
        End Try
    End Sub

    Private Sub HIDagent_OnConnect(ByVal sender As Object, ByVal eventArgs As AxHIDagentXControl1.IHIDagentXEvents_OnConnectEvent) Handles _hidAgent.OnConnect
        Try

            ' Each interface this opens arrives later through OnOpenIntf.
            _hidAgent.OpenAllMatchingIntfs()
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Error, "WeldaRioReaderInterface.HIDagent_OnConnect")
        End Try

    End Sub

    ''' <summary>
    ''' One reader spans several interfaces. Each new interface fills the last reader's unbound
    ''' variables until none remain, then starts a new reader.
    ''' </summary>
    Private Sub HIDagent_OnOpen(ByVal sender As Object, ByVal eventArgs As AxHIDagentXControl1.IHIDagentXEvents_OnOpenIntfEvent) Handles _hidAgent.OnOpenIntf
        Try
            Dim newReader As Boolean = True
            Dim reader As THIDReader


            If _connectedReaders.Count = 0 Then
                ' this is a new reader 
                reader = New THIDReader()
            ElseIf _connectedReaders.Last().UnboundVarCount() = 0 Then
                ' this is a new reader 
                reader = New THIDReader()
            Else
                reader = _connectedReaders.Last()
                newReader = False
            End If

            ' bind the vars to open handles
            Dim bindResult As Integer = reader.BindVars(Me._hidAgent)

            ' A new reader with a negative bind result is never added to the list.
            If bindResult >= 0 Then

                ' add the reader to our list
                If newReader = True Then
                    _connectedReaders.Add(reader)
                End If
            End If

            ' seem to see this when WeldaRio 2 boots up.
            If reader.UnboundVarCount() = 0 Then
                ' Raised only once all of a reader's variables are bound.
                RaiseEvent DeviceConnected(Me, New DeviceConnectionEventArgs(DeviceType.Reader))
            End If


        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Error, "WeldaRioReaderInterface.HIDagent_OnOpen")
        End Try
    End Sub

#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If _hidAgent IsNot Nothing Then
                    _hidAgent.Shutdown()
                    _hidAgent.Dispose()
                End If
            End If

        End If
        ' The shared instance is not replaced after disposal, so Instance keeps returning this
        ' object without its control.
        Me._hidAgent = Nothing
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Private Sub StartHIDagent()
        _hidAgent.ShowOperations = False
        _hidAgent.Verbose = False
        ' let the control start listening for HID connections
        _hidAgent.Startup()

        ' runs perfectly when not locked on a VID
        'Setup HIDagent with our specific VID/PID
        _hidAgent.VID_To_Match = MY_VID
        _hidAgent.PID_to_Match = MY_PID
        _hidAgent.SearchOnPID = MATCH_MY_PID
        _hidAgent.SearchOnVID = MATCH_MY_VID
    End Sub

    ''' <summary>
    ''' A failed block marks the result incompleteDownload but the loop goes on, so rawLabel still
    ''' holds every block that succeeded. With zero blocks the result is an empty RawLabel and
    ''' success. rawLabel stays Nothing unless exactly one reader is connected.
    ''' </summary>
    Private Function DownloadLabel(ByVal labelStatus As LabelStatus, ByRef rawLabel As RawLabel) As Integer

        'Reads the entire datalabel from the sensor.
        Dim currentBlock As Integer = 0
        Dim bResult As Boolean
        Dim readerChecksum As Byte
        Dim labelChecksum As Byte
        ' Holds 63 values, indexes 0 to 62, and the same array is passed for every block.
        Dim dataArray(62) As Integer
        Dim result As UInt32 = StatusCode.success

        rawLabel = Nothing

        If _connectedReaders.Count = 1 Then
            Dim tempRawLabel As New RawLabel()
            While currentBlock < labelStatus.mNumBlocks
                ' Progress is 1-based: block 0 is reported as 1, so for 40 blocks the last report
                ' is 40.
                RaiseEvent UpdateStatus(Me, New UpdateStatusEventArgs(ZenleZa.StatusCode.DownloadingLabelBlock, currentBlock + 1))

                bResult = GetLabelDataBlock(labelStatus, currentBlock, labelChecksum, readerChecksum, dataArray)
                If Not bResult Then
                    result = StatusCode.incompleteDownload
                Else
                    tempRawLabel.AddBlock(currentBlock, labelChecksum, readerChecksum, dataArray)
                End If
                currentBlock += 1
            End While

            rawLabel = tempRawLabel

        Else
            If _connectedReaders.Count > 1 Then
                Return StatusCode.multipleDevicesFound
            Else
                Return StatusCode.noDevices
            End If
        End If

        Return result

    End Function
    Private Function GetLabelDataBlock(ByVal labelStatus As LabelStatus, ByVal currentBlock As Integer, ByRef labelChecksum As Byte, ByRef readerChecksum As Byte, ByRef data() As Integer) As Boolean
        ' Sends the current block address to the reader, then waits for low level microprocessor responses
        ' Interfaces with the Reader using command branched from DeviceIOControl

        Dim block As Short
        Dim labelNumber As Byte

        ' The block number must fit in a Byte. Under default overflow checking, a value above 255
        ' throws OverflowException.
        If _connectedReaders.First().SendDataRequest(labelStatus.iLabel, CType(currentBlock, Byte)) Then
            If _connectedReaders.First().GetData(labelNumber, block, labelChecksum, readerChecksum, data) Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
End Class
