' Builds the in-memory model of one label and turns it into an XML report string. Its three child
' collections keep each child's Label back-reference pointing at the owning label through
' CollectionChanged handlers. Two soft-data lists are computed lazily by GenerateSoftData on first
' read and then cached in private fields. ToXml reads the header, receiving info, statistics and
' those soft-data lists to build one LabelTTI element, adding each optional section only when it
' has content. ReceivingInfo holds receipt details, and its receipt time can only be set in UTC
' through SetReceivingDateTime.
Imports System.Text
Imports System.Xml.Linq
Imports System.IO
Imports System.Collections.Specialized

Partial Public Class Label
    Public Overridable Property SerialNumber As String
    Public Overridable Property LabelData As Byte()
    ''' <summary>
    ''' Read by GetReceivedOrStopDate together with IsFull: when either is set, the last logged
    ''' point's time stands in for the receipt time.
    ''' </summary>
    Public Overridable Property IsStopped As Boolean
    Public Overridable Property IsFull As Boolean
    ''' <summary>
    ''' These three start as new instances, so ToXml and the other members can dereference
    ''' Statistics, Header and ReceivingInfo without null checks unless a caller assigns Nothing.
    ''' </summary>
    Public Overridable Property Statistics As Statistics = New Statistics()
    Public Overridable Property Header As LabelHeader = New LabelHeader()
    Public Overridable Property ReceivingInfo As ReceivingInfo = New ReceivingInfo()

    Private _dataPoints As ICollection(Of DataPoint)
    ''' <summary>
    ''' On first read the getter creates a FixupCollection wired to FixupDataPoints, so items added
    ''' through it get their Label set to this label.
    ''' </summary>
    Public Overridable Property DataPoints As ICollection(Of DataPoint)
        Get
            If _dataPoints Is Nothing Then
                Dim newCollection As New FixupCollection(Of DataPoint)
                AddHandler newCollection.CollectionChanged, AddressOf FixupDataPoints
                _dataPoints = newCollection
            End If
            Return _dataPoints
        End Get
        Set(ByVal value As ICollection(Of DataPoint))
            ' Assigning the same instance again is a no-op, which avoids attaching the handler
            ' twice and running FixupDataPoints twice per change.
            If _dataPoints IsNot value Then
                Dim newCollection As FixupCollection(Of DataPoint)
                Dim previousValue As FixupCollection(Of DataPoint) = TryCast(_dataPoints, FixupCollection(Of DataPoint))
                If previousValue IsNot Nothing Then
                    ' Detaching from the old collection stops later edits to it from changing the
                    ' Label of items that no longer belong here.
                    RemoveHandler previousValue.CollectionChanged, AddressOf FixupDataPoints
                End If
                _dataPoints = value
                ' Only a FixupCollection gets the handler. Any other ICollection is stored as is,
                ' and edits to it leave item back-references untouched. Items already in the
                ' assigned collection are not re-pointed by this setter either.
                newCollection = TryCast(value, FixupCollection(Of DataPoint))
                If newCollection IsNot Nothing Then
                    AddHandler newCollection.CollectionChanged, AddressOf FixupDataPoints
                End If
            End If
        End Set
    End Property

    Private _alerts As ICollection(Of Alert)
    ''' <summary>
    ''' Same lazy creation and handler swapping as DataPoints, with FixupAlerts keeping each Alert's
    ''' Label in step.
    ''' </summary>
    Public Overridable Property Alerts As ICollection(Of Alert)
        Get
            If _alerts Is Nothing Then
                Dim newCollection As New FixupCollection(Of Alert)
                AddHandler newCollection.CollectionChanged, AddressOf FixupAlerts
                _alerts = newCollection
            End If
            Return _alerts
        End Get
        Set(ByVal value As ICollection(Of Alert))
            If _alerts IsNot value Then
                Dim newCollection As FixupCollection(Of Alert)
                Dim previousValue As FixupCollection(Of Alert) = TryCast(_alerts, FixupCollection(Of Alert))
                If previousValue IsNot Nothing Then
                    RemoveHandler previousValue.CollectionChanged, AddressOf FixupAlerts
                End If
                _alerts = value
                newCollection = TryCast(value, FixupCollection(Of Alert))
                If newCollection IsNot Nothing Then
                    AddHandler newCollection.CollectionChanged, AddressOf FixupAlerts
                End If
            End If
        End Set
    End Property

    Private _marks As ICollection(Of Mark)
    ''' <summary>
    ''' Same pattern again for Mark items, wired to FixupMarks.
    ''' </summary>
    Public Overridable Property Marks As ICollection(Of Mark)
        Get
            If _marks Is Nothing Then
                Dim newCollection As New FixupCollection(Of Mark)
                AddHandler newCollection.CollectionChanged, AddressOf FixupMarks
                _marks = newCollection
            End If
            Return _marks
        End Get
        Set(ByVal value As ICollection(Of Mark))
            If _marks IsNot value Then
                Dim newCollection As FixupCollection(Of Mark)
                Dim previousValue As FixupCollection(Of Mark) = TryCast(_marks, FixupCollection(Of Mark))
                If previousValue IsNot Nothing Then
                    RemoveHandler previousValue.CollectionChanged, AddressOf FixupMarks
                End If
                _marks = value
                newCollection = TryCast(value, FixupCollection(Of Mark))
                If newCollection IsNot Nothing Then
                    AddHandler newCollection.CollectionChanged, AddressOf FixupMarks
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Runs on each change to the DataPoints collection. Added items are claimed by this label, and
    ''' removed items are released.
    ''' </summary>
    Private Sub FixupDataPoints(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        If e.NewItems IsNot Nothing Then
            For Each item As DataPoint In e.NewItems
                item.Label = Me
            Next
        End If

        If e.OldItems IsNot Nothing Then
            For Each item As DataPoint In e.OldItems
                ' An item is cleared only while it still points here. If it was already added to
                ' another label's collection, it keeps that new owner.
                If item.Label Is Me Then
                    item.Label = Nothing
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Mirrors FixupDataPoints for Alert items, with the same ownership check on removal.
    ''' </summary>
    Private Sub FixupAlerts(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        If e.NewItems IsNot Nothing Then
            For Each item As Alert In e.NewItems
                item.Label = Me
            Next
        End If

        If e.OldItems IsNot Nothing Then
            For Each item As Alert In e.OldItems
                If item.Label Is Me Then
                    item.Label = Nothing
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Mirrors FixupDataPoints for Mark items.
    ''' </summary>
    Private Sub FixupMarks(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        If e.NewItems IsNot Nothing Then
            For Each item As Mark In e.NewItems
                item.Label = Me
            Next
        End If

        If e.OldItems IsNot Nothing Then
            For Each item As Mark In e.OldItems
                If item.Label Is Me Then
                    item.Label = Nothing
                End If
            Next
        End If
    End Sub

#Region "Helper Properties"
    'Helper properties to store "soft-data" generated from raw data bytes stream.
    Public Property RawData As Byte()
    ''' <summary>
    ''' Lazily filled. While the cache field is Nothing, GenerateSoftData is called first, and later
    ''' reads return the same list without regenerating.
    ''' </summary>
    Public ReadOnly Property SoftDataPoints As List(Of SoftDataPoint)
        Get
            If _softDataPoints Is Nothing Then
                GenerateSoftData()
            End If
            Return _softDataPoints
        End Get
    End Property


    ''' <summary>
    ''' Shares the lazy path with SoftDataPoints, so reading either property first triggers one
    ''' GenerateSoftData call that both fields depend on.
    ''' </summary>
    Public ReadOnly Property SoftDataMarkIndices As List(Of Integer)
        Get
            If _softDataMarkIndices Is Nothing Then
                GenerateSoftData()
            End If
            Return _softDataMarkIndices
        End Get
    End Property

    ''' <summary>
    ''' One logged reading. PQIPercent is nullable, and ToXml writes an empty attribute when it has
    ''' no value.
    ''' </summary>
    Public Structure SoftDataPoint

        Public Property Time As DateTime
        Public Property Temp As Decimal
        Public Property PQIPercent As Single?

    End Structure
#End Region

    ''' <summary>
    ''' Returns the time of the last soft data point when the label is full or stopped, and the
    ''' receipt time otherwise. With no soft data points it always falls back to the receipt time,
    ''' which is DateTime.MinValue until SetReceivingDateTime has been called.
    ''' </summary>
    Public Function GetReceivedOrStopDate() As DateTime
        If SoftDataPoints.Count > 0 Then
            Return IIf(IsFull Or IsStopped, SoftDataPoints(SoftDataPoints.Count - 1).Time, ReceivingInfo.ReceivedDateTime)
        Else
            Return ReceivingInfo.ReceivedDateTime
        End If
    End Function

    ''' <summary>
    ''' Builds a LabelTTI root holding its attributes and a Label element. It then appends Alerts,
    ''' AlertEvents, Marks, Statistics and TemperatureLog in that order, each only when its
    ''' condition holds. The result is serialized to a string.
    ''' </summary>
    Public Function ToXml() As String
        Dim labeltti As XName = XName.Get(LABELTTIELEMENT)

        Dim alertsNode As XElement
        Dim Marksnode As XElement
        Dim labeltemplog As XElement
        Dim labels As Object()

        '<LabelTTI schemaVersion="1.0" localIP="192.168.1.1">
        labels = New Object() {New XAttribute(XName.Get(SCHEMAVERSIONATTRIBUTE), CURRENTSCHEMAVERSION), _
                           New XAttribute(XName.Get(LOCALIPATTRIBUTE), Utility.GetIPAddress()), _
                           New XElement(XName.Get(LABELELEMENT),
                               New XAttribute(XName.Get(SERIALNUMBERATTRIBUTE), SerialNumber), _
                               New XAttribute(XName.Get(PRODUCTNUMBERATTRIBUTE), GetProductNumber()), _
                               New XAttribute(XName.Get(WAITBEFOREALERTATTRIBUTE), New TimeSpan(0, Header.WaitBeforeAlert, 0)), _
                               New XAttribute(XName.Get(LABELACTIVATIONDATETIMEATTRIBUTE), Header.ActivationDate), _
                               New XAttribute(XName.Get(RECEIPTDATETIME), ReceivingInfo.ReceivedDateTime))}
        ' The root's attributes and the Label child are passed together as one object array, which
        ' the XElement constructor adds as content in array order.
        Dim xml As XElement = New XElement(labeltti, labels)

        ' Both Header.TopAlert and Header.BottomAlert must be non-null here. The Alerts element
        ' appears when at least one has an over/under type set.
        If (Header.TopAlert.IsOverAlertType IsNot Nothing) Or (Header.BottomAlert.IsOverAlertType IsNot Nothing) Then
            '<Alerts>
            '    <Alert name="1" setting="A" type="M" triggered="N" triggertemp="40.00" triggerduration="01:00"/>
            '    <Alert name="2" setting="B" type="X" triggered="Y" triggertemp="35.00" triggerduration="01:00"/>
            '</Alerts>

            alertsNode = New XElement(XName.Get(ALERTSELEMENT))
            xml.Add(alertsNode)

            ' The bottom alert is added before the top one, so when both are present name "1"
            ' precedes name "2". AddAlert skips either one whose type is unset.
            AddAlert(Header.BottomAlert, alertsNode, True)
            AddAlert(Header.TopAlert, alertsNode, False)
        End If

        ' The query is deferred, so Count below enumerates Excursions once and the loop enumerates
        ' it again.
        Dim alertEvents = From excursion In Me.Statistics.Excursions _
                          Where excursion.IsAlertEvent _
                          Select excursion

        'Alert Events
        '<AlertEvents>
        '    <AlertEvent parent="1" timestamp="2009-01-10T01:40:00Z" duration="01:00"/>
        '    <AlertEvent parent="1" timestamp="2009-01-10T02:40:00Z" duration="01:00"/>
        '</AlertEvents>
        If alertEvents.Count > 0 Then
            Dim aEvents = New XElement(XName.Get(ALERTEVENTSELEMENT))
            xml.Add(aEvents)

            For Each excursion In alertEvents
                ' parent refers back to the Alert name: a top-alert excursion gets the top name,
                ' and any other excursion gets the bottom name. Duration is taken as minutes, so
                ' 90 becomes "01:30:00".
                aEvents.Add(New XElement(XName.Get(ALERTEVENTELEMENT), _
                    New XAttribute(XName.Get(PARENTATTRIBUTE), IIf(excursion.IsTopAlertExcursion, TOPALERTNAME, BOTTOMALERTNAME)),
                    New XAttribute(XName.Get(TIMESTAMPATTRIBUTE), excursion.AlertDate), _
                    New XAttribute(XName.Get(DURATIONATTRIBUTE), New TimeSpan(0, excursion.Duration, 0))))
            Next
        End If

        ' Each mark index is written as element text, in list order. Duplicate indices would
        ' produce duplicate Mark elements.
        If SoftDataMarkIndices.Count > 0 Then
            '<Marks>
            '    <Mark>4</Mark>
            '    <Mark>238</Mark>
            '    <Mark>350</Mark>
            '</Marks>
            Marksnode = New XElement(XName.Get(MARKSELEMENT))
            xml.Add(Marksnode)

            For Each index In SoftDataMarkIndices
                Marksnode.Add(New XElement(XName.Get(MARKELEMENT), index))
            Next
        End If

        ' ReceivedDateTime stays at DateTime.MinValue until SetReceivingDateTime runs, so
        ' Statistics is only written once a receipt time has been recorded.
        If ReceivingInfo.ReceivedDateTime > DateTime.MinValue Then
            '<Statistics MinimumTemperature="10.09" MaximumTemperature="18.00" AverageTemperature="14.53 AlertTopDegreeMinutes=""  AlertBottomDegreeMinutes="" 
            'StandardDeviation="0.54" MeanKineticTemperature="18.15" TimeOutsideTopAlert=""  TimeOutsideBottomAlert="" TimeWithinSpec="00.00:00:00"/>

            Dim timeoutsidehighalert As String = String.Empty
            Dim timeoutsidelowalert As String = String.Empty
            ' Whole minutes are turned into a TimeSpan string, so 125 becomes "02:05:00". With no
            ' value, the attribute is written empty rather than left out.
            If Statistics.TimeOutsideUpperAlert Is Nothing = False Then
                timeoutsidehighalert = New TimeSpan(0, Statistics.TimeOutsideUpperAlert.Value, 0).ToString()
            End If

            If Statistics.TimeOutsideLowerAlert Is Nothing = False Then
                timeoutsidelowalert = New TimeSpan(0, Statistics.TimeOutsideLowerAlert.Value, 0).ToString()
            End If

            ' Missing nullable statistics become empty-string attributes, so every Statistics
            ' attribute is always present. TimeWithinSpec is also converted from minutes to a
            ' TimeSpan.
            xml.Add(New XElement(XName.Get("Statistics"),
            New XAttribute(XName.Get("MinimumTemperature"), IIf(Statistics.MinimumTemperature IsNot Nothing, Statistics.MinimumTemperature, "")),
            New XAttribute(XName.Get("MaximumTemperature"), IIf(Statistics.MaximumTemperature IsNot Nothing, Statistics.MaximumTemperature, "")),
            New XAttribute(XName.Get("AverageTemperature"), Statistics.AverageTemperature),
            New XAttribute(XName.Get("AlertTopDegreeMinutes"), IIf(Statistics.AlertTopDegreeMinutes IsNot Nothing, Statistics.AlertTopDegreeMinutes, "")),
            New XAttribute(XName.Get("AlertBottomDegreeMinutes"), IIf(Statistics.AlertBottomDegreeMinutes IsNot Nothing, Statistics.AlertBottomDegreeMinutes, "")),
            New XAttribute(XName.Get("StandardDeviation"), Statistics.StandardDeviation),
            New XAttribute(XName.Get("MeanKineticTemperature"), IIf(Statistics.MeanKineticTemperature IsNot Nothing, Statistics.MeanKineticTemperature, "")),
            New XAttribute(XName.Get("TimeOutsideTopAlert"), timeoutsidehighalert),
            New XAttribute(XName.Get("TimeOutsideBottomAlert"), timeoutsidelowalert),
            New XAttribute(XName.Get("TimeWithinSpec"), New TimeSpan(0, Statistics.TimeWithinSpec, 0))
            ))
        End If


        ' One Point per soft data point, in list order. A missing PQI percentage becomes an empty
        ' PQIPct attribute.
        If SoftDataPoints.Count > 0 Then
            'Temperature Log

            '<TemperatureLog>
            '<Point temp="24.75" time="2009-01-10T00:00:00Z"/>
            '<Point temp="24.75" time="2009-01-10T00:05:00Z"/>
            '</TemperatureLog>
            labeltemplog = New XElement(XName.Get(TEMPERATURELOGELEMENT))
            xml.Add(labeltemplog)

            For Each point In SoftDataPoints
                labeltemplog.Add(New XElement(XName.Get(POINTELEMENT),
                       New XAttribute(XName.Get(TIMEATTRIBUTE), point.Time),
                       New XAttribute(XName.Get(TEMPATTRIBUTE), point.Temp),
                       New XAttribute(XName.Get(PQIPERCENTATTRIBUTE), IIf(point.PQIPercent IsNot Nothing, point.PQIPercent, ""))))
            Next
        End If

        Dim stringBuilder As StringBuilder = New StringBuilder()
        ' XElement.Save writes through the StringWriter into stringBuilder, and the Using block
        ' disposes the writer before the text is read.
        Using writer As StringWriter = New StringWriter(stringBuilder)
            xml.Save(writer)
        End Using

        Return stringBuilder.ToString()
    End Function

    ''' <summary>
    ''' Writes one Alert element from a setting, or nothing when IsOverAlertType is Nothing.
    ''' isBottomAlert only picks the name attribute. The setting and type codes come from
    ''' IsOverAlertType.Value and IsConsecutive, and DelayBeforeAlert is read as minutes.
    ''' </summary>
    Private Shared Sub AddAlert(ByVal alertSetting As AlertSettings, ByVal alertsNode As XElement, ByVal isBottomAlert As Boolean)
        If (alertSetting.IsOverAlertType IsNot Nothing) Then
            alertsNode.Add(New XElement(XName.Get(ALERTELEMENT),
            New XAttribute(XName.Get(NAMEATTRIBUTE), IIf(isBottomAlert, BOTTOMALERTNAME, TOPALERTNAME)), _
            New XAttribute(XName.Get(SETTINGATTRIBUTE), IIf(alertSetting.IsOverAlertType.Value, OVERALERTSETTING, UNDERALERTSETTING)), _
            New XAttribute(XName.Get(TYPEATTRIBUTE), IIf(alertSetting.IsConsecutive, CONSECUTIVETYPE, CUMULATIVETYPE)), _
            New XAttribute(XName.Get(TRIGGEREDATTRIBUTE), IIf(alertSetting.IsTriggered, ISTRIGGEREDSETTING, ISNOTTRIGGEREDSETTING)), _
            New XAttribute(XName.Get(TRIGGERTEMPATTRIBUTE), alertSetting.TemperatureLimit), _
            New XAttribute(XName.Get(TRIGGERDURATIONATTRIBUTE), New TimeSpan(0, alertSetting.DelayBeforeAlert, 0))))
        End If
    End Sub

    ''' <summary>
    ''' Splits PartNumber after its fifth character with a dash and appends CustomerNumber. For
    ''' example, "ABCDE12" and "77" give "ABCDE-1277". PartNumber must have at least five
    ''' characters, or Substring throws.
    ''' </summary>
    Private Function GetProductNumber() As String
        Dim productNumber As StringBuilder = New StringBuilder()
        productNumber.Append(Header.PartNumber.Substring(0, 5))
        productNumber.Append("-"c)
        productNumber.Append(Header.PartNumber.Substring(5))
        productNumber.Append(Header.CustomerNumber)
        Return productNumber.ToString()
    End Function

    ''' <summary>
    ''' PQI counts as enabled when any of the three coefficients is nonzero. All three must be zero
    ''' for it to be off.
    ''' </summary>
    Public Function IsPQIEnabled() As Boolean
        Return (Header.PQICoefficientA <> 0) Or
         (Header.PQICoefficientB <> 0) Or
         (Header.PQICoefficientC <> 0)
    End Function

#Region " - XML constants - "
    ''' <summary>
    ''' Element and attribute names and code values used by ToXml and AddAlert. Changing any of them
    ''' changes the XML that is produced.
    ''' </summary>
    Private Const LABELTTIELEMENT As String = "LabelTTI"
    Private Const SCHEMAVERSIONATTRIBUTE As String = "schemaVersion"
    Private Const CURRENTSCHEMAVERSION As String = "1.0"
    Private Const LOCALIPATTRIBUTE As String = "localIP"
    Private Const LABELELEMENT As String = "Label"
    Private Const SERIALNUMBERATTRIBUTE As String = "SerialNumber"
    Private Const PRODUCTNUMBERATTRIBUTE As String = "ProductNumber"
    Private Const WAITBEFOREALERTATTRIBUTE As String = "WaitBeforeAlert"
    Private Const LABELACTIVATIONDATETIMEATTRIBUTE As String = "LabelActivationDateTime"
    Private Const RECEIPTDATETIME As String = "ReceiptDateTime"
    Private Const ALERTSELEMENT As String = "Alerts"
    Private Const ALERTELEMENT As String = "Alert"
    Private Const MARKSELEMENT As String = "Marks"
    Private Const MARKELEMENT As String = "Mark"
    Private Const NAMEATTRIBUTE As String = "name"
    ''' <summary>
    ''' The alert names double as the parent values in AlertEvent elements, so the two must stay in
    ''' step.
    ''' </summary>
    Private Const BOTTOMALERTNAME As String = "1"
    Private Const TOPALERTNAME = "2"
    Private Const SETTINGATTRIBUTE As String = "setting"
    Private Const OVERALERTSETTING As String = "A"
    Private Const UNDERALERTSETTING As String = "B"
    Private Const TYPEATTRIBUTE As String = "type"
    Private Const CONSECUTIVETYPE As String = "X"
    Private Const CUMULATIVETYPE As String = "M"
    Private Const TRIGGEREDATTRIBUTE As String = "triggered"
    Private Const ISTRIGGEREDSETTING = "Y"
    Private Const ISNOTTRIGGEREDSETTING = "N"
    Private Const TRIGGERTEMPATTRIBUTE As String = "triggertemp"
    Private Const TRIGGERDURATIONATTRIBUTE As String = "triggerduration"
    Private Const ALERTEVENTSELEMENT As String = "AlertEvents"
    Private Const ALERTEVENTELEMENT As String = "AlertEvent"
    Private Const PARENTATTRIBUTE As String = "parent"
    Private Const TIMESTAMPATTRIBUTE As String = "timestamp"
    Private Const DURATIONATTRIBUTE As String = "duration"
    Private Const TEMPERATURELOGELEMENT As String = "TemperatureLog"
    Private Const POINTELEMENT As String = "Point"
    Private Const TIMEATTRIBUTE As String = "time"
    Private Const TEMPATTRIBUTE As String = "temp"
    Private Const PQIPERCENTATTRIBUTE As String = "PQIPct"
#End Region

    ''' <summary>
    ''' Cache fields behind SoftDataPoints and SoftDataMarkIndices. Nothing here means not yet
    ''' generated.
    ''' </summary>
    Private _softDataPoints As List(Of SoftDataPoint)
    Private _softDataMarkIndices As List(Of Integer)

End Class


''' <summary>
''' Holds receipt details for a label. The receipt time is read-only from outside and is set only
''' through SetReceivingDateTime.
''' </summary>
Public Class ReceivingInfo

    Private _receivedDateTime As DateTime
    Public Property ReceivedDateTime As DateTime
        Get
            Return _receivedDateTime
        End Get
        Private Set(ByVal value As DateTime)
            _receivedDateTime = value
        End Set
    End Property

    ''' <summary>
    ''' Accepts only DateTimeKind.Utc values, so a Local or Unspecified time throws
    ''' ArgumentException and leaves the stored receipt time unchanged.
    ''' </summary>
    Public Sub SetReceivingDateTime(ByVal receiptDate As DateTime)
        If receiptDate.Kind <> DateTimeKind.Utc Then
            Throw New ArgumentException("Label ReceivingDateTime Kind must be set to DateTimeKind.Utc.")
        Else
            ReceivedDateTime = receiptDate
        End If
    End Sub

    Public Property ReceivedLocation As String
    Public Property PulpTemperature As Decimal?
    Public Property ShipperName As String
    Public Property PONumber As String
    Public Property SalesOrderNumber As String
    Public Property CustomField1 As String
    Public Property CustomField2 As String
    Public Property CustomField3 As String
    Public Property Notes As String
    Public Property CustomField4 As String

End Class
