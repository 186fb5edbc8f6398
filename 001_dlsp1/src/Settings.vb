' Holds shared constants for config file names, logging, connection-string keys and per-document
' processing status, and its constructor builds the MyDB settings object from the values passed
' in. A conditional compilation symbol fixes CONST_ROUTER.
Imports Common.paramo_errors
Partial Public Class Settings
#Region "class constructor"
    ' ----------------------------------------------------------------
    ' al crear la instancia paso la lista de conexiones del config file
    Public Sub New(ByVal _connString As String, _
                  ByVal _errLogPath As String, _
                  ByVal _serviceName As String, _
                  ByVal _showErrorMsgBox As Boolean, _
                  ByVal _dbType As String)

        ' The arguments are reordered: the service name goes before the error log path, the
        ' opposite of this constructor's parameter order, so keep both lists in step when editing.
        MyDB = New Settings.DB(_connString, _
                              _serviceName, _
                              _errLogPath, _
                              _showErrorMsgBox, _
                              _dbType)

    End Sub
#End Region
#Region "constantes"
#Region "PARAMO"
    ''' <summary>
    ''' Size limit for the error log file; 196608 is 192 × 1024.
    ''' </summary>
    Public Const MAX_ERROR_LOG_FILESIZE As Integer = 196608
    Public Const FIN_DE_LINEA As String = "~"
    Public Const KEY_VALUE_SEPARADOR As String = "="

    Public Const PARAMO_CONFIG_FILENAME As String = "paramo.ini"
    Public Const WI_SERVICENAME_KEYNAME As String = "web_invoke_paramo"
    Public Const WEB_GATEWAY_CONFIG_FILENAME As String = "web.config"

    Public Const NLOG_NAMESPACE_NLOG As String = "NLog"
    Public Const NLOG_NAMESPACE_LOGGER As String = "Logger"
    Public Const NLOG_CONFIG_FILE_PATH As String = "NLog.config"

    Public Const db_nonamed_connectionString As String = "connectionString"
    ''' <summary>
    ''' The named key is the unnamed one plus a trailing underscore, so a test such as
    ''' StartsWith(db_nonamed_connectionString) matches both.
    ''' </summary>
    Public Const db_named_connectionString As String = "connectionString_"

    Public Const balancer_instances_separator As String = ","
#End Region
#Region "Status del proceso general de un XmlDocument x"
    ''' <summary>
    ''' Each status value is the same text as its constant name, so a stored or logged status reads
    ''' back as the identifier.
    ''' </summary>
    Public Const ST_NOINICIALIZADO As String = "ST_NOINICIALIZADO"
    Public Const ST_CARGO_FROMFILE As String = "ST_CARGO_FROMFILE"
    Public Const ST_INICIALIZADO As String = "ST_INICIALIZADO"
    Public Const ST_CARGO_FROMISAM As String = "ST_CARGO_FROMISAM"
    Public Const ST_SE_HOMOLOGO_CONTRA_UGEL As String = "ST_SE_HOMOLOGO_CONTRA_UGEL"
    Public Const ST_FINALIZO_PROCESSING As String = "ST_FINALIZO_PROCESSING"
    Public Const ST_CREO_XMLARMADO As String = "ST_CREO_XMLARMADO"
#End Region
#End Region
#Region "constantes de compilacion"
#If router = 1 Then
    ''' <summary>
    ''' Fixed when compiling: True only if the symbol router is defined as 1; any other value or an
    ''' undefined symbol gives False, and no runtime setting changes it.
    ''' </summary>
    Public Const CONST_ROUTER As Boolean = True
#Else
    Public Const CONST_ROUTER As Boolean = False
#End If

#End Region

End Class
