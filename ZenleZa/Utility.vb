''' <summary>
''' Shared helpers for the application: the version string, the first usable IP address, temperature
''' conversion and formatting, product number formatting, and logging through My.Application.Log.
''' The version text is built from the entry assembly's version, where special revision numbers
''' become ALPHA, BETA or GAMMA. TraceException includes that version in every error entry.
''' </summary>
Public Module Utility
    ''' <summary>
    ''' Starts as "Major.Minor.Build."; the module constructor then appends the revision part.
    ''' </summary>
    Private _version As String = Reflection.Assembly.GetEntryAssembly.GetName.Version.Major.ToString & "." & _
                                  Reflection.Assembly.GetEntryAssembly.GetName.Version.Minor.ToString & "." & _
                                  Reflection.Assembly.GetEntryAssembly.GetName.Version.Build.ToString & "."

    Sub New()
        If Reflection.Assembly.GetEntryAssembly.GetName.Version.Revision = AlphaVersionDesignation Then
            _version &= "ALPHA"
        ElseIf Reflection.Assembly.GetEntryAssembly.GetName.Version.Revision = BetaVersionDesignation Then
            _version &= "BETA"
        ElseIf Reflection.Assembly.GetEntryAssembly.GetName.Version.Revision = GammaVersionDesignation Then
            _version &= "GAMMA"
        Else
            _version &= Reflection.Assembly.GetEntryAssembly.GetName.Version.Revision.ToString
        End If
    End Sub

    ''' <summary>
    ''' The getter rebuilds the string on every read, overwriting _version. Example: version
    ''' 1.2.3.9998 reads as "1.2.3.BETA".
    ''' </summary>
    Public Property ApplicationVersion As String
        Get
            _version = Reflection.Assembly.GetEntryAssembly.GetName.Version.Major.ToString & "." & _
                       Reflection.Assembly.GetEntryAssembly.GetName.Version.Minor.ToString & "." & _
                       Reflection.Assembly.GetEntryAssembly.GetName.Version.Build.ToString & "."
            If Reflection.Assembly.GetEntryAssembly.GetName.Version.Revision = AlphaVersionDesignation Then
                _version &= "ALPHA"
            ElseIf Reflection.Assembly.GetEntryAssembly.GetName.Version.Revision = BetaVersionDesignation Then
                _version &= "BETA"
            ElseIf Reflection.Assembly.GetEntryAssembly.GetName.Version.Revision = GammaVersionDesignation Then
                _version &= "GAMMA"
            Else
                _version &= Reflection.Assembly.GetEntryAssembly.GetName.Version.Revision.ToString
            End If
            Return _version
        End Get
        Private Set(ByVal value As String)
            _version = value
        End Set
    End Property

    Public Const DecimalPlaces As Integer = 1

    Public Const AlphaVersionDesignation As Integer = 9997
    Public Const BetaVersionDesignation As Integer = 9998
    Public Const GammaVersionDesignation As Integer = 9999


    ''' <summary>
    ''' Returns the first unicast address of the first adapter that is up and not loopback, whatever
    ''' its address family. Any exception gives an empty string.
    ''' </summary>
    Public Function GetIPAddress() As String
        Dim result As String = String.Empty

        Try
            Dim allNics() As System.Net.NetworkInformation.NetworkInterface
            allNics = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()

            For Each adapter As System.Net.NetworkInformation.NetworkInterface In allNics
                If adapter.NetworkInterfaceType <> System.Net.NetworkInformation.NetworkInterfaceType.Loopback And _
                        adapter.OperationalStatus = System.Net.NetworkInformation.OperationalStatus.Up Then
                    Dim Addresses As System.Net.NetworkInformation.UnicastIPAddressInformationCollection = adapter.GetIPProperties().UnicastAddresses
                    If Addresses.Count > 0 Then
                        result = Addresses(0).Address.ToString
                        Exit For
                    End If
                End If
            Next

        Catch ex As Exception

        End Try

        Return result
    End Function

    Public Function CelsiusToFahrenheit(ByVal celsius As Decimal) As Decimal
        ' Example: 25 gives 77.
        Return celsius * 1.8D + 32
    End Function

    ''' <summary>
    ''' The default is one decimal place, so 25.46 with Celsius gives "25.5 °C". The number is
    ''' formatted with the current culture.
    ''' </summary>
    Public Function FormatTemperatureString(ByVal temp As Decimal, ByVal isCelsius As Boolean, Optional ByVal asInteger As Boolean = False) As String
        ' U+00B0, the degree sign, whatever the system ANSI code page.
        Dim symbol As Char = ChrW(&HB0)
        Dim format As String

        If asInteger Then
            format = "N0"
        Else
            format = "N" & DecimalPlaces.ToString
        End If

        Return temp.ToString(format) & " " & symbol & CStr(IIf(isCelsius, "C", "F"))
    End Function

    ''' <summary>
    ''' Inserts a dash after the fifth part-number character. Example: "123456" and "7890" give
    ''' "12345-67890". The part number needs at least five characters. If either argument is
    ''' Nothing, the result is an empty string.
    ''' </summary>
    Public Function GetProductNumberString(ByVal partNumber As String, ByVal customerNumber As String) As String
        Dim sb As New System.Text.StringBuilder
        'if neither part number nor customer number is null then
        If Not partNumber Is Nothing And Not customerNumber Is Nothing Then
            'add first five digits of part number
            sb.Append(partNumber.Substring(0, 5))
            'add '-'
            sb.Append("-"c)
            'add remaining part number digits
            sb.Append(partNumber.Substring(5))
            'add customer number
            sb.Append(customerNumber)
        End If
        Return sb.ToString
    End Function

    Public Function DegreeMinutesCelsiusToFahrenheit(ByVal celsiusValue As Decimal) As Decimal
        ' Only the scale applies here, with no 32 offset. Example: 10 gives 18.
        Return celsiusValue * 1.8D
    End Function

    ''' <summary>
    ''' Appends the exception type, message, stack trace and application version. The entry is
    ''' logged as Critical when fatal and as Error otherwise.
    ''' </summary>
    Public Sub TraceException(userMsg As String, ex As Exception, Optional fatal As Boolean = False)
        userMsg &= vbCrLf & _
                "Exception: " & ex.GetType.ToString & " " & ex.Message & "  Stacktrace follows:" & vbCrLf & ex.StackTrace & vbCrLf & _
                "Software version " & ApplicationVersion & "  Log time: "

        My.Application.Log.WriteEntry(userMsg, IIf(fatal, TraceEventType.Critical, TraceEventType.Error))
    End Sub

    Public Sub TraceWarning(message As String)
        My.Application.Log.WriteEntry(message, TraceEventType.Warning)
    End Sub

    ''' <summary>
    ''' Returns the full log file name of the first file trace listener, or an empty string if there
    ''' is none.
    ''' </summary>
    Public Function GetLogFileFolder() As String
        Dim logfile As String = String.Empty

        With My.Application.Log.TraceSource
            For Each traceListener In .Listeners
                If TypeOf (traceListener) Is Logging.FileLogTraceListener Then
                    logfile = DirectCast(traceListener, Logging.FileLogTraceListener).FullLogFileName
                    Exit For
                End If
            Next
        End With

        Return logfile
    End Function

End Module
