' A file logger exposed to COM. init reads an XML config for the log file name, the level and
' optional folders for saved HL7 and SOAP messages. It renames an oversized log to .bak and opens
' the log for appending; the log methods write only after init has opened the file and while
' enable has not turned output off. Level checks test both the numeric m_level and the string
' m_strLevel, so either one can admit a message. The save methods write whole XML documents only
' at numeric debug level and report the outcome through logDebug.
Option Strict Off
Option Explicit On

Imports System.Xml

''' <summary>
''' The three GUIDs here are the same values as the constants in the COM GUIDs region, so a change
''' to one must be made in both.
''' </summary>
<Microsoft.VisualBasic.ComClass("197fe16a-1f4c-4283-9e19-d55aa9b9f49b", "a9000b82-0219-4617-bebc-7d8c81ed2679", "a0206f94-1178-4e01-ba99-e78c56d34725")> _
Public Class Logger
    Implements ILogging

#Region "COM GUIDs"
    Public Const ClassId As String = "197fe16a-1f4c-4283-9e19-d55aa9b9f49b"
    Public Const InterfaceId As String = "a9000b82-0219-4617-bebc-7d8c81ed2679"
    Public Const EventsId As String = "a0206f94-1178-4e01-ba99-e78c56d34725"
#End Region

    ''' <summary>
    ''' Used when the config has no LOG/FILE node, and appended to the API folder in the same way as
    ''' a configured name.
    ''' </summary>
    Dim API_DEF_LOG_FILE As String = "eClaimsApi.log"

    Dim m_api As Api

    ''' <summary>
    ''' Becomes True only when init opens the file, so log calls made before init, or after a failed
    ''' open, write nothing.
    ''' </summary>
    Dim m_active As Boolean = False
    Dim m_enabled As Boolean = True
    ''' <summary>
    ''' Higher numbers mean more output: 1 admits errors and 4 admits everything.
    ''' </summary>
    Dim nLEVEL_ERROR As Integer = 1
    Dim nLEVEL_WARNING As Integer = 2
    Dim nLEVEL_INFO As Integer = 3
    Dim nLEVEL_DEBUG As Integer = 4
    Dim nLEVEL_NONE As Integer = 0
    Dim sERROR As String = "ERROR"
    Dim sWARNING As String = "WARNING"
    Dim sINFO As String = "INFO"
    Dim sDEBUG As String = "DEBUG"
    Dim sNONE As String = "NONE"
    ''' <summary>
    ''' The two level fields are kept separately, and a numeric config value changes only m_level,
    ''' leaving m_strLevel at "ERROR".
    ''' </summary>
    Dim m_level As Integer = nLEVEL_ERROR
    Dim m_strLevel As String = sERROR
    Dim m_fileNumber As Integer
    ''' <summary>
    ''' Size in bytes above which init renames the log to .bak before opening it.
    ''' </summary>
    Dim m_maxFileLen As Integer = 500000

    ''' <summary>
    ''' Nothing turns off the matching save method.
    ''' </summary>
    Dim m_strHL7OutFolder As String = Nothing
    Dim m_strSoapOutFolder As String = Nothing
    Dim m_strSoapInFolder As String = Nothing

    Dim m_strLastError As String

    Public Function init(ByRef api As Api, ByVal strApiCfgFile As String) As Long Implements ILogging.init
        m_api = api

        Dim logFile As String
        Dim activate As Boolean = True
        Dim xmlDoc As XmlDocument = New XmlDocument()
        Dim xmlLevel, xmlLogFile As XmlNode

        Try
            xmlDoc.Load(strApiCfgFile)
        Catch ex As Exception
            ' Returns the code from setLastError and leaves the logger inactive.
            init = m_api.setLastError(RxError.ERR_LOAD_API_CONFIG, "Initialize: Failed to open API config file " & strApiCfgFile)
            Exit Function
        End Try

        ' Find out where the log file goes
        xmlLogFile = xmlDoc.SelectSingleNode("/CONFIG/COMMON/LOG/FILE")
        If xmlLogFile Is Nothing Then
            ' No separator is inserted here, so the folder string and the name are joined as they
            ' are.
            logFile = RxUtils.getApiFolder() & API_DEF_LOG_FILE
        Else
            logFile = RxUtils.getApiFolder() & xmlLogFile.InnerText
        End If

        ' Should we save HL7 outbound messages?
        Try
            ' If the node is missing, SelectSingleNode returns Nothing and reading InnerText
            ' throws, so the Catch leaves the folder Nothing.
            m_strHL7OutFolder = xmlDoc.SelectSingleNode("/CONFIG/COMMON/LOG/SAVE_HL7_OUT/@FOLDER").InnerText
        Catch ex As Exception
            m_strHL7OutFolder = Nothing
        End Try

        ' Should we save SOAP outbound messages?
        Try
            m_strSoapOutFolder = xmlDoc.SelectSingleNode("/CONFIG/COMMON/LOG/SAVE_SOAP_OUT/@FOLDER").InnerText
        Catch ex As Exception
            m_strSoapOutFolder = Nothing
        End Try

        ' Should we save SOAP inbound messages?
        Try
            m_strSoapInFolder = xmlDoc.SelectSingleNode("/CONFIG/COMMON/LOG/SAVE_SOAP_IN/@FOLDER").InnerText
        Catch ex As Exception
            m_strSoapInFolder = Nothing
        End Try

        ' Set the appropriate log level
        xmlLevel = xmlDoc.SelectSingleNode("/CONFIG/COMMON/LOG/LEVEL")
        If Not xmlLevel Is Nothing Then
            Try
                ' Text such as "4" sets only m_level; text such as "DEBUG" fails CInt and falls
                ' through to the prefix tests, which are case-sensitive, so "debug" matches none
                ' of them and the defaults stay.
                m_level = CInt(xmlLevel.InnerText)
            Catch ex As Exception
                If xmlLevel.InnerText.StartsWith("E") Then
                    m_strLevel = sERROR : m_level = nLEVEL_ERROR
                ElseIf xmlLevel.InnerText.StartsWith("W") Then
                    m_strLevel = sWARNING : m_level = nLEVEL_WARNING
                ElseIf xmlLevel.InnerText.StartsWith("I") Then
                    m_strLevel = sINFO : m_level = nLEVEL_INFO
                ElseIf xmlLevel.InnerText.StartsWith("D") Then
                    m_strLevel = sDEBUG : m_level = nLEVEL_DEBUG
                ElseIf xmlLevel.InnerText.StartsWith("N") Then
                    ' A numeric "0" reaches m_level but does not clear activate, so the file is
                    ' still opened and logError still writes.
                    m_strLevel = sNONE : m_level = nLEVEL_NONE : activate = False
                End If
            End Try
        End If

        ' Log file rotation
        Try
            ' FileLen throws when the log does not exist yet, and the outer Catch then skips
            ' rotation.
            If (CInt(FileLen(logFile)) > m_maxFileLen) Then
                Dim nBakLen As Integer
                Try
                    nBakLen = FileLen(logFile & ".bak")
                Catch ex As Exception
                    ' -1 marks a missing backup; an existing one is deleted first so that Rename
                    ' has a free target, which means only one backup generation is kept.
                    nBakLen = -1
                End Try
                If (nBakLen > 0) Then Kill(logFile & ".bak")
                Rename(logFile, logFile & ".bak")
            End If
        Catch ex As Exception

        End Try

        ' Should we activate the file output
        If Not activate Then
            m_active = False
        Else
            Try

                m_fileNumber = FreeFile()
                ' Append mode creates the file if needed; if the open fails, m_active stays False
                ' and no error is reported.
                FileOpen(m_fileNumber, logFile, OpenMode.Append)
                m_active = True

            Catch ex As Exception

            End Try
        End If

        init = Err.Number

    End Function

    Public Function logWarning(ByVal s As String) As Long Implements ILogging.logWarning
        ' Passes for any numeric level above 1 or a string level of WARNING, INFO or DEBUG. For
        ' example, setLevel(1) followed by setStrLevel("DEBUG") still lets warnings through.
        If m_active And m_enabled AndAlso (m_level > nLEVEL_ERROR Or m_strLevel = sWARNING Or m_strLevel = sINFO Or m_strLevel = sDEBUG) Then
            ' Writes the current time, the level name and the message as print-zone fields on one
            ' line.
            PrintLine(m_fileNumber, Now, sWARNING, s)
        End If
    End Function

    Public Function logDebug(ByVal s As String) As Long Implements ILogging.logDebug
        ' Needs a numeric level of exactly 4, so a level of 5 passes warnings but not info or
        ' debug.
        If m_active And m_enabled AndAlso (m_level = nLEVEL_DEBUG Or m_strLevel = sDEBUG) Then
            PrintLine(m_fileNumber, Now, sDEBUG, s)
        End If
    End Function

    Public Function logInfo(ByVal s As String) As Long Implements ILogging.logInfo
        If m_active And m_enabled AndAlso (m_level = nLEVEL_INFO Or m_level = nLEVEL_DEBUG Or m_strLevel = sINFO Or m_strLevel = sDEBUG) Then
            PrintLine(m_fileNumber, Now, sINFO, s)
        End If
    End Function

    Public Function logError(ByVal s As String) As Long Implements ILogging.logError
        ' Errors ignore the level entirely and depend only on the file being open and output being
        ' enabled.
        If m_active And m_enabled Then
            PrintLine(m_fileNumber, Now, sERROR, s)
        End If
    End Function

    ''' <summary>
    ''' Turns output off without closing the file; the return value is never set.
    ''' </summary>
    Public Function enable(ByVal enableFlag As Boolean) As Boolean Implements ILogging.enable
        m_enabled = enableFlag
    End Function

    Public Function setLevel(ByVal newLevel As Integer) As Integer Implements ILogging.setLevel
        ' m_strLevel is left unchanged, and the log checks OR the two fields, so lowering the
        ' output needs both setters.
        m_level = newLevel
    End Function
    Public Function setStrLevel(ByVal newStrLevel As String) As String Implements ILogging.setStrLevel
        m_strLevel = newStrLevel
        Return m_strLevel
    End Function

    Public Function getLevel() As Integer Implements ILogging.getLevel
        getLevel = m_level
    End Function

    Public Function getStrLevel() As String Implements ILogging.getStrLevel
        Return m_strLevel
    End Function

    Public Function LEVEL_ERROR() As Integer Implements ILogging.LEVEL_ERROR
        LEVEL_ERROR = nLEVEL_ERROR
    End Function

    Public Function LEVEL_WARNING() As Integer Implements ILogging.LEVEL_WARNING
        LEVEL_WARNING = nLEVEL_WARNING
    End Function

    Public Function LEVEL_INFO() As Integer Implements ILogging.LEVEL_INFO
        LEVEL_INFO = nLEVEL_INFO
    End Function
    Public Function LEVEL_DEBUG() As Integer Implements ILogging.LEVEL_DEBUG
        LEVEL_DEBUG = nLEVEL_DEBUG
    End Function

    Public Function STRING_ERROR() As String Implements ILogging.STRING_ERROR
        STRING_ERROR = sERROR
    End Function

    Public Function STRING_WARNING() As String Implements ILogging.STRING_WARNING
        STRING_WARNING = sWARNING
    End Function

    Public Function STRING_INFO() As String Implements ILogging.STRING_INFO
        STRING_INFO = sINFO
    End Function

    Public Function STRING_DEBUG() As String Implements ILogging.STRING_DEBUG
        STRING_DEBUG = sDEBUG
    End Function

    Public Function saveHL7Out(ByVal xmlDoc As XmlDocument, Optional ByVal interactionId As String = "") As Long Implements ILogging.saveHL7Out
        ' Compares only the numeric level, so setStrLevel("DEBUG") alone does not enable saving.
        If Me.getLevel = Me.LEVEL_DEBUG() And m_strHL7OutFolder IsNot Nothing Then
            Try
                ' The name is the interaction id, an underscore and a timestamp down to
                ' ten-thousandths of a second; two saves within the same tick overwrite each
                ' other.
                Dim fileName As String = m_strHL7OutFolder & "/" & interactionId & Format(Now, "_yyyyMMddHHmmss.ffff") & ".xml"
                xmlDoc.Save(fileName)
                logDebug("HL7 request saved to file " & fileName)
            Catch ex As Exception
                ' Save failures go only to the debug log and are not returned to the caller.
                logDebug("failed to save HL7 request: " & ex.Message)
            End Try
        End If
    End Function

    Public Function saveSoapOut(ByVal xmlDoc As XmlDocument, Optional ByVal location As String = "", Optional ByVal interactionId As String = "") As Long Implements ILogging.saveSoapOut
        If Me.getLevel = Me.LEVEL_DEBUG() And m_strSoapOutFolder IsNot Nothing Then
            Try
                ' With both optional arguments empty, the name begins with "_" followed by the
                ' timestamp's own underscore.
                Dim fileName As String = m_strSoapOutFolder & "/" & location & "_" & interactionId & Format(Now, "_yyyyMMddHHmmss.ffff") & ".xml"
                xmlDoc.Save(fileName)
                logDebug("SOAP request saved to file " & fileName)
            Catch ex As Exception
                logDebug("failed to save SOAP request: " & ex.Message)
            End Try
        End If
    End Function

    Public Function saveSoapIn(ByVal xmlDoc As XmlDocument) As Long Implements ILogging.saveSoapIn
        If Me.getLevel = Me.LEVEL_DEBUG() And m_strSoapInFolder IsNot Nothing Then
            Try
                ' "RESP_" together with the leading underscore of the format gives a double
                ' underscore before the timestamp.
                Dim fileName As String = m_strSoapInFolder & "/" & "RESP_" & Format(Now, "_yyyyMMddHHmmss.ffff") & ".xml"
                xmlDoc.Save(fileName)
                logDebug("SOAP response saved to file " & fileName)
            Catch ex As Exception
                logDebug("failed to save SOAP response: " & ex.Message)
            End Try
        End If
    End Function

End Class
