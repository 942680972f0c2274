''' <summary>
''' Holds the program's shared state and constants and builds that state at start-up. InitHW fills
''' the device-type name, suffix and significant-digit tables, creates the dictionaries and timers,
''' and then loads the settings from xapmcsWebControl.ini through InitINIVariables. Each setting
''' goes through SetIniValue one key at a time. Its hostip case fills HostDictionary and
''' ThermostatDictionary before InitSensorDictionary adds 40 channel sensors per host and resolves
''' delta links. SaveSensors writes sensor and host state back to the same INI sections
''' InitSensorDictionary reads, in the same semicolon-separated field order. Helpers parse numbers,
''' dates, type codes and HTML text, and send logging through the shared hs object.
''' </summary>
Module Common

    ''' <summary>
    ''' The shared application object; every INI read, INI write and log call in this module goes
    ''' through it.
    ''' </summary>
    Public hs As New xapHTTPTray.Application
    Public gXapSource As String

    Public Const gPLC As Boolean = True

    Public Const DigitalType As Short = 0
    Public Const OutputType As Short = 1
    Public Const AnalogType As Short = 2
    Public Const VariableType As Short = 3
    Public Const Scaling As Single = 100
    Public Const ENABLE_ECHO As Boolean = False

    Public gX10Enabled As Boolean
    Public gIREnabled As Boolean
    Public gIOEnabled As Boolean
    ''' <summary>
    ''' InitHW sets this to Nothing; the application object used throughout this module is hs, not
    ''' this field.
    ''' </summary>
    Public gHS As Object

    Public Const ALL_UNITS_OFF As Short = 0
    Public Const ALL_LIGHTS_ON As Short = 1
    Public Const UON As Short = 2
    Public Const UOFF As Short = 3
    Public Const UDIM As Short = 4
    Public Const UBRIGHT As Short = 5
    Public Const ALL_LIGHTS_OFF As Short = 6
    Public Const EXTENDED_CODE As Short = 7
    Public Const HAIL_REQUEST As Short = 8
    Public Const HAIL_ACK As Short = 9
    Public Const PRESET_DIM_1 As Short = 10
    Public Const PRESET_DIM_2 As Short = 11
    Public Const X_DATA_XFER As Short = 12
    Public Const STATUS_ON As Short = 13
    Public Const STATUS_OFF As Short = 14
    Public Const STATUS_REQUEST As Short = 15
    Public Const DIM_TO_OFF As Short = 16
    Public Const NO_X10 As Short = 17

    Public Const X10_ANY As Short = 18
    Public Const VALUE_SET As Short = 19
    Public gRequestingWebControlData As Boolean

    Public Const EV_TYPE_X10 As Short = 1
    Public Const EV_TYPE_LOG As Short = 2
    Public Const EV_5 As Short = 5
    Public Const UI_DROP_LIST As Short = 1
    Public Const UI_TEXT_BOX As Short = 2
    Public Const UI_CHECK_BOX As Short = 3
    Public Const UI_BUTTON As Short = 4
    Public Const UI_LABEL As Short = 5

    Public Const IOTYPE_INPUT As Short = 0
    Public Const IOTYPE_OUTPUT As Short = 1
    Public Const IOTYPE_ANALOG_INPUT As Short = 2
    Public Const IOTYPE_VARIABLE As Short = 3
    Public Const IOTYPE_CONTROL As Short = 4

    Public Const REQUEST_INPUT As Short = 0
    Public Const REQUEST_OUTPUT As Short = 1
    Public Const REQUEST_QUERY As Short = 2
    Public Const REQUEST_SEARCH As Short = 3
    Public Const REQUEST_PORTS As Short = 4

    Public Const IGNORE_ACCEPT As Short = 0
    Public Const IGNORE_IGNORE As Short = 1
    Public Const IGNORE_REJECT As Short = 2

    Public Const CAL_BIAS As Short = 0
    Public Const CAL_FILTER As Short = 1
    Public Const CAL_LL As Short = 2
    Public Const CAL_UL As Short = 3

    ''' <summary>
    ''' Indexes into a sensor's Value and ReportedValue arrays. Some names share a slot:
    ''' CHANNEL_DELTA and CHANNEL_STAGE2 are both 2, and CHANNEL_STAGE1 and CHANNEL_SWITCH are both
    ''' 3. Slots 0 to 3 are the four fields saved in VALUE and REPORTED. CAL uses slots 7, 8, 9, 4,
    ''' 5 and 16.
    ''' </summary>
    Public Const CHANNEL_VALUE As Short = 0
    Public Const CHANNEL_RATE As Short = 1
    Public Const CHANNEL_DELTA As Short = 2
    Public Const CHANNEL_STAGE2 As Short = 2
    Public Const CHANNEL_STAGE1 As Short = 3
    Public Const CHANNEL_SWITCH As Short = 3
    Public Const CHANNEL_SWITCH_LL As Short = 4
    Public Const CHANNEL_SWITCH_UL As Short = 5
    Public Const CHANNEL_CUM As Short = 6
    Public Const CHANNEL_BIAS As Short = 7
    Public Const CHANNEL_FILTER As Short = 8
    Public Const CHANNEL_RATE_FILTER As Short = 9
    Public Const CHANNEL_LL_ON As Short = 10
    Public Const CHANNEL_UL_OFF As Short = 11
    Public Const CHANNEL_INVERT As Short = 12
    Public Const CHANNEL_DELAY As Short = 13
    Public Const CHANNEL_EMAIL_ENABLE As Short = 14
    Public Const CHANNEL_EMAIL As Short = 15
    Public Const CHANNEL_DELTA_SENSOR As Short = 16
    Public Const CHANNEL_LAST As Short = 16

    ''' <summary>
    ''' Single-character strings so they can be appended to a host key; thermostat keys are
    ''' KeyFromIP(ip) &amp; MODULE_SETPOINT &amp; 1..4, the same shape as the sensor keys
    ''' InitSensorDictionary builds for channel group 5.
    ''' </summary>
    Public Const MODULE_TEMPERATURE As String = "0"
    Public Const MODULE_HUMIDITY As String = "1"
    Public Const MODULE_ANALOG As String = "2"
    Public Const MODULE_SWITCH As String = "3"
    Public Const MODULE_RELAY As String = "4"
    Public Const MODULE_SETPOINT As String = "5"
    Public Const MODULE_VAR As String = "6"
    Public Const MODULE_TIMER As String = "7"

    Public Const STAGE_1 As Short = 0
    Public Const STAGE_2 As Short = 1

    Public Const ERR_NONE As Short = 0
    Public Const ERR_SEND As Short = 1
    Public Const ERR_INIT As Short = 2

    Public Const WIND_MPH = 0
    Public Const WIND_KPH = 1
    Public Const WIND_KNOTS = 2

    Public Const ForAppending As Short = 8
    Public Const ForReading As Short = 1

    Public Const adStateClosed As Short = 0
    Public Const adStateConnecting As Short = 2
    Public Const adStateExecuting As Short = 4
    Public Const adStateFetching As Short = 8
    Public Const adStateOpen As Short = 1
    Public Const adOpenDynamic As Short = 2
    Public Const adLockOptimistic As Short = 3
    Public Const adCmdTable As Short = 2
    Public Const adCmdText As Short = 1
    Public Const adInteger As Short = 3
    Public Const adDate As Short = 7
    Public Const adLongVarWChar As Short = 203
    Public Const adVarWChar As Short = 202
    Public Const adKeyPrimary As Short = 1
    Public Const adColNullable As Short = 2
    Public Const adBoolean As Short = 11
    Public Const adUseClient As Short = 3
    Public Const adUseServer As Short = 2


    Public Const c640 As Short = 0
    Public Const c800 As Short = 1
    Public Const c1024 As Short = 2
    Public Const c1152 As Short = 3 '1152 x 864
    Public Const c1280 As Short = 4
    Public Const c1560 As Short = 5
    Public Const c2040 As Short = 6

    ''' <summary>
    ''' These constants index DeviceTypeName, Significant_Digits and gSensorTypeSuffix, and
    ''' TypeLookup and TypeLookupName return them; they must stay consecutive from 0 because each
    ''' table is filled entry by entry at these indexes and searched from 0 to its upper bound.
    ''' </summary>
    Public Const jTemperature As Short = 0
    Public Const jWindDirection As Short = 1
    Public Const jWindSpeed As Short = 2
    Public Const jWindGust As Short = 3
    Public Const jRainToday As Short = 4
    Public Const jRainRate As Short = 5
    Public Const jHumidity As Short = 6
    Public Const jHumidityRate As Short = 7
    Public Const jBarometer As Short = 8
    Public Const jBarometerRate As Short = 9
    Public Const jLightning As Short = 10
    Public Const jSwitch As Short = 11
    Public Const jRelay As Short = 12
    Public Const jIndex As Short = 13
    Public Const jDistance As Short = 14
    ''' <summary>
    ''' Entries jUser0..jUser3 of DeviceTypeName are overwritten by user0label..user3label in
    ''' SetIniValue.
    ''' </summary>
    Public Const jUser0 As Short = 15
    Public Const jUser1 As Short = 16
    Public Const jUser2 As Short = 17
    Public Const jUser3 As Short = 18
    Public Const jCumulative As Short = 19
    Public Const jVoltage As Short = 20
    Public Const jpH As Short = 21
    Public Const jBarometerAAG As Short = 22
    Public Const jMoisture As Short = 23
    Public Const jMinutes As Short = 24
    Public Const jStatus As Short = 25
    Public Const jRainMonth As Short = 26
    Public Const jDewPoint As Short = 27
    Public Const jText As Short = 28
    Public Const jGallonToday As Short = 29
    Public Const jGallonRate As Short = 30
    Public Const jWattToday As Short = 31
    Public Const jWattRate As Short = 32
    Public Const jHubSwitch As Short = 33
    Public Const jX10 As Short = 34
    Public Const jSunlight As Short = 35
    Public Const jTemperatureRate As Short = 36
    Public Const jVoltageRate As Short = 37
    Public Const jCHANNEL_SWITCH_LL As Short = 38
    Public Const jCHANNEL_SWITCH_UL As Short = 39
    Public Const jCHANNEL_CUM As Short = 40
    Public Const jCHANNEL_BIAS As Short = 41
    Public Const jCHANNEL_FILTER As Short = 42
    Public Const jCHANNEL_RATE_FILTER As Short = 43
    Public Const jCHANNEL_LL_ON As Short = 44
    Public Const jCHANNEL_UL_OFF As Short = 45
    Public Const jCHANNEL_INVERT As Short = 46
    Public Const jCHANNEL_DELAY As Short = 47
    Public Const jCHANNEL_EMAIL_ENABLE As Short = 48
    Public Const jCHANNEL_EMAIL As Short = 49
    Public Const jSetpoint As Short = 50
    Public Const jDelta As Short = 51
    Public Const jStage1 As Short = 52
    Public Const jStage2 As Short = 53

    ''' <summary>
    ''' This value equals the highest j constant, not one past it. SetSignificantDigits sizes its
    ''' default table with it, and InitHW its tmpDeviceTypeName.
    ''' </summary>
    Public Const jNextDeviceType As Short = 53
    'increment jNextDeviceType when a new device is added

    Public Const EchoBufferSize As Short = 25000
    ''' <summary>
    ''' InitHW sets this to the HTML numeric character reference for the degree sign.
    ''' </summary>
    Public Degree As String
    ''' <summary>
    ''' Decimal places per device type, indexed by the j constants; InitHW sizes it to
    ''' DeviceTypeName's upper bound before SetSignificantDigits fills it.
    ''' </summary>
    Public Significant_Digits() As Short

    Public VersionId As String

    Public SensorIndex As Short

    Public ReversePolarity As Boolean
    Public LocalTable As Boolean
    Public HumiditySensitivity As Single

    Public initializationComplete As Boolean 'set when initialization is done

    ''' <summary>
    ''' The current culture's decimal separator, worked out in InitHW from a formatted 0.5.
    ''' </summary>
    Public gDecimalCharacter As String
    Public LightningCount As Short
    Public LightningDay As Short

    Public LimitHumidity As Boolean
    Public DisableWindow As Boolean
    Public sendQueue As String
    Public MetricTemp As Boolean   'True for metric
    Public gShowSignificantDigits As Boolean
    Public DateField As String
    Public humidityRate, lastHumidity, lastHumidityDelta As Single
    Public BusyAbort As Boolean
    Public LastUpdate As Date

    Public gStateKey As Boolean
    Public gHeaderLinks As String
    Public gTCPDebug As String
    Public gDebug As String
    Public gDisplayKey As Boolean
    Public iconSize As String
    Public DebugLog As Boolean

    Public gUser0Label As String
    Public gUser1Label As String
    Public gUser2Label As String
    Public gUser3Label As String
    Public gUser0Units As String
    Public gUser1Units As String
    Public gUser2Units As String
    Public gUser3Units As String
    Public nUser0Calibration As Single
    Public nUser2Calibration As Single
    Public nWattageCalibration As Single
    Public DeviceActionCriteria As Object
    Public PersistCriteria As Object
    ''' <summary>
    ''' Keyed by host key, then a group digit, then a channel digit (see InitSensorDictionary);
    ''' SaveSensors uses the same key as the INI section name.
    ''' </summary>
    Public SensorDictionary As Dictionary(Of String, Sensor) 'collection of sensors
    Public PollDictionary As Dictionary(Of String, PollTimer) 'collection of pointers to pollTimer objects
    Public PollCounter() As Integer
    Public gGetSensorBusy As Boolean
    ''' <summary>
    ''' Keyed by the host's IP text, which is also the INI section holding that host's CHANGED and
    ''' VALUE; the hostip setting clears and rebuilds it.
    ''' </summary>
    Public HostDictionary As Dictionary(Of String, Sensor) 'collection of host devices
    ''' <summary>
    ''' Maps the key of a sensor whose CAL entry names a delta sensor to that named Sensor object;
    ''' InitSensorDictionary clears and rebuilds it on each call.
    ''' </summary>
    Public DeltaDictionary As Dictionary(Of String, Sensor) 'collection of sensors sending delta changes
    Public gExcludeBanner As Boolean
    Public gFooterTitle As Boolean
    Public oTCPClient As TCPClient
    Public gDisconnect As Boolean
    Public Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer
    Public Declare Function apiURLDownloadToFile Lib "urlmon" Alias "URLDownloadToFileA" _
                        (ByVal pCaller As Integer, ByVal szURL As String, ByVal szFileName As String, _
                        ByVal dwReserved As Integer, ByVal lpfnCB As Integer) As Integer
    ''' <summary>
    ''' Fallback for missing or unparsable dates in the INI loaders and in ToDate, and the date
    ''' inside the default SAVE string.
    ''' </summary>
    Public dDefaultDate As Date
    Public OffOn(1) As String
    Public OneWireType() As String
    Public SignficantDigits As Short
    Public Retry As Short
    Public IgnoreData As Boolean  'if true, not reporting events
    Public bChangeFeedback As Boolean    'if true, there is feedback available to display
    Public sFeedback As String     'feedback string
    Public bStillPolling As Boolean

    Public gUpper7(7), gLower(7), gROM(7), gROMCodes(7), rtsINET_Data(7) As String
    ''' <summary>
    ''' One-character type codes indexed by j constant, searched by TypeLookup after upper-casing
    ''' the input.
    ''' </summary>
    Public gSensorTypeSuffix() As String

    Public DSSampleInterval As String
    Public DS9097Queue As String
    Public DS9097PollActive As Boolean

    Public gShutdown As Boolean
    Public gShowIcons As Boolean
    Public gHSHeader As Boolean
    Public gAdapterType As String
    Public gNoSerialFilter As Boolean
    Public gShowRejected, gRetainRejected As Boolean
    Public gBackground As String
    Public gStyleSheet As String
    ''' <summary>
    ''' Display names indexed by j constant; SetSignificantDigits builds INI keys from them and
    ''' TypeLookupName matches against them.
    ''' </summary>
    Public DeviceTypeName() As String
    ''' <summary>
    ''' Loaded by the minimumhumidity setting; a value that is not numeric gives 0.
    ''' </summary>
    Public MinimumHumidity As Short
    Public SignificantDigits As Short
    ''' <summary>
    ''' For each host key K the entries are K51 to K54; the hostip setting and InitThermostat add
    ''' them and InitThermostat loads their fields.
    ''' </summary>
    Public ThermostatDictionary As Dictionary(Of String, Thermostat)
    ''' <summary>
    ''' Loaded by the simulateinterval setting; ToSingle's Single result is converted to Integer, a
    ''' non-numeric entry gives 0, and GetIniSetting is given "10" as its default.
    ''' </summary>
    Public gSimulateInterval As Integer
    ''' <summary>
    ''' The sendbscinfo setting stores Val of its text here, resets gSendBSCinfoCount to the same
    ''' number, and enables BSCTimer only when it is above 0.
    ''' </summary>
    Public gSendBSCinfo As Integer
    Public gSendBSCinfoCount As Integer
    Public gSMTPPort As String
    ''' <summary>
    ''' These nine thresholds each come from their own setting through ToSingle with fallback 1, so
    ''' a missing or non-numeric entry yields 1.
    ''' </summary>
    Public gAnalogDelta, gTemperatureDelta, gHumidityDelta As Single
    Public gAnalogRateDelta, gTemperatureRateDelta, gHumidityRateDelta As Single
    Public gAnalogDeltaDelta, gTemperatureDeltaDelta, gHumidityDeltaDelta As Single
    Public gSetupChangesHappening As Boolean
    Public gHTTPPort As String
    Public gEchoText As String
    Public gDateMMDDYY As Boolean 'true if local sys date is read as MM/DD/YY

    ''' <summary>
    ''' Builds all shared tables and state in a fixed order and returns "" on success. The type
    ''' tables come first because SetSignificantDigits and the user-label settings index them. The
    ''' dictionaries and BSCTimer come before InitINIVariables because the hostip and sendbscinfo
    ''' settings use them. initializationComplete is set only after the settings and sensors are
    ''' loaded.
    ''' </summary>
    Public Function InitHW(ByRef Port As Integer) As String

        Dim sModuleINIKeys As String
        Dim tmpStrArray() As String
        Dim k As Short
        Dim sb As New FastString

10:     On Error GoTo L1

        ' Set first so the INI loaders have a fallback date; "1/1/2000" reads the same whether or
        ' not ToDate swaps day and month.
        dDefaultDate = ToDate("1/1/2000")
        ' IsDate accepts "12/30/2000" only when the current culture reads the first field as the
        ' month, because 30 cannot be a month; a day-first culture gives False.
        gDateMMDDYY = IsDate("12/30/2000")

20:     gHS = Nothing

60:     Dim tmpDeviceTypeName(jNextDeviceType) As String
        ' The bound equals jStage2. A new j constant needs jNextDeviceType raised, or its
        ' assignment fails and the error handler skips the rest of InitHW.
        tmpDeviceTypeName(jTemperature) = "Temperature"
        tmpDeviceTypeName(jWindDirection) = "Wind Direction"
        tmpDeviceTypeName(jWindSpeed) = "Wind Speed"
        tmpDeviceTypeName(jWindGust) = "Wind Gust"
        tmpDeviceTypeName(jRainToday) = "Rain Today"
        tmpDeviceTypeName(jRainRate) = "Rain Rate"
        tmpDeviceTypeName(jHumidity) = "Humidity"
        tmpDeviceTypeName(jHumidityRate) = "Humidity Rate"
        tmpDeviceTypeName(jBarometer) = "Barometer"
        tmpDeviceTypeName(jBarometerRate) = "Baro Trend"
        tmpDeviceTypeName(jLightning) = "Lightning"
        tmpDeviceTypeName(jSwitch) = "Switch"
        tmpDeviceTypeName(jRelay) = "Relay"
        tmpDeviceTypeName(jIndex) = "Index"
        tmpDeviceTypeName(jDistance) = "Distance"
        tmpDeviceTypeName(jUser0) = "User1"
        tmpDeviceTypeName(jUser1) = "User2"
        tmpDeviceTypeName(jUser2) = "User3"
        tmpDeviceTypeName(jUser3) = "User4"
        tmpDeviceTypeName(jCumulative) = "Cumulative On"
        tmpDeviceTypeName(jVoltage) = "Voltage"
        tmpDeviceTypeName(jpH) = "pH"
        tmpDeviceTypeName(jBarometerAAG) = "Barometer-AAG"
        tmpDeviceTypeName(jMoisture) = "Moisture"
        tmpDeviceTypeName(jMinutes) = "Minutes"
        tmpDeviceTypeName(jStatus) = "Status"
        tmpDeviceTypeName(jRainMonth) = "Rain Month"
        tmpDeviceTypeName(jDewPoint) = "Dew Point"
        tmpDeviceTypeName(jText) = "Text"
        tmpDeviceTypeName(jGallonToday) = "Water Flow"
        tmpDeviceTypeName(jGallonRate) = "Water Flow Rate"
        tmpDeviceTypeName(jWattToday) = "Wattage Today"
        tmpDeviceTypeName(jWattRate) = "Wattage Rate"
        tmpDeviceTypeName(jHubSwitch) = "Hub Switch"
        tmpDeviceTypeName(jX10) = "X10"
        tmpDeviceTypeName(jSunlight) = "Sunlight"
        tmpDeviceTypeName(jTemperatureRate) = "Temperature Rate"
        tmpDeviceTypeName(jVoltageRate) = "Voltage Rate"
        tmpDeviceTypeName(jCHANNEL_SWITCH_LL) = "LL"
        tmpDeviceTypeName(jCHANNEL_SWITCH_UL) = "UL"
        tmpDeviceTypeName(jCHANNEL_CUM) = "Cumulative"
        tmpDeviceTypeName(jCHANNEL_BIAS) = "Bias"
        tmpDeviceTypeName(jCHANNEL_FILTER) = "Filter"
        tmpDeviceTypeName(jCHANNEL_RATE_FILTER) = "RateFilter"
        tmpDeviceTypeName(jCHANNEL_LL_ON) = "LL On"
        tmpDeviceTypeName(jCHANNEL_UL_OFF) = "UL Off"
        tmpDeviceTypeName(jCHANNEL_INVERT) = "Invert"
        tmpDeviceTypeName(jCHANNEL_DELAY) = "Delay"
        tmpDeviceTypeName(jCHANNEL_EMAIL_ENABLE) = "Email Enable"
        tmpDeviceTypeName(jCHANNEL_EMAIL) = "Email"
        tmpDeviceTypeName(jSetpoint) = "Setpoint"
        tmpDeviceTypeName(jDelta) = "Delta"
        tmpDeviceTypeName(jStage1) = "Stage1"
        tmpDeviceTypeName(jStage2) = "Stage2"

        ' The ReDim that follows gives Significant_Digits the same upper bound, 53, so
        ' SetSignificantDigits can store one digit count per name.
        DeviceTypeName = tmpDeviceTypeName
70:     ReDim Significant_Digits(UBound(DeviceTypeName))

80:     Dim arrgSensorTypeSuffix(jDelta) As String
        ' The bound stops at jDelta, so jStage1 and jStage2 have no suffix. Several types
        ' share "" and the four user types share "U". TypeLookup returns the first match, so "U"
        ' always resolves to jUser0.
        arrgSensorTypeSuffix(jTemperature) = ""
        arrgSensorTypeSuffix(jWindDirection) = "D"
        arrgSensorTypeSuffix(jWindSpeed) = "W"
        arrgSensorTypeSuffix(jWindGust) = "G"
        arrgSensorTypeSuffix(jRainToday) = "R"
        arrgSensorTypeSuffix(jRainRate) = "E"
        arrgSensorTypeSuffix(jHumidity) = "H"
        arrgSensorTypeSuffix(jHumidityRate) = "F"
        arrgSensorTypeSuffix(jBarometer) = "B"
        arrgSensorTypeSuffix(jBarometerRate) = "K"
        arrgSensorTypeSuffix(jLightning) = "L"
        arrgSensorTypeSuffix(jSwitch) = "S"
        arrgSensorTypeSuffix(jRelay) = "Y"
        arrgSensorTypeSuffix(jIndex) = "I"
        arrgSensorTypeSuffix(jDistance) = "M"
        arrgSensorTypeSuffix(jUser0) = "U"
        arrgSensorTypeSuffix(jUser1) = "U"
        arrgSensorTypeSuffix(jUser2) = "U"
        arrgSensorTypeSuffix(jUser3) = "U"
        arrgSensorTypeSuffix(jCumulative) = "Q"
        arrgSensorTypeSuffix(jVoltage) = "V"
        arrgSensorTypeSuffix(jpH) = "A"
        arrgSensorTypeSuffix(jBarometerAAG) = "J"
        arrgSensorTypeSuffix(jMoisture) = "1"
        arrgSensorTypeSuffix(jMinutes) = "2"
        arrgSensorTypeSuffix(jStatus) = "3"
        arrgSensorTypeSuffix(jRainMonth) = "4"
        arrgSensorTypeSuffix(jDewPoint) = "5"
        arrgSensorTypeSuffix(jText) = "6"
        arrgSensorTypeSuffix(jGallonToday) = "N"
        arrgSensorTypeSuffix(jGallonRate) = "C"
        arrgSensorTypeSuffix(jWattToday) = "7"
        arrgSensorTypeSuffix(jWattRate) = "8"
        arrgSensorTypeSuffix(jHubSwitch) = "0"
        arrgSensorTypeSuffix(jX10) = "9"
        arrgSensorTypeSuffix(jSunlight) = "X"
        arrgSensorTypeSuffix(jTemperatureRate) = "?"
        arrgSensorTypeSuffix(jVoltageRate) = ""
        arrgSensorTypeSuffix(jCHANNEL_SWITCH_LL) = ""
        arrgSensorTypeSuffix(jCHANNEL_SWITCH_UL) = ""
        arrgSensorTypeSuffix(jCHANNEL_CUM) = ""
        arrgSensorTypeSuffix(jCHANNEL_BIAS) = ""
        arrgSensorTypeSuffix(jCHANNEL_FILTER) = ""
        arrgSensorTypeSuffix(jCHANNEL_RATE_FILTER) = ""
        arrgSensorTypeSuffix(jCHANNEL_LL_ON) = ""
        arrgSensorTypeSuffix(jCHANNEL_UL_OFF) = ""
        arrgSensorTypeSuffix(jCHANNEL_INVERT) = ""
        arrgSensorTypeSuffix(jCHANNEL_DELAY) = ""
        arrgSensorTypeSuffix(jCHANNEL_EMAIL_ENABLE) = ""
        arrgSensorTypeSuffix(jCHANNEL_EMAIL) = ""
        arrgSensorTypeSuffix(jSetpoint) = ""
        arrgSensorTypeSuffix(jDelta) = ""

        ' TypeLookup compares an upper-cased code with these entries, so the letter codes here
        ' must stay upper case to be matchable.
        gSensorTypeSuffix = arrgSensorTypeSuffix

90:
100:    SetSignificantDigits()
150:    oTCPClient = New TCPClient

300:    sModuleINIKeys = "metricTemp,UID,StateKey,TBD,DisplayKey,stylesheet,headerlinks,background,showicons,minimumhumidity,limithumidity,httpport,showrejected,debuglog,showsignificantdigits,retainrejected,logolink,sendbscinfo,hsheader,user0calibration,user2calibration,user0label,user1label,user2label,user3label,user0units,user1units,user2units,user3units,noserialfilter,excludebanner,footertitle,simulateinterval,hostip,smtpport,analogdelta,temperaturedelta,humiditydelta,nomodules,analogratedelta,temperatureratedelta,humidityratedelta,analogdeltadelta,temperaturedeltadelta,humiditydeltadelta"
310:    Dim arrgINIDefault() As String = {"False", _
                                          "FF.0025:00", _
                                          "True", _
                                          "True", _
                                          "True", _
                                          "xapmcsWebControl\StyleNoBody.css", _
                                          "xapmcsWebControl\Links.htm", _
                                          "Black", _
                                          "True", _
                                          "20", _
                                          "False", _
                                          "8024", _
                                          "1", _
                                          "0", _
                                           "0", _
                                           "1", _
                                           "", _
                                           "1", _
                                           "0", _
                                           "", _
                                           "", _
                                           "", _
                                           "", _
                                           "", _
                                           "", _
                                           "", _
                                           "", _
                                           "", _
                                           "", _
                                           "0", _
                                           "0", _
                                           "0", _
                                           "10", _
                                           "", _
                                           "8025", _
                                           "1", _
                                           "1", _
                                           "1", _
                                           "0", _
                                           "1", _
                                           "1", _
                                            "1", _
                                            "1", _
                                            "1", _
                                            "1"}
        ' Defaults are positional: entry k belongs to the k-th key of sModuleINIKeys (45 of each),
        ' and InitIniKeys indexes both arrays with the same k, so a new key needs its default
        ' inserted at the same position. SetIniValue does not read the value it is passed; each
        ' case hands its own default to GetIniSetting.
        gArrIniDefault = arrgINIDefault

320:    PollDictionary = New Dictionary(Of String, PollTimer)(System.StringComparer.CurrentCultureIgnoreCase)
330:
340:    SensorDictionary = New Dictionary(Of String, Sensor)(System.StringComparer.CurrentCultureIgnoreCase)
        ' All these dictionaries compare keys with CurrentCultureIgnoreCase, so keys that differ
        ' only in letter case, such as "abc01" and "ABC01", address the same entry.
        DeltaDictionary = New Dictionary(Of String, Sensor)(System.StringComparer.CurrentCultureIgnoreCase)
        HostDictionary = New Dictionary(Of String, Sensor)(System.StringComparer.CurrentCultureIgnoreCase)
        ThermostatDictionary = New Dictionary(Of String, Thermostat)(System.StringComparer.CurrentCultureIgnoreCase)
        gSetupChangesHappening = False
430:
440:    tmpStrArray = Split(sModuleINIKeys, ",")
450:    ReDim gArrIniKey(UBound(tmpStrArray))
460:    For k = 0 To UBound(tmpStrArray)
470:        gArrIniKey(k) = LCase(tmpStrArray(k))
480:    Next k
490:
500:
510:
520:
530:
540:    gGetSensorBusy = False
610:    Degree = "&#176;"
        ' Created stopped with a one-minute interval; it must exist before InitINIVariables runs,
        ' because the sendbscinfo setting sets BSCTimer.Enabled, which starts it when that setting
        ' is above 0.
        BSCTimer = New System.Timers.Timer
        With BSCTimer
            .Interval = 60000
            .Stop()
        End With

670:    On Error GoTo L1
1140:   lastHumidity = 0
1150:   lastHumidityDelta = 0
1220:   IgnoreData = False
1230:   bStillPolling = False
1240:   sb = New FastString()
1250:   sb.Add(".gif' height='")
1260:   sb.Add("16")
1270:   sb.Add("' width='")
1280:   sb.Add("16")
1290:   sb.Add("'><img alt=' ' src='/images/sensors/blank3.gif'></td><td valign='middle' align='left'>")
1300:   iconSize = sb.Value
1310:   sb = Nothing

        ' Math.Round(0.5, 1) is 0.5, which converts to "0.5" or "0,5" in the current culture, so
        ' the second character is the culture's decimal separator.
        gDecimalCharacter = Mid(Math.Round(0.5, 1), 2, 1)
1320:   InitINIVariables()
1360:
1370:
1380:
1390:   gXapSource = hs.XapSource()
1350:   initializationComplete = True

        CommPort.RequestModuleParameters()
        ' Unlike BSCTimer, this timer is started at once, with a 600000 ms (ten-minute) interval.
        BSCInfoTimer = New System.Timers.Timer
        With BSCInfoTimer
            .Stop()
            .Interval = 600000
            .Start()
        End With

1400:   InitHW = ""
L0:
1410:   Exit Function
' Every error after the first On Error lands here, is logged, and exits through L0. The remaining
' steps are then skipped, initializationComplete stays False and the function returns Nothing
' instead of "".
L1:
1420:   hsWritelog("xapmcsWebControl", " InitHW: " & Err.Description)
1430:   Resume L0
    End Function
    ''' <summary>
    ''' Fills Significant_Digits from the SIGNIFICANT_DIGITS section. It uses each type name with
    ''' spaces removed as the key and the table below as the default; jWindDirection, for example,
    ''' reads key "WindDirection" with default "0". In InitHW it runs before the user labels load,
    ''' so the four user types read "User1" to "User4", but a later call would use the label text.
    ''' Val turns a non-numeric entry into 0. An error ends the loop and leaves the later entries as
    ''' they were.
    ''' </summary>
    Public Sub SetSignificantDigits()
10:     On Error GoTo L1
        Dim tmpDigitsArray() As Short, index As Short
        Dim sName As String

20:     ReDim tmpDigitsArray(jNextDeviceType)
        tmpDigitsArray(jTemperature) = 1
        tmpDigitsArray(jWindDirection) = 0
        tmpDigitsArray(jWindSpeed) = 1
        tmpDigitsArray(jWindGust) = 1
        tmpDigitsArray(jRainToday) = 2
        tmpDigitsArray(jRainRate) = 2
        tmpDigitsArray(jHumidity) = 0
        tmpDigitsArray(jHumidityRate) = 2
        tmpDigitsArray(jBarometer) = 2
        tmpDigitsArray(jBarometerRate) = 2
        tmpDigitsArray(jLightning) = 0
        tmpDigitsArray(jSwitch) = 0
        tmpDigitsArray(jRelay) = 0
        tmpDigitsArray(jIndex) = 0
        tmpDigitsArray(jDistance) = 0
        tmpDigitsArray(jUser0) = 2
        tmpDigitsArray(jUser1) = 2
        tmpDigitsArray(jUser2) = 2
        tmpDigitsArray(jUser3) = 2
        tmpDigitsArray(jCumulative) = 0
        tmpDigitsArray(jVoltage) = 2
        tmpDigitsArray(jpH) = 2
        tmpDigitsArray(jBarometerAAG) = 0
        tmpDigitsArray(jMoisture) = 2
        tmpDigitsArray(jMinutes) = 0
        tmpDigitsArray(jStatus) = 0
        tmpDigitsArray(jRainMonth) = 2
        tmpDigitsArray(jDewPoint) = 1
        tmpDigitsArray(jText) = 0
        tmpDigitsArray(jGallonToday) = 0
        tmpDigitsArray(jGallonRate) = 0
        tmpDigitsArray(jWattToday) = 0
        tmpDigitsArray(jWattRate) = 1
        tmpDigitsArray(jHubSwitch) = 0
        tmpDigitsArray(jX10) = 0
        tmpDigitsArray(jSunlight) = 0
        tmpDigitsArray(jTemperatureRate) = 2
        tmpDigitsArray(jVoltageRate) = 3
        tmpDigitsArray(jCHANNEL_SWITCH_LL) = 0
        tmpDigitsArray(jCHANNEL_SWITCH_UL) = 0
        tmpDigitsArray(jCHANNEL_CUM) = 0
        tmpDigitsArray(jCHANNEL_BIAS) = 0
        tmpDigitsArray(jCHANNEL_FILTER) = 0
        tmpDigitsArray(jCHANNEL_RATE_FILTER) = 0
        tmpDigitsArray(jCHANNEL_LL_ON) = 0
        tmpDigitsArray(jCHANNEL_UL_OFF) = 0
        tmpDigitsArray(jCHANNEL_INVERT) = 0
        tmpDigitsArray(jCHANNEL_DELAY) = 0
        tmpDigitsArray(jCHANNEL_EMAIL_ENABLE) = 0
        tmpDigitsArray(jCHANNEL_EMAIL) = 0
        tmpDigitsArray(jSetpoint) = 2
        tmpDigitsArray(jDelta) = 2
        tmpDigitsArray(jStage1) = 2
        tmpDigitsArray(jStage2) = 2

30:     For index = 0 To UBound(DeviceTypeName)
40:         sName = Replace(DeviceTypeName(index), " ", "")
50:         Significant_Digits(index) = Val(hs.GetIniSetting("SIGNIFICANT_DIGITS", sName, CStr(tmpDigitsArray(index)), "xapmcsWebControl.ini"))
60:     Next
L0:
70:     Exit Sub
L1:
80:     hsWritelog("xapmcsWebControl", "SetSignificantDigits")
90:     Resume L0
    End Sub
    Public Sub SetIniSectionValue(ByRef sSection As String, ByRef sIndex As String, ByRef sKey As String, ByRef sValue As String)

10:     On Error GoTo L1
L0:
2360:   Exit Sub
L1:
2370:   hsWritelog("xapmcsWebControl", "SetIniSectionValue")
2380:   Resume L0
    End Sub
    ''' <summary>
    ''' Reloads one setting from the WEBCONTROL section of xapmcsWebControl.ini. The key is matched
    ''' after LCase, so any casing works. Keys with no Case, such as "tbd" and "logolink", do
    ''' nothing. String values have every double quote removed. The user label cases also replace
    ''' DeviceTypeName(jUser0..jUser3), so an empty label blanks that type name. After that,
    ''' TypeLookupName no longer matches the built-in "User1".."User4".
    ''' </summary>
    Public Sub SetIniValue(ByRef sKey As String, ByRef sValue As String)
        Dim tmpString, sIndex, sIndex2 As String
        Dim i, j As Short
10:     On Error GoTo L1
20:     Select Case LCase(sKey)
            Case "excludebanner"
230:            gExcludeBanner = StatusASP.ToBoolean(hs.GetIniSetting("WEBCONTROL", "ExcludeBanner", "False", "xapmcsWebControl.ini"))
224:        Case "footertitle"
234:            gFooterTitle = StatusASP.ToBoolean(hs.GetIniSetting("WEBCONTROL", "FooterTitle", "False", "xapmcsWebControl.ini"))
240:        Case "metrictemp"
250:            MetricTemp = StatusASP.ToBoolean(hs.GetIniSetting("WEBCONTROL", "metricTemp", "False", "xapmcsWebControl.ini"))
220:        Case "dssampleinterval"
430:            DSSampleInterval = Replace(hs.GetIniSetting("WEBCONTROL", "DSSampleInterval", "60", "xapmcsWebControl.ini"), """", "")
1090:       Case "minimumhumidity"
1100:           tmpString = Replace(hs.GetIniSetting("WEBCONTROL", "MinimumHumidity", "20", "xapmcsWebControl.ini"), """", "")
1110:           If IsNumeric(tmpString) Then
1120:               MinimumHumidity = Val(tmpString)
1130:           Else
1140:               MinimumHumidity = 0
1150:           End If
1164:       Case "noserialfilter"
1174:           gNoSerialFilter = StatusASP.ToBoolean(hs.GetIniSetting("WEBCONTROL", "NoSerialFilter", "False", "xapmcsWebControl.ini"))
1160:       Case "limithumidity"
1170:           LimitHumidity = StatusASP.ToBoolean(hs.GetIniSetting("WEBCONTROL", "LimitHumidity", "False", "xapmcsWebControl.ini"))
1180:       Case "background"
1190:           gBackground = Replace(hs.GetIniSetting("WEBCONTROL", "Background", "E0E0E0", "xapmcsWebControl.ini"), """", "")
1200:       Case "httpport"
1210:           gHTTPPort = Replace(hs.GetIniSetting("WEBCONTROL", "HTTPPort", "8024", "xapmcsWebControl.ini"), """", "")
1201:       Case "smtpport"
1211:           gSMTPPort = Replace(hs.GetIniSetting("WEBCONTROL", "SMTPPort", "8025", "xapmcsWebControl.ini"), """", "")
1220:       Case "stylesheet"
1230:           gStyleSheet = Replace(hs.GetIniSetting("WEBCONTROL", "StyleSheet", "xapmcsWebControl\StyleNoBody.css", "xapmcsWebControl.ini"), """", "")
1222:       Case "headerlinks"
1232:           gHeaderLinks = Replace(hs.GetIniSetting("WEBCONTROL", "HeaderLinks", "xapmcsWebControl\Links.htm", "xapmcsWebControl.ini"), """", "")
1240:       Case "showicons"
1250:           gShowIcons = StatusASP.ToBoolean(hs.GetIniSetting("WEBCONTROL", "ShowIcons", "1", "xapmcsWebControl.ini"))
1260:       Case "hsheader"
1270:           gHSHeader = StatusASP.ToBoolean(hs.GetIniSetting("WEBCONTROL", "HSHeader", "0", "xapmcsWebControl.ini"))
1280:       Case "uid"
1290:           gXapUID = Replace(hs.GetIniSetting("WEBCONTROL", "uid", "FF.0025:00", "xapmcsWebControl.ini"), """", "")
1300:       Case "statekey"
1310:           gStateKey = StatusASP.ToBoolean(hs.GetIniSetting("WEBCONTROL", "StateKey", "True", "xapmcsWebControl.ini"))
1340:       Case "displaykey"
1350:           gDisplayKey = StatusASP.ToBoolean(hs.GetIniSetting("WEBCONTROL", "DisplayKey", "True", "xapmcsWebControl.ini"))
1540:       Case "showrejected"
1550:           gShowRejected = StatusASP.ToBoolean(hs.GetIniSetting("WEBCONTROL", "ShowRejected", "1", "xapmcsWebControl.ini"))
1560:       Case "retainrejected"
1570:           gRetainRejected = StatusASP.ToBoolean(hs.GetIniSetting("WEBCONTROL", "RetainRejected", "0", "xapmcsWebControl.ini"))
1561:       Case "nomodules"
1571:           gDisconnect = StatusASP.ToBoolean(hs.GetIniSetting("WEBCONTROL", "NoModules", "0", "xapmcsWebControl.ini"))
1580:       Case "debuglog"
1590:           DebugLog = StatusASP.ToBoolean(hs.GetIniSetting("WEBCONTROL", "DebugLog", "0", "xapmcsWebControl.ini"))
1600:       Case "showsignificantdigits"
1610:           gShowSignificantDigits = StatusASP.ToBoolean(hs.GetIniSetting("WEBCONTROL", "showsignificantdigits", "0", "xapmcsWebControl.ini"))
1620:       Case "sendbscinfo"
1630:           gSendBSCinfo = Val(Replace(hs.GetIniSetting("WEBCONTROL", "sendbscinfo", "0", "xapmcsWebControl.ini"), """", ""))
1640:           gSendBSCinfoCount = gSendBSCinfo
1650:           BSCTimer.Enabled = (gSendBSCinfo > 0)
1661:       Case "analogdelta"
1671:           gAnalogDelta = ToSingle(hs.GetIniSetting("WEBCONTROL", "analogdelta", "1", "xapmcsWebControl.ini"), 1)
1662:       Case "temperaturedelta"
1672:           gTemperatureDelta = ToSingle(hs.GetIniSetting("WEBCONTROL", "temperaturedelta", "1", "xapmcsWebControl.ini"), 1)
1663:       Case "humiditydelta"
1673:           gHumidityDelta = ToSingle(hs.GetIniSetting("WEBCONTROL", "humiditydelta", "1", "xapmcsWebControl.ini"), 1)
1664:       Case "analogratedelta"
1674:           gAnalogRateDelta = ToSingle(hs.GetIniSetting("WEBCONTROL", "analogratedelta", "1", "xapmcsWebControl.ini"), 1)
1665:       Case "temperatureratedelta"
1675:           gTemperatureRateDelta = ToSingle(hs.GetIniSetting("WEBCONTROL", "temperatureratedelta", "1", "xapmcsWebControl.ini"), 1)
1666:       Case "humidityratedelta"
1677:           gHumidityRateDelta = ToSingle(hs.GetIniSetting("WEBCONTROL", "humidityratedelta", "1", "xapmcsWebControl.ini"), 1)
1684:       Case "analogdeltadelta"
1688:           gAnalogDeltaDelta = ToSingle(hs.GetIniSetting("WEBCONTROL", "analogDeltadelta", "1", "xapmcsWebControl.ini"), 1)
1685:       Case "temperaturedeltadelta"
1687:           gTemperatureDeltaDelta = ToSingle(hs.GetIniSetting("WEBCONTROL", "temperatureDeltadelta", "1", "xapmcsWebControl.ini"), 1)
1686:       Case "humiditydeltadelta"
1689:           gHumidityDeltaDelta = ToSingle(hs.GetIniSetting("WEBCONTROL", "humidityDeltadelta", "1", "xapmcsWebControl.ini"), 1)
1660:       Case "user0calibration"
1670:           nUser0Calibration = ToSingle(hs.GetIniSetting("WEBCONTROL", "user0calibration", "1", "xapmcsWebControl.ini"), 1)
1680:       Case "user2calibration"
1690:           nUser2Calibration = ToSingle(hs.GetIniSetting("WEBCONTROL", "user2calibration", "1", "xapmcsWebControl.ini"), 1)
1700:       Case "user0label"
1710:           gUser0Label = Replace(hs.GetIniSetting("WEBCONTROL", "user0label", "", "xapmcsWebControl.ini"), """", "")
1720:           DeviceTypeName(jUser0) = gUser0Label
1730:       Case "user1label"
1740:           gUser1Label = Replace(hs.GetIniSetting("WEBCONTROL", "user1label", "", "xapmcsWebControl.ini"), """", "")
1750:           DeviceTypeName(jUser1) = gUser1Label
1760:       Case "user2label"
1770:           gUser2Label = Replace(hs.GetIniSetting("WEBCONTROL", "user2label", "", "xapmcsWebControl.ini"), """", "")
1780:           DeviceTypeName(jUser2) = gUser2Label
1790:       Case "user3label"
1800:           gUser3Label = Replace(hs.GetIniSetting("WEBCONTROL", "user3label", "", "xapmcsWebControl.ini"), """", "")
1810:           DeviceTypeName(jUser3) = gUser3Label
1820:       Case "user0units"
1830:           gUser0Units = Replace(hs.GetIniSetting("WEBCONTROL", "user0units", "", "xapmcsWebControl.ini"), """", "")
1840:       Case "user1units"
1850:           gUser1Units = Replace(hs.GetIniSetting("WEBCONTROL", "user1units", "", "xapmcsWebControl.ini"), """", "")
1860:       Case "user2units"
1870:           gUser2Units = Replace(hs.GetIniSetting("WEBCONTROL", "user2units", "", "xapmcsWebControl.ini"), """", "")
1880:       Case "user3units"
1890:           gUser3Units = Replace(hs.GetIniSetting("WEBCONTROL", "user3units", "", "xapmcsWebControl.ini"), """", "")
1682:       Case "simulateinterval"
1692:           gSimulateInterval = ToSingle(hs.GetIniSetting("WEBCONTROL", "SimulateInterval", "10", "xapmcsWebControl.ini"), 0)
            ' Rebuilds the host list from HostIP0 to HostIP7. Empty slots are skipped and a
            ' repeated IP keeps its first slot, so a host's index is its INI slot number, not its
            ' position among the hosts found.
            Case "hostip"
                HostDictionary.Clear()  'clear out the dictionary before repopulating
                For i = 0 To 7
                    tmpString = Replace(hs.GetIniSetting("WEBCONTROL", "HostIP" & CStr(i), "", "xapmcsWebControl.ini"), """", "")
                    If tmpString <> "" Then
                        If Not HostDictionary.ContainsKey(tmpString) Then
                            HostDictionary.Add(tmpString, New Sensor(i, tmpString, 0, 0))
                            With HostDictionary(tmpString)
                                .Name = "WebControl_" & CStr(i)
                                .FunctionType(CHANNEL_VALUE) = jStatus
                                .isPLC = CommPort.IsPLC(tmpString)
                            End With
                        End If
                        ' Thermostat keys are the host key plus MODULE_SETPOINT plus 1 to 4, so
                        ' host key K gives K51 to K54; an existing entry is kept, so reloading the
                        ' setting does not replace Thermostat objects.
                        sIndex = CommPort.KeyFromIP(tmpString) & MODULE_SETPOINT
150:                    For j = 0 To 3
                            sIndex2 = sIndex & CStr(j + 1)
                            If Not ThermostatDictionary.ContainsKey(sIndex2) Then
                                ThermostatDictionary.Add(sIndex2, New Thermostat(sIndex2))
                            End If
                        Next
                    End If
                Next
                ' Runs after every host has been added, so each host's four thermostats get their
                ' stored setpoints, limits, inputs and outputs.
                InitThermostat()
1980:       Case Else
1990:
        End Select
L0:
2000:   Exit Sub
L1:
2010:   hsWritelog("xapmcsWebControl", "SetIniValue")
2020:   Resume L0
    End Sub
    ''' <summary>
    ''' Removes double quotes and converts with CSng, returning the fallback n when the rest is not
    ''' numeric: a quoted 2.5 gives 2.5, while an empty or non-numeric text gives n.
    ''' </summary>
    Private Function ToSingle(ByRef s1 As String, ByRef n As Single) As Single
        Dim s2 As String
        s2 = Replace(s1, """", "")
        If IsNumeric(s2) Then
            ToSingle = CSng(s2)
        Else
            ToSingle = n
        End If
    End Function
    ''' <summary>
    ''' Applies every key in gArrIniKey through SetIniValue in list order, so settings load in
    ''' sModuleINIKeys order, with the user labels before hostip. SetIniValue catches its own
    ''' errors. gArrIniDefault must have at least as many entries as gArrIniKey, or indexing it
    ''' fails and the handler ends the walk with the later keys unloaded.
    ''' </summary>
    Public Sub InitIniKeys()

        Dim i As Short

10:     On Error GoTo L1

20:     For i = 0 To UBound(gArrIniKey)
30:         SetIniValue(gArrIniKey(i), gArrIniDefault(i))
40:     Next
L0:
50:     Exit Sub
L1:
60:     hsWritelog("xapmcsWebControl", "InitIniKeys")
70:     Resume L0
    End Sub
    ''' <summary>
    ''' Reads a whole INI section as NUL-separated key=value lines, removes double quotes and turns
    ''' "\[" into "[". Each line with a non-empty value goes to SetIniSectionValue with a running
    ''' index that counts only the lines passed. Lines are split on "=", so only the text between
    ''' the first and second "=" is the value: "A=b=c" passes "b". Lines without "=" or with an
    ''' empty value are skipped.
    ''' </summary>
    Public Sub InitIniSection(ByRef sSection As String, ByRef sFile As String)
        Dim tmpStringarray(), sIniEntries, tmpStringArray2() As String
        Dim x As Short
        Dim j As Short

10:     On Error GoTo L1

20:     sIniEntries = Replace(Replace(hs.GetINISection(sSection, sFile), """", ""), "\[", "[")

30:     If sIniEntries <> "" Then
40:         tmpStringArray2 = Split(sIniEntries, vbNullChar)
50:         j = 0
60:         For x = 0 To UBound(tmpStringArray2)
70:             tmpStringarray = Split(tmpStringArray2(x), "=")
80:             If UBound(tmpStringarray) > 0 Then
90:                 If tmpStringarray(1) <> "" Then
100:                    SetIniSectionValue(sSection, CStr(j), tmpStringarray(0), tmpStringarray(1))
110:                    j = j + 1
120:                End If
130:            End If
140:        Next
150:    End If

L0:
160:    Exit Sub
L1:
170:    hsWritelog("xapmcsWebControl", "InitIniSection")
180:    Resume L0
    End Sub

    ''' <summary>
    ''' Loads the settings first, then the sensors, then polling. InitIniKeys and
    ''' InitSensorDictionary catch their own errors, so a failure inside either one does not stop
    ''' the later steps.
    ''' </summary>
    Public Sub InitINIVariables()
10:     On Error GoTo L1

20:     InitIniKeys()
        InitSensorDictionary()
540:    StatusASP.InitPolling()
580:    Retry = 0

L0:
590:    Exit Sub
L1:
600:    hsWritelog("xapmcsWebControl", "InitINIVariables")
610:    Resume L0

    End Sub

    ''' <summary>
    ''' For each HostIP0 to HostIP7 entry, makes sure a host Sensor and 40 channel Sensors exist. It
    ''' loads their saved state from the INI sections named by the host IP and by each sensor key,
    ''' updating existing Sensor objects rather than replacing them. It then rebuilds
    ''' DeltaDictionary from the sixth CAL field of each sensor. The handler logs each error and
    ''' resumes at the next statement, so one bad entry does not stop the load.
    ''' </summary>
    Public Sub InitSensorDictionary()
        On Error GoTo L0
        Dim tmpValues() As String
        ' i, j and x are Short and the loop stays within 40 channels, which is far below the limit.
        ' channel also takes a sensor's ID, which passes Short's limit for the eighth host.
        Dim i, hostIndex, j, x As Short
        Dim channel As Integer
        Dim DeltaFields As New Dictionary(Of String, String)(System.StringComparer.CurrentCultureIgnoreCase)
        Dim tmpString, sHostIP, sIPKey, sensorIndex As String
        Dim kvDeltaField As KeyValuePair(Of String, String)
        Dim kvSensor As KeyValuePair(Of String, Sensor)

        ' The host and channel loads run under a lock on SensorDictionary; the delta pass after
        ' End SyncLock runs outside it.
        SyncLock SensorDictionary
            For hostIndex = 0 To 7
                ' hostIndex is the slot number, so a gap among the HostIP entries leaves that
                ' index unused rather than shifting later hosts.
                sHostIP = Replace(hs.GetIniSetting("WEBCONTROL", "HostIP" & CStr(hostIndex), "", "xapmcsWebControl.ini"), """", "")
                If sHostIP <> "" Then 'there is a device
                    sIPKey = CommPort.KeyFromIP(sHostIP)
                    i = 0
                    j = 0
                    sensorIndex = sIPKey & CStr(j) & CStr(i)
                    ' Only missing hosts are added here, so a host created by the hostip setting
                    ' keeps the Name and FunctionType given there.
                    If Not HostDictionary.ContainsKey(sHostIP) Then 'add the host device
                        HostDictionary.Add(sHostIP, New Sensor(hostIndex, sHostIP, j, i))
                        HostDictionary(sHostIP).isPLC = CommPort.IsPLC(sHostIP)
                    End If
                    ' A host keeps one date and one value, read from the section named by its IP;
                    ' a missing or unparsable CHANGED becomes dDefaultDate, and MakeNumber turns a
                    ' missing VALUE into "0".
                    With HostDictionary(sHostIP)
                        tmpString = hs.GetIniSetting(sHostIP, "CHANGED", "", "xapmcsWebControl.ini")
                        If tmpString <> "" Then
                            If IsDate(tmpString) Then
                                .LastChange(0) = CDate(tmpString)
                            Else
                                .LastChange(0) = dDefaultDate
                            End If
                        Else
                            .LastChange(0) = dDefaultDate
                        End If
                        tmpString = hs.GetIniSetting(sHostIP, "VALUE", "", "xapmcsWebControl.ini")
1731:                   .Value(0) = MakeNumber(tmpString)
                    End With
                    ' Each boundary channel starts a new group digit j and restarts i at 1, giving
                    ' groups of 8, 1, 3, 8, 8, 4 and 8 channels for j = 0 to 6. For host key K,
                    ' channels 1 to 8 get K01 to K08 and channel 9 gets K11. Channels 10 to 12 get
                    ' K21 to K23, 13 to 20 get K31 to K38, 21 to 28 get K41 to K48, 29 to 32 get
                    ' K51 to K54, and 33 to 40 get K61 to K68.
                    For channel = 1 To 40
                        If channel = 9 Or channel = 10 Or channel = 13 Or channel = 21 Or channel = 29 Or channel = 33 Then
                            i = 0
                            j = j + 1
                        End If
                        i = i + 1
                        sensorIndex = sIPKey & CStr(j) & CStr(i)
                        ' Both digits stay single characters, so each of the 40 keys per host is
                        ' distinct.
                        If Not SensorDictionary.ContainsKey(sensorIndex) Then
                            SensorDictionary.Add(sensorIndex, New Sensor(hostIndex, sHostIP, j, i))
                        End If
                        With SensorDictionary(sensorIndex)
                            ' A channel takes the PLC flag of its host, which is already in
                            ' HostDictionary at this point.
                            .isPLC = HostDictionary(sHostIP).isPLC
                            tmpString = hs.GetIniSetting(sensorIndex, "CHANGED", "", "xapmcsWebControl.ini")
                            If tmpString <> "" Then
                                tmpValues = Split(tmpString, ";")
                                ' ReDim Preserve pads the list to four fields and drops any
                                ' extras. Missing fields are Nothing, which IsDate rejects, so
                                ' they become dDefaultDate. An empty CHANGED leaves the sensor's
                                ' dates untouched.
                                ReDim Preserve tmpValues(3)
                                For x = 0 To 3
                                    If IsDate(tmpValues(x)) Then
                                        .LastChange(x) = CDate(tmpValues(x))
                                    Else
                                        .LastChange(x) = dDefaultDate
                                    End If
                                Next
                            End If
                            ' Each of the four ACCEPT and REJECT fields is True only when it is
                            ' exactly "1"; a padded or missing field gives False.
                            tmpString = hs.GetIniSetting(sensorIndex, "ACCEPT", "", "xapmcsWebControl.ini")
                            If tmpString <> "" Then
                                tmpValues = Split(tmpString, ";")
                                ReDim Preserve tmpValues(3)
                                For x = 0 To 3
                                    .Accept(x) = (tmpValues(x) = "1")
                                Next
                            End If
                            tmpString = hs.GetIniSetting(sensorIndex, "REJECT", "", "xapmcsWebControl.ini")
                            If tmpString <> "" Then
                                tmpValues = Split(tmpString, ";")
                                ReDim Preserve tmpValues(3)
                                For x = 0 To 3
                                    .Reject(x) = (tmpValues(x) = "1")
                                Next
                            End If
                            .Name = Replace(hs.GetIniSetting(sensorIndex, "NAME", "", "xapmcsWebControl.ini"), """", "")
                            ' Each VALUE field is cut to its numeric prefix by MakeNumber, so a
                            ' missing field becomes "0". ReportedValue starts as the same number
                            ' until REPORTED, read below, replaces it.
                            tmpString = hs.GetIniSetting(sensorIndex, "VALUE", "", "xapmcsWebControl.ini")
                            If tmpString <> "" Then
                                tmpValues = Split(tmpString, ";")
                                ReDim Preserve tmpValues(3)
                                For x = 0 To 3
1730:                               .Value(x) = MakeNumber(tmpValues(x))
                                    .ReportedValue(x) = CSng(.Value(x))
1740:                           Next
                            End If
1741:                       tmpString = hs.GetIniSetting(sensorIndex, "CAL", "", "xapmcsWebControl.ini")
                            ' The six CAL fields are stored as raw text, with no MakeNumber, into
                            ' slots CHANNEL_BIAS, CHANNEL_FILTER, CHANNEL_RATE_FILTER,
                            ' CHANNEL_SWITCH_LL, CHANNEL_SWITCH_UL and CHANNEL_DELTA_SENSOR, the
                            ' order SaveSensors writes. Padding to six fields leaves any missing
                            ' ones Nothing.
                            If tmpString <> "" Then
                                tmpValues = Split(tmpString, ";")
                                ReDim Preserve tmpValues(5)
                                .Value(CHANNEL_BIAS) = tmpValues(0)
                                .Value(CHANNEL_FILTER) = tmpValues(1)
                                .Value(CHANNEL_RATE_FILTER) = tmpValues(2)
                                .Value(CHANNEL_SWITCH_LL) = tmpValues(3)
                                .Value(CHANNEL_SWITCH_UL) = tmpValues(4)
                                .Value(CHANNEL_DELTA_SENSOR) = tmpValues(5)
                                ' A non-empty sixth field is kept with this sensor's key; the
                                ' delta pass after the lock converts it with FromHex and compares
                                ' it with other sensors' Index(0).
                                If tmpValues(5) <> "" Then
                                    If Not DeltaFields.ContainsKey(sensorIndex) Then
                                        DeltaFields.Add(sensorIndex, tmpValues(5))
                                    End If
                                End If
                            End If
1748:                       tmpString = hs.GetIniSetting(sensorIndex, "SAVE", "0;" & CStr(dDefaultDate) & ";0;0;0", "xapmcsWebControl.ini")
                            ' SAVE is copied as one string; when the key is absent the default is
                            ' "0;", then the default date, then three more "0" fields.
                            .Save = tmpString
                            ' When present, REPORTED replaces the reported values set from VALUE
                            ' above, with each field cut to its numeric prefix and missing fields
                            ' giving 0.
                            tmpString = hs.GetIniSetting(sensorIndex, "REPORTED", "", "xapmcsWebControl.ini")
                            If tmpString <> "" Then
                                tmpValues = Split(tmpString, ";")
                                ReDim Preserve tmpValues(3)
                                For x = 0 To 3
                                    .ReportedValue(x) = CSng(MakeNumber(tmpValues(x)))
                                Next
                            End If
                        End With
                    Next
                End If
            Next
        End SyncLock
        ' Rebuilt on every call. For each sensor with a delta field, the first sensor in
        ' SensorDictionary whose Index(0) equals FromHex of that field is stored under the
        ' referring sensor's key. A field that matches no sensor adds nothing.
        DeltaDictionary.Clear()
        For Each kvDeltaField In DeltaFields
            For Each kvSensor In SensorDictionary
                channel = FromHex(kvDeltaField.Value)
                If channel = kvSensor.Value.Index(0) Then
                    DeltaDictionary.Add(kvDeltaField.Key, kvSensor.Value)
                    Exit For
                End If
            Next
        Next

100:    Exit Sub
L0:
110:    hsWritelog("xapmcsWebControl", "InitSensorDictionary")
120:    Resume Next
    End Sub

    ''' <summary>
    ''' For each host, makes sure four Thermostat entries exist and reloads each one from the INI
    ''' section named by its key. Numeric fields go through MakeNumber, so a missing or non-numeric
    ''' entry becomes 0, and only the first semicolon field of Cal becomes the setpoint.
    ''' </summary>
    Private Sub InitThermostat()
10:     On Error GoTo L1
        Dim tmpValues() As String
        Dim tIndex As Short
        Dim sCal, sThermString, sKey As String
        Dim De As KeyValuePair(Of String, Sensor)
        Dim t As Thermostat

        SyncLock HostDictionary
            For Each De In HostDictionary
                ' Uses the same key scheme as the hostip setting, so both find the same four
                ' entries per host.
                sThermString = CommPort.KeyFromIP(De.Key) & MODULE_SETPOINT
150:            For tIndex = 0 To 3
                    sKey = sThermString & CStr(tIndex + 1)
                    If Not ThermostatDictionary.ContainsKey(sKey) Then
                        ThermostatDictionary.Add(sKey, New Thermostat(sKey))
                    End If
                    t = ThermostatDictionary(sKey)
                    sCal = Replace(hs.GetIniSetting(sKey, "Cal", "", "xapmcsWebControl.ini"), """", "")
                    tmpValues = Split(sCal, ";")
                    ' ReDim Preserve to bound 0 keeps only the first field and makes sure index 0
                    ' exists even when Cal is empty.
                    ReDim Preserve tmpValues(0)
                    t.Setpoint = CSng(MakeNumber(tmpValues(0)))
                    ' Missing limit, delta, rate and delay entries become 0 through MakeNumber;
                    ' the two inputs and two outputs keep their text with double quotes removed.
                    t.SetpointMax = CSng(MakeNumber(Replace(hs.GetIniSetting(sKey, "ThermostatMax", "", "xapmcsWebControl.ini"), """", "")))
                    t.SetpointMin = CSng(MakeNumber(Replace(hs.GetIniSetting(sKey, "ThermostatMin", "", "xapmcsWebControl.ini"), """", "")))
                    t.SetpointDelta = CSng(MakeNumber(Replace(hs.GetIniSetting(sKey, "ThermostatDelta", "", "xapmcsWebControl.ini"), """", "")))
                    t.Input1 = Replace(hs.GetIniSetting(sKey, "SensorIn", "", "xapmcsWebControl.ini"), """", "")
                    t.Input2 = Replace(hs.GetIniSetting(sKey, "SensorOut", "", "xapmcsWebControl.ini"), """", "")
                    t.InputRate = CSng(MakeNumber(Replace(hs.GetIniSetting(sKey, "SensorRate", "", "xapmcsWebControl.ini"), """", "")))
                    t.Output(0) = Replace(hs.GetIniSetting(sKey, "Output1", "", "xapmcsWebControl.ini"), """", "")
                    t.Output(1) = Replace(hs.GetIniSetting(sKey, "Output2", "", "xapmcsWebControl.ini"), """", "")
                    t.StageDelay = CSng(MakeNumber(Replace(hs.GetIniSetting(sKey, "Delay", "", "xapmcsWebControl.ini"), """", "")))
                Next
            Next
        End SyncLock

L0:
290:    Exit Sub
L1:
300:    hsWritelog("xapmcsWebControl", "InitThermostat")
        ' Logs the error and continues with the statement after the one that failed, so one bad
        ' field does not stop the other thermostats loading.
        Resume Next
310:    Resume L0

    End Sub
    ''' <summary>
    ''' Returns the longest leading part of data that IsNumeric accepts, trimmed. It shortens the
    ''' text one character at a time from the full length: "72.5F" fails whole, then "72.5" passes
    ''' and is returned. Empty input, Nothing, or text whose first character is not numeric, such as
    ''' "F72", gives "0". The result is a string, so callers use CSng where they need a number.
    ''' </summary>
    Public Function MakeNumber(ByRef data As String) As String
        Dim i, j As Short
10:     On Error GoTo L2

20:     i = Len(data)
30:     While i > 0
40:         If IsNumeric(Left(data, i)) Then
50:             j = i
60:             Exit While
70:         End If
80:         i = i - 1
90:     End While
100:    If i > 0 Then
110:        MakeNumber = Trim(Left(data, j))
120:    Else
130:        MakeNumber = "0"
140:    End If
L1:
150:    Exit Function
L2:
160:    hsWritelog("xapmcsWebControl", " Make Number: " & Err.Description)
170:    Resume L1

    End Function

    ''' <summary>
    ''' Maps a type code to its j index by upper-casing it and scanning gSensorTypeSuffix from index
    ''' 0: "h" gives 6 (jHumidity). An empty or unknown code returns 0, the same value as
    ''' jTemperature, so a caller cannot tell them apart.
    ''' </summary>
    Public Function TypeLookup(ByRef sType As String) As Short
        Dim i, NumberOfTypes As Short
        Dim ioTypeTmp As String

        If sType <> "" Then
            NumberOfTypes = UBound(gSensorTypeSuffix)
            ioTypeTmp = UCase(sType)
            For i = 0 To NumberOfTypes
                If ioTypeTmp = gSensorTypeSuffix(i) Then
                    TypeLookup = i
                    Exit For
                End If
            Next
        End If

    End Function

    ''' <summary>
    ''' Maps a display name to its j index as a string. Every "Cum " is removed before matching,
    ''' except in "Cum Wattage" and "Cum Rain", which map to "Wattage Today" and "Rain Today". So
    ''' "Cum Voltage" gives "20", "Cum Rain" gives "4" and "Cum Wattage" gives "31".
    ''' </summary>
    Public Function TypeLookupName(ByRef sType As String) As String
        Dim i, NumberOfTypes As Short
        Dim ioTypeTmp As String

        ' Checked before the "0" default so that empty input and "Delete Sensor" return "-1",
        ' distinct from an unmatched name, which returns "0", the same as Temperature.
        If sType = "" Or sType = "Delete Sensor" Then TypeLookupName = "-1" : Exit Function

        TypeLookupName = "0"
        If sType <> "" Then
            NumberOfTypes = UBound(DeviceTypeName)
            If sType = "Cum Wattage" Then
                ioTypeTmp = "Wattage Today"
            ElseIf sType = "Cum Rain" Then
                ioTypeTmp = "Rain Today"
            Else
                ioTypeTmp = Replace(sType, "Cum ", "")
            End If
            For i = 0 To NumberOfTypes
                If ioTypeTmp = DeviceTypeName(i) Then TypeLookupName = CStr(i) : Exit For
            Next
        End If

    End Function

    ''' <summary>
    ''' Runs the whole InitHW start-up and returns its result.
    ''' </summary>
    Public Function InitIO(ByRef Port As Integer) As String

        Return (InitHW(Port))

    End Function

    Public Function GetThisComputerName() As String

        Return (System.Net.Dns.GetHostName())

    End Function

    ''' <summary>
    ''' Writes each channel sensor's state to the INI section named by its key, in the semicolon
    ''' formats InitSensorDictionary reads back. It then writes each host's single date and value to
    ''' the section named by its IP. Dates are joined as text in the current culture, and loading
    ''' reads them back with IsDate and CDate in that culture. An error ends the save, leaving later
    ''' sensors unwritten.
    ''' </summary>
    Public Sub SaveSensors()
        Dim sIPKey As String
        Dim kvP As KeyValuePair(Of String, Sensor)
        Dim srcsensor As Sensor
10:     On Error GoTo L1

130:    If SensorDictionary.Count > 0 Then
            For Each kvP In SensorDictionary
160:            srcsensor = kvP.Value
170:            sIPKey = kvP.Key
                hs.SaveINISetting(sIPKey, "CHANGED", srcsensor.LastChange(0) & ";" & srcsensor.LastChange(1) & ";" & srcsensor.LastChange(2) & ";" & srcsensor.LastChange(3), "xapmcsWebControl.ini")
                ' Booleans are written as 1 or 0, matching the exact "1" test used when ACCEPT and
                ' REJECT are loaded.
                hs.SaveINISetting(sIPKey, "ACCEPT", StatusASP.BooleanTo01(srcsensor.Accept(0)) & ";" & StatusASP.BooleanTo01(srcsensor.Accept(1)) & ";" & StatusASP.BooleanTo01(srcsensor.Accept(2)) & ";" & StatusASP.BooleanTo01(srcsensor.Accept(3)), "xapmcsWebControl.ini")
                hs.SaveINISetting(sIPKey, "REJECT", StatusASP.BooleanTo01(srcsensor.Reject(0)) & ";" & StatusASP.BooleanTo01(srcsensor.Reject(1)) & ";" & StatusASP.BooleanTo01(srcsensor.Reject(2)) & ";" & StatusASP.BooleanTo01(srcsensor.Reject(3)), "xapmcsWebControl.ini")
                hs.SaveINISetting(sIPKey, "NAME", srcsensor.Name, "xapmcsWebControl.ini")
                hs.SaveINISetting(sIPKey, "VALUE", srcsensor.Value(0) & ";" & srcsensor.Value(1) & ";" & srcsensor.Value(2) & ";" & srcsensor.Value(3), "xapmcsWebControl.ini")
                ' The six CAL fields follow the slot order InitSensorDictionary uses when it reads
                ' them back, so the two lists must change together.
                hs.SaveINISetting(sIPKey, "CAL", srcsensor.Value(CHANNEL_BIAS) & ";" & srcsensor.Value(CHANNEL_FILTER) & ";" & srcsensor.Value(CHANNEL_RATE_FILTER) & ";" & srcsensor.Value(CHANNEL_SWITCH_LL) & ";" & srcsensor.Value(CHANNEL_SWITCH_UL) & ";" & srcsensor.Value(CHANNEL_DELTA_SENSOR), "xapmcsWebControl.ini")
                ' REPORTED uses slots 0 to 3 (CHANNEL_VALUE, CHANNEL_RATE, CHANNEL_DELTA,
                ' CHANNEL_SWITCH), the same four fields loading fills.
                hs.SaveINISetting(sIPKey, "REPORTED", srcsensor.ReportedValue(CHANNEL_VALUE) & ";" & srcsensor.ReportedValue(CHANNEL_RATE) & ";" & srcsensor.ReportedValue(CHANNEL_DELTA) & ";" & srcsensor.ReportedValue(CHANNEL_SWITCH), "xapmcsWebControl.ini")
                ' Stored unchanged as the single string loaded from SAVE.
                hs.SaveINISetting(sIPKey, "SAVE", srcsensor.Save, "xapmcsWebControl.ini")
500:            srcsensor = Nothing
510:        Next
520:    End If

131:    If HostDictionary.Count > 0 Then
            For Each kvP In HostDictionary
161:            srcsensor = kvP.Value
171:            sIPKey = kvP.Key
                ' Hosts save only slot 0 of the date and value, matching the single fields
                ' InitSensorDictionary loads for them.
                hs.SaveINISetting(sIPKey, "CHANGED", srcsensor.LastChange(0), "xapmcsWebControl.ini")
                hs.SaveINISetting(sIPKey, "VALUE", srcsensor.Value(0), "xapmcsWebControl.ini")
501:            srcsensor = Nothing
511:        Next
521:    End If

L0:
530:    Exit Sub
L1:
540:    hsWritelog("xapmcsWebControl", "SaveSensors")
550:    Resume L0

    End Sub

    Private Function BoolTo01(ByRef b As Boolean) As String
        If b Then
            Return ("1")
        Else
            Return ("0")
        End If
    End Function

    ''' <summary>
    ''' Removes every "&amp;nbsp;" and "&amp;nbsp", in any case, with the longer form first so no
    ''' ";" is left behind. It then removes each "&lt;...&gt;" span in turn, starting from the first
    ''' "&lt;": "&lt;b&gt;Hi&lt;/b&gt; there" becomes "Hi there". The loop stops at a "&lt;" with no
    ''' later "&gt;", keeping it and the text after it, and a "&gt;" before any "&lt;" also stays.
    ''' On an error the text stripped so far is returned.
    ''' </summary>
    Public Function StripHTML(ByRef strText As String) As String
10:     On Error GoTo L3

        Dim posStart As Short, posStop As Short, tmpString As String
20:     tmpString = Replace(Replace(strText, "&nbsp;", "", , , CompareMethod.Text), "&nbsp", "", , , CompareMethod.Text)
30:     Do
40:         posStart = InStr(1, tmpString, "<")
50:         If posStart > 0 Then
60:             posStop = InStr(posStart + 1, tmpString, ">")
70:             If posStop > 0 Then
80:                 If posStart = 1 Then
90:                     tmpString = Mid(tmpString, posStop + 1)
100:                ElseIf posStop < Len(tmpString) Then
110:                    tmpString = Left(tmpString, posStart - 1) & Mid(tmpString, posStop + 1)
120:                Else
130:                    tmpString = Left(tmpString, posStart - 1)
140:                End If
150:            Else
160:                Exit Do
170:            End If
180:        Else
190:            Exit Do
200:        End If
210:    Loop
L2:
220:    StripHTML = tmpString
230:    Exit Function
L3:
240:    hsWritelog("xapmcsWebControl", "StripHTML Error: " & Err.Description)
250:    Resume L2

    End Function
    ''' <summary>
    ''' Reads sDate as month/day/year in both month-first and day-first cultures. It formats 22
    ''' November 2000 in the current culture; both numbers have two digits, so the third character
    ''' is the culture's date separator. A leading "2" means the day comes first, and the first two
    ''' fields are swapped. Under a dd.MM.yyyy culture, "1/13/2000" becomes "13/1/2000", then
    ''' "13.1.2000", which is 13 January 2000.
    ''' </summary>
    Public Function ToDate(ByVal sDate As String) As Date
        On Error GoTo L1
        Dim tmpStringArray() As String
        Dim MyDate As Date
        Dim Delimit, sTmp, sDatetime, sTmpDate As String

        ' These start empty so the handler's log line, which joins them, shows blanks for steps
        ' not yet reached.
        sTmp = ""
        sDatetime = ""
        sTmpDate = ""

10:     MyDate = DateSerial(2000, 11, 22)
20:     sDatetime = CStr(MyDate)
30:     Delimit = Mid(sDatetime, 3, 1)
40:     If Left(sDatetime, 1) = "2" Then
50:         tmpStringArray = Split(sDate, "/")
60:         sTmpDate = tmpStringArray(0)
65:         tmpStringArray(0) = tmpStringArray(1)
80:         tmpStringArray(1) = sTmpDate
90:         sTmp = Join(tmpStringArray, "/")
        Else
            sTmp = sDate
100:    End If
110:    sTmp = Replace(sTmp, "/", Delimit)
        ' Text IsDate rejects returns dDefaultDate; in the swapping branch, text with no "/" fails
        ' before this point and returns the Date default value instead.
        If IsDate(sTmp) Then
            ToDate = CDate(sTmp)
        Else
            ToDate = dDefaultDate
        End If
L0:
230:    Exit Function
L1:
240:    hsWritelog("xapmcsWebControl", "ToDate sDate=" & sDate & _
                      ", dDate=" & MyDate & ", Delimit=" & Delimit & ", s=" & sTmp)
250:    Resume L0

    End Function
    Public Sub hsWritelogFile(ByRef sName As String, Optional ByRef sName2 As String = "")
        hs.WritelogFile(sName, sName2)
    End Sub
    ''' <summary>
    ''' Every error handler in this module logs through this wrapper, with "xapmcsWebControl" as the
    ''' first argument.
    ''' </summary>
    Public Sub hsWritelog(ByRef s1 As String, ByRef s2 As String)
        hs.Writelog(s1, s2)
    End Sub
End Module
