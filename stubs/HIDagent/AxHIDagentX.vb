''' <summary>
''' Stand-in for the HIDagent ActiveX control and the WeldaRio contact USB reader behind it. The
''' reader's labels are the files of the folder named by the WELDARIO_READER_FOLDER environment
''' variable, sorted by name, one label index each; a file is the label's memory as 64-byte blocks
''' (62 data bytes, the block id, the label checksum). The reader has one interface, whose input
''' report 0 answers status requests, input report 1 data requests, output report 2 carries data
''' requests and output report 3 status and erase requests.
''' </summary>
Public Class AxHIDagentX
    Inherits System.Windows.Forms.Control

    Public Const FolderSetting As String = "WELDARIO_READER_FOLDER"
    Private Const IntfHandle As Integer = 1

    Private Class HidVar
        Public RptType As Short
        Public UsagePage As Integer
        Public Usage As Integer
        Public RptNum As Integer
        Public Values() As Integer
    End Class

    Private ReadOnly _vars As New List(Of HidVar)
    Private _isOpen As Boolean
    Private _currentRpt As Integer
    Private _currentVar As Integer

    Public Event OnConnect(ByVal sender As Object, ByVal e As IHIDagentXEvents_OnConnectEvent)
    Public Event OnOpenIntf(ByVal sender As Object, ByVal e As IHIDagentXEvents_OnOpenIntfEvent)
    Public Event OnCloseIntf(ByVal sender As Object, ByVal e As IHIDagentXEvents_OnCloseIntfEvent)

    Public Property OcxState As System.Windows.Forms.AxHost.State
    Public Property ShowOperations As Boolean
    Public Property Verbose As Boolean
    Public Property VID_To_Match As Integer
    Public Property PID_to_Match As Integer
    Public Property SearchOnPID As Boolean
    Public Property SearchOnVID As Boolean

    Public Sub New()
        ' Input report 0: label id, serial number, bytes, blocks, checksum status, in use.
        AddVars(0, 0, &HFF01, {&H2, &H4, &H5, &H6, &H7})
        AddVar(0, 0, &HFF01, &H3, 10)
        ' Input report 1: label id, block id, label checksum, reader checksum, 62 data values.
        AddVars(0, 1, &HFF00, {&H2, &H3, &H4, &H5})
        AddVar(0, 1, &HFF00, &H6, 62)
        ' Output report 2: data request. Output report 3: status, erase, label id, firmware upgrade.
        AddVars(1, 2, &HFF00, {&H7, &H8})
        AddVars(1, 3, &HFF00, {&HF, &H10, &H11, &H13})
    End Sub

    Private Sub AddVars(ByVal rptType As Short, ByVal rptNum As Integer, ByVal usagePage As Integer, ByVal usages() As Integer)
        For Each usage In usages
            AddVar(rptType, rptNum, usagePage, usage, 1)
        Next
    End Sub

    Private Sub AddVar(ByVal rptType As Short, ByVal rptNum As Integer, ByVal usagePage As Integer, ByVal usage As Integer, ByVal count As Integer)
        _vars.Add(New HidVar With {.RptType = rptType, .RptNum = rptNum, .UsagePage = usagePage, .Usage = usage, .Values = New Integer(count - 1) {}})
    End Sub

    Private Function Folder() As String
        Return Environment.GetEnvironmentVariable(FolderSetting)
    End Function

    ''' <summary>
    ''' The reader is plugged in when its folder exists.
    ''' </summary>
    Public Sub Startup()
        If Not String.IsNullOrEmpty(Folder()) AndAlso Directory.Exists(Folder()) Then
            RaiseEvent OnConnect(Me, New IHIDagentXEvents_OnConnectEvent())
        End If
    End Sub

    Public Sub Shutdown()
        If _isOpen Then
            _isOpen = False
            RaiseEvent OnCloseIntf(Me, New IHIDagentXEvents_OnCloseIntfEvent(0, "WeldaRio Contact USB Reader", IntfHandle))
        End If
    End Sub

    Public Sub OpenAllMatchingIntfs()
        _isOpen = True
        RaiseEvent OnOpenIntf(Me, New IHIDagentXEvents_OnOpenIntfEvent())
    End Sub

    Public Function OpenedIntfCount() As Integer
        Return If(_isOpen, 1, 0)
    End Function

    Public Function SelectOpenedIntf(ByVal index As Integer) As Integer
        Return index
    End Function

    Public Sub SetCurrentIntfNum(ByVal intfNum As Integer)
    End Sub

    Public Function CurrentIntf_VID() As Integer
        Return &H4D8
    End Function

    Public Function CurrentIntf_PID() As Integer
        Return &HFECC
    End Function

    ''' <summary>
    ''' Four 4-bit fields: version 2.1.0, beta build 0.
    ''' </summary>
    Public Function CurrentIntf_Version() As Integer
        Return &H2100
    End Function

    Public Function CurrentIntf_Handle() As Integer
        Return IntfHandle
    End Function

    ''' <summary>
    ''' The number of the current interface's variable of that report type, usage page and usage, or
    ''' -1 when it has none.
    ''' </summary>
    Public Function FindVar(ByVal rptType As Short, ByVal usagePage As Integer, ByVal usage As Integer) As Integer
        If Not _isOpen Then Return -1
        Return _vars.FindIndex(Function(v) v.RptType = rptType AndAlso v.UsagePage = usagePage AndAlso v.Usage = usage)
    End Function

    Public Sub SetCurrentVarNum(ByVal varNum As Integer)
        _currentVar = varNum
    End Sub

    Public Function CurrentVar_RptNum() As Integer
        Return _vars(_currentVar).RptNum
    End Function

    Public Property CurrentVar_Value As Integer
        Get
            Return _vars(_currentVar).Values(0)
        End Get
        Set(ByVal value As Integer)
            _vars(_currentVar).Values(0) = value
        End Set
    End Property

    Public Function GetCurrentVar_ValArray(ByVal index As Integer) As Integer
        Return _vars(_currentVar).Values(index)
    End Function

    Public Sub SetCurrentRptNum(ByVal rptNum As Integer)
        _currentRpt = rptNum
    End Sub

    Private Function Variable(ByVal rptType As Short, ByVal usagePage As Integer, ByVal usage As Integer) As HidVar
        Return _vars(FindVar(rptType, usagePage, usage))
    End Function

    Private Function Labels() As String()
        Dim files = Directory.GetFiles(Folder())
        Array.Sort(files, StringComparer.Ordinal)
        Return files
    End Function

    ''' <summary>
    ''' Sends output report 3, where an erase request deletes every label. Output report 2 only
    ''' carries the data request that input report 1 answers.
    ''' </summary>
    Public Function PackAndSendRpt() As Boolean
        If Not _isOpen Then Return False
        If _currentRpt = 3 AndAlso Variable(1, &HFF00, &H10).Values(0) <> 0 Then
            For Each file In Labels()
                IO.File.Delete(file)
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' Fills input report 0 with the status of the label asked for in output report 3, or input
    ''' report 1 with the block asked for in output report 2. A missing block fails the read.
    ''' </summary>
    Public Function ReadAndUnpackRpt() As Boolean
        If Not _isOpen Then Return False
        Dim files = Labels()
        If _currentRpt = 0 Then
            Dim index As Integer = Variable(1, &HFF00, &H11).Values(0)
            Dim inUse As Boolean = index < files.Length
            Dim memory() As Byte = If(inUse, IO.File.ReadAllBytes(files(index)), New Byte() {})
            Variable(0, &HFF01, &H2).Values(0) = index
            Variable(0, &HFF01, &H7).Values(0) = If(inUse, 1, 0)
            Variable(0, &HFF01, &H4).Values(0) = memory.Length
            Variable(0, &HFF01, &H5).Values(0) = memory.Length \ 64
            Variable(0, &HFF01, &H6).Values(0) = 1
            Dim serial() As Integer = Variable(0, &HFF01, &H3).Values
            Array.Clear(serial, 0, serial.Length)
            ' The serial number is at bytes 43 to 48 of the label's first block.
            For i As Integer = 0 To 5
                If memory.Length > 48 Then serial(3 + i) = memory(43 + i)
            Next
            Return True
        ElseIf _currentRpt = 1 Then
            Dim index As Integer = Variable(1, &HFF00, &H7).Values(0)
            Dim block As Integer = Variable(1, &HFF00, &H8).Values(0)
            If index >= files.Length Then Return False
            Dim memory() As Byte = IO.File.ReadAllBytes(files(index))
            If (block + 1) * 64 > memory.Length Then Return False
            Dim data() As Integer = Variable(0, &HFF00, &H6).Values
            Dim sum As Integer = memory(block * 64 + 62)
            For i As Integer = 0 To 61
                data(i) = memory(block * 64 + i)
                sum += data(i)
            Next
            Variable(0, &HFF00, &H2).Values(0) = index
            Variable(0, &HFF00, &H3).Values(0) = memory(block * 64 + 62)
            Variable(0, &HFF00, &H4).Values(0) = memory(block * 64 + 63)
            ' The reader's own checksum makes block id, data and checksum add up to a multiple of 256.
            Variable(0, &HFF00, &H5).Values(0) = (256 - (sum And 255)) And 255
            Return True
        End If
        Return False
    End Function
End Class

Public Class IHIDagentXEvents_OnConnectEvent
End Class

Public Class IHIDagentXEvents_OnOpenIntfEvent
End Class

Public Class IHIDagentXEvents_OnCloseIntfEvent
    Public ReadOnly numStillOpen As Integer
    Public ReadOnly intfName As String
    Public ReadOnly intfHandle As Integer

    Public Sub New(ByVal numStillOpen As Integer, ByVal intfName As String, ByVal intfHandle As Integer)
        Me.numStillOpen = numStillOpen
        Me.intfName = intfName
        Me.intfHandle = intfHandle
    End Sub
End Class
