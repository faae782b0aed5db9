''' <summary>
''' One HID variable of the reader, found in the agent's current interface by report type, usage
''' page and usage. Its value is the agent's while it is bound, and its own copy before that.
''' </summary>
Friend Class TOneHidVar
    Private FRptType As Short
    Private FUsagePage As Integer
    Private FUsage As Integer
    Private FIdentity As Short
    Private FAgent As AxHIDagentXControl1.AxHIDagentX
    ''' <summary>
    ''' -1 means no agent variable is selected. Bind sets it to the number FindVar returned, and
    ''' UnBind puts back -1.
    ''' </summary>
    Private FVarIndex As Integer = -1
    Private FRptIndex As Integer = -1
    Private FHidHandle As Integer
    Private FValue As Integer

    ''' <summary>
    ''' Only records the report type, usage page, usage and identity that Bind later searches for;
    ''' no agent is touched.
    ''' </summary>
    Public Sub DoCreate(ByVal rptType As Short, ByVal usagePage As Integer, ByVal usage As Integer, ByVal identity As Short, ByVal name As String)
        FRptType = rptType
        FUsagePage = usagePage
        FUsage = usage
        FIdentity = identity
    End Sub

    ''' <summary>
    ''' When FindVar gives a negative number, the method returns False without changing any field,
    ''' so an earlier binding stays. Otherwise the variable is made current so that its report
    ''' number and the interface handle can be read and cached.
    ''' </summary>
    Public Function Bind(ByVal agent As AxHIDagentXControl1.AxHIDagentX) As Boolean
        Dim varIndex As Integer = agent.FindVar(FRptType, FUsagePage, FUsage)
        If varIndex < 0 Then Return False

        FAgent = agent
        FVarIndex = varIndex
        agent.SetCurrentVarNum(varIndex)
        FRptIndex = agent.CurrentVar_RptNum()
        FHidHandle = agent.CurrentIntf_Handle()
        Return True
    End Function

    ''' <summary>
    ''' FValue is kept, so the property keeps returning the last value read or written.
    ''' </summary>
    Public Sub UnBind()
        FAgent = Nothing
        FVarIndex = -1
        FRptIndex = -1
        FHidHandle = 0
    End Sub

    Public Function IsBound() As Boolean
        Return FAgent IsNot Nothing
    End Function

    Public ReadOnly Property HidHandle As Integer
        Get
            Return FHidHandle
        End Get
    End Property

    Public ReadOnly Property RptIndex As Integer
        Get
            Return FRptIndex
        End Get
    End Property

    Public ReadOnly Property RptType As Short
        Get
            Return FRptType
        End Get
    End Property

    Public ReadOnly Property UsagePage As Integer
        Get
            Return FUsagePage
        End Get
    End Property

    Public ReadOnly Property Usage As Integer
        Get
            Return FUsage
        End Get
    End Property

    Public ReadOnly Property VarIdentity As Short
        Get
            Return FIdentity
        End Get
    End Property

    Public ReadOnly Property VarIndex As Integer
        Get
            Return FVarIndex
        End Get
    End Property

    Public Property UnScaledValue As Integer
        Get
            If IsBound() Then
                ' The agent has one current variable shared by every caller, so the index is
                ' selected again before each read and each write.
                FAgent.SetCurrentVarNum(FVarIndex)
                FValue = FAgent.CurrentVar_Value
            End If
            Return FValue
        End Get
        Set(ByVal value As Integer)
            ' Stored even when bound, so the value survives UnBind.
            FValue = value
            If IsBound() Then
                FAgent.SetCurrentVarNum(FVarIndex)
                FAgent.CurrentVar_Value = value
            End If
        End Set
    End Property
End Class
