' Holds the plugin's shared constants: its xAP identity, log source names, settings file names,
' and the group and key names used for its settings entries.
#Region "Imports"
Imports System
Imports System.IO
Imports System.Timers

#End Region
Module XapAppModule
#Region "Constants"


    'Configuration
    Public Const PLUGIN_XAP_UID As String = "FF.0025:00"
    Public Const PLUGIN_XAP_SOURCE As String = "branelor.WebControl"

    ' File constants
    Public Const PLUGIN_NAME As String = "xapmcsWebControl"
    ''' <summary>
    ''' PLUGIN_NAME and PLUGIN_DEBUG hold the same text as the log sources that tsoNet writes as
    ''' literals.
    ''' </summary>
    Public Const PLUGIN_DEBUG As String = "xapmcsWebControlDebug"
    Public Const XAP_INI_FILE As String = "xapmcsWebControl.ini"
    Public Const XAP_INI_MASTER_FILE As String = "branelorXap.ini"
    Public Const XAP_INI_MASTER_GROUP As String = "Interface"
    Public Const GENERAL_GROUP As String = "WEBCONTROL"
    Public Const XAP_GROUP As String = "Xap"
    ''' <summary>
    ''' Device settings use the same file name as XAP_INI_FILE, so both sets of entries share one
    ''' file.
    ''' </summary>
    Public Const DEVICES_INI_FILE As String = "xapmcsWebControl.ini"
    Public Const DEVICES_SAVE_KEY As String = "SAVE"
    Public Const DEVICES_REPORTED_KEY As String = "REPORTED"
    Public Const DEVICES_VALUE_KEY As String = "VALUE"
    Public Const DEVICES_CHANGED_KEY As String = "CHANGED"
    Public Const DEVICES_CAL_KEY As String = "CAL"
    Public Const DEVICES_ACCEPT_KEY As String = "ACCEPT"
    Public Const DEVICES_NAME_KEY As String = "NAME"
    Public Const DEVICES_REJECT_KEY As String = "REJECT"
    Public Const ROM_CODES_GROUP As String = "ROM_CODES"
    Public Const SIGNIFICANT_DIGITS_GROUP As String = "SIGNIFICANT_DIGITS"
#End Region

End Module
