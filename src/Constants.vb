''' <summary>
''' Holds the shared names and values the program uses: configuration keys and flag values,
''' acknowledgement prefixes, command words, the settings file name, a timeout, a key and channel
''' names. Only RDO_SESSION_NAME is a true constant. Every other member is a Shared property with an
''' initial value, so any code can reassign it at runtime.
''' </summary>
Public Class Constants
    Public Const RDO_SESSION_NAME As String = "DorvaLia.EnvRDOSession"

    Public Shared Property CONFIG_RDO_64_DIAGNOSTICS As String = "RDO64Diagnostic"
    Public Shared Property CONFIG_RDO_64_SHOW_UI As String = "RDO64ShowUI"
    Public Shared Property CONFIG_TRUE As String = "Y"
    Public Shared Property CONFIG_FALSE As String = "N"

    ''' <summary>
    ''' Both acknowledgement strings end in '|' and differ only in the leading digit.
    ''' </summary>
    Public Shared Property COMMAND_ACK_SUCCESS As String = "1|"
    Public Shared Property COMMAND_ACK_FAILURE As String = "0|"

    Public Shared Property COMMAND_STARTOUTLOOK As String = "STARTOUTLOOK"
    Public Shared Property COMMAND_LOGINONLY As String = "LOGINONLY"
    Public Shared Property COMMAND_STOPOUTLOOK As String = "STOPOUTLOOK"
    Public Shared Property COMMAND_LOGINOUTLOOK As String = "LOGINTOOUTLOOK"
    Public Shared Property COMMAND_LOGOFFOUTLOOK As String = "LOGOFFOUTLOOK"
    ''' <summary>
    ''' From here on, each command word ends in ':', unlike the five above.
    ''' </summary>
    Public Shared Property COMMAND_SETEXCLSTR As String = "SETEXCLSTR:"
    Public Shared Property COMMAND_SETCBASENAME As String = "SETCBASENAME:"
    Public Shared Property COMMAND_SETROOTFOLDER As String = "SETROOTFOLDER:"
    Public Shared Property COMMAND_SETFOLDER As String = "SETFOLDER:"
    Public Shared Property COMMAND_SETDEFAULTFOLDER As String = "SETDEFAULTFOLDER:"
    Public Shared Property COMMAND_ADDFOLDER As String = "ADDFOLDER:"
    Public Shared Property COMMAND_ADDFOLDERITEM As String = "ADDFOLDERITEM:"
    Public Shared Property COMMAND_SAVEITEMS As String = "SAVEITEMS:"
    Public Shared Property COMMAND_WALKSUBFOLDERS As String = "WALKSUBFOLDERS:"
    Public Shared Property COMMAND_ADDPSTSTORE As String = "ADDPSTSTORE:"
    Public Shared Property COMMAND_GETVALUE As String = "GETVALUE:"
    Public Shared Property COMMAND_QRETRY As String = "QRETRY:"

    ''' <summary>
    ''' This is a relative name, so the file calls in ConfigHelper resolve it against the process's
    ''' current directory. It is the path that ConfigHelper's overloads without a path read.
    ''' </summary>
    Public Shared Property SETTING_FENVOMEX_CONFIG_FILE As String = "config.txt"
    Public Shared Property SETTING_INACTIVE_TIME_OUT As Integer = 600

    Public Shared Property SETTING_AUTH_KEY As String = "YOUR_AUTH_KEY"

    Public Shared Property MAILSLOT_INBOUND_COMMANDS As String = "rdo_Outlook64"
    Public Shared Property MAILSLOT_INBOUND_DATA_IO As String = "rdo_Outlook64_IO"

    Public Shared Property MAILSLOT_OUTBOUND_COMMANDS As String = "fenvomex_Outlook64"
    Public Shared Property MAILSLOT_OUTBOUND_DATA_IO As String = "fenvomex_Outlook64_IO"

End Class
