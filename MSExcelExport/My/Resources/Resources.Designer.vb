Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("MSExcelExport.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property ChartNotesHeader() As String
            Get
                Return ResourceManager.GetString("ChartNotesHeader", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Consecutive() As String
            Get
                Return ResourceManager.GetString("Consecutive", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CoolDownPeriodStillActive() As String
            Get
                Return ResourceManager.GetString("CoolDownPeriodStillActive", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Cumulative() As String
            Get
                Return ResourceManager.GetString("Cumulative", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property DaylightSavingTimeWarning() As String
            Get
                Return ResourceManager.GetString("DaylightSavingTimeWarning", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property EndOfCoolDownPeriod() As String
            Get
                Return ResourceManager.GetString("EndOfCoolDownPeriod", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ExcelParsedDataTabName() As String
            Get
                Return ResourceManager.GetString("ExcelParsedDataTabName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ExcelRawDataTabName() As String
            Get
                Return ResourceManager.GetString("ExcelRawDataTabName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ExcelSummaryTabName() As String
            Get
                Return ResourceManager.GetString("ExcelSummaryTabName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ExcelWorkbookTitle() As String
            Get
                Return ResourceManager.GetString("ExcelWorkbookTitle", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property GraphTemperatureAxis() As String
            Get
                Return ResourceManager.GetString("GraphTemperatureAxis", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property GraphTitleLabelID() As String
            Get
                Return ResourceManager.GetString("GraphTitleLabelID", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IfTheProblemPersists() As String
            Get
                Return ResourceManager.GetString("IfTheProblemPersists", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LabelNotActivated() As String
            Get
                Return ResourceManager.GetString("LabelNotActivated", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LowerLimitLabel() As String
            Get
                Return ResourceManager.GetString("LowerLimitLabel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MarkedEvents() As String
            Get
                Return ResourceManager.GetString("MarkedEvents", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Notes() As String
            Get
                Return ResourceManager.GetString("Notes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property WeldaRioCompanyName() As String
            Get
                Return ResourceManager.GetString("WeldaRioCompanyName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ParsedDataConsecutiveOverTimerLabel() As String
            Get
                Return ResourceManager.GetString("ParsedDataConsecutiveOverTimerLabel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ParsedDataConsecutiveUnderTimerLabel() As String
            Get
                Return ResourceManager.GetString("ParsedDataConsecutiveUnderTimerLabel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ParsedDataCumulativeOverTimerLabel() As String
            Get
                Return ResourceManager.GetString("ParsedDataCumulativeOverTimerLabel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ParsedDataCumulativeUnderTimerLabel() As String
            Get
                Return ResourceManager.GetString("ParsedDataCumulativeUnderTimerLabel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PONumber() As String
            Get
                Return ResourceManager.GetString("PONumber", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PQIRemainingEquals() As String
            Get
                Return ResourceManager.GetString("PQIRemainingEquals", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PQIRemainingString() As String
            Get
                Return ResourceManager.GetString("PQIRemainingString", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property PulpTemperature() As String
            Get
                Return ResourceManager.GetString("PulpTemperature", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ReceiptEarlierThanActivationDate() As String
            Get
                Return ResourceManager.GetString("ReceiptEarlierThanActivationDate", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SalesOrderNumber() As String
            Get
                Return ResourceManager.GetString("SalesOrderNumber", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ShipperName() As String
            Get
                Return ResourceManager.GetString("ShipperName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SoftwareVersion() As String
            Get
                Return ResourceManager.GetString("SoftwareVersion", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Stopped() As String
            Get
                Return ResourceManager.GetString("Stopped", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property t2ActivationDate() As String
            Get
                Return ResourceManager.GetString("t2ActivationDate", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property t2Alert1() As String
            Get
                Return ResourceManager.GetString("t2Alert1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property t2Alert2() As String
            Get
                Return ResourceManager.GetString("t2Alert2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property t2AverageTemperature() As String
            Get
                Return ResourceManager.GetString("t2AverageTemperature", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property t2CoolDownPeriod() As String
            Get
                Return ResourceManager.GetString("t2CoolDownPeriod", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property t2DegreeMinutes1() As String
            Get
                Return ResourceManager.GetString("t2DegreeMinutes1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property t2DegreeMinutes2() As String
            Get
                Return ResourceManager.GetString("t2DegreeMinutes2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property t2DetailedAlertInformation() As String
            Get
                Return ResourceManager.GetString("t2DetailedAlertInformation", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property T2LabelSerialNumber() As String
            Get
                Return ResourceManager.GetString("T2LabelSerialNumber", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property t2LabelType() As String
            Get
                Return ResourceManager.GetString("t2LabelType", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property t2MaxTemper() As String
            Get
                Return ResourceManager.GetString("t2MaxTemper", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property t2MinTemper() As String
            Get
                Return ResourceManager.GetString("t2MinTemper", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property t2MKT() As String
            Get
                Return ResourceManager.GetString("t2MKT", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property t2WeldaRioLabelType() As String
            Get
                Return ResourceManager.GetString("t2WeldaRioLabelType", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property t2RecvDate() As String
            Get
                Return ResourceManager.GetString("t2RecvDate", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property t2RecvLoc() As String
            Get
                Return ResourceManager.GetString("t2RecvLoc", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property t2ReportTitle() As String
            Get
                Return ResourceManager.GetString("t2ReportTitle", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property t2ShippingInformation() As String
            Get
                Return ResourceManager.GetString("t2ShippingInformation", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property t2StdDev() As String
            Get
                Return ResourceManager.GetString("t2StdDev", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property t2TemperatureInformation() As String
            Get
                Return ResourceManager.GetString("t2TemperatureInformation", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property t2TimeOutsideAlert1() As String
            Get
                Return ResourceManager.GetString("t2TimeOutsideAlert1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property t2TimeOutsideAlert2() As String
            Get
                Return ResourceManager.GetString("t2TimeOutsideAlert2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property t2TimeZone() As String
            Get
                Return ResourceManager.GetString("t2TimeZone", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property t2TotalNumberOfAlerts() As String
            Get
                Return ResourceManager.GetString("t2TotalNumberOfAlerts", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property t2TotalTimeWithinLimits() As String
            Get
                Return ResourceManager.GetString("t2TotalTimeWithinLimits", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TimeColumnLabel() As String
            Get
                Return ResourceManager.GetString("TimeColumnLabel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property UpperLimitLabel() As String
            Get
                Return ResourceManager.GetString("UpperLimitLabel", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
