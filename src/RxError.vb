Imports System.Collections

'-----------------------------------------------
' error codes returned by the API functions
Public Class RxError
    ''' <summary>
    ''' Codes are negative and SUCCESS is zero, so a caller can treat any result below zero as a
    ''' failure. Each value must be unique, because New adds every code as a Hashtable key.
    ''' </summary>
    Public Const SUCCESS As Integer = 0
    ''' <summary>
    ''' -1 is not assigned, so -2 is the first failure code. getErrorDesc(-1) finds no entry and
    ''' falls back to the text "-1".
    ''' </summary>
    Public Const ERR_MSG_NAME_NOT_FOUND As Integer = -2
    ''' <summary>
    ''' Descriptions that end in a space, "for" or a colon are prefixes. The caller appends the
    ''' detail, e.g. DSC_LOAD_TEMPLATE &amp; the template file name.
    ''' </summary>
    Public Const DSC_MSG_NAME_NOT_FOUND As String = "Failed to find in the domain file a message named "
    ''' <summary>
    ''' Each ERR_ code from -3 through -67 is one less than the one before it and is followed by its
    ''' DSC_ text. New pairs them by name in its Add lines, not by their order in this file.
    ''' </summary>
    Public Const ERR_LOAD_TERRITORY_CFG As Integer = -3
    ''' <summary>
    ''' The detail goes straight after the trailing space. For example, DSC_LOAD_TERRITORY_CFG &amp;
    ''' "territory.cfg" yields "Failed to load territory configuration file territory.cfg".
    ''' </summary>
    Public Const DSC_LOAD_TERRITORY_CFG As String = "Failed to load territory configuration file "
    Public Const ERR_LOAD_DOMAIN_CFG As Integer = -4
    Public Const DSC_LOAD_DOMAIN_CFG As String = "Failed to load domain configuration file "
    Public Const ERR_LOAD_TEMPLATE As Integer = -5
    Public Const DSC_LOAD_TEMPLATE As String = "Failed to load template file "
    Public Const ERR_LOAD_MAPPING As Integer = -6
    Public Const DSC_LOAD_MAPPING As String = "Failed to load mapping file "
    Public Const ERR_LOAD_RESPONSE As Integer = -7
    ''' <summary>
    ''' This text ends with a period, so it is a complete sentence meant to be used as is. The
    ''' prefix texts above instead expect a caller to append something.
    ''' </summary>
    Public Const DSC_LOAD_RESPONSE As String = "Failed to load the XML response string."
    Public Const ERR_SAVE_RESPONSE As Integer = -8
    Public Const DSC_SAVE_RESPONSE As String = "Failed to save the XML response string to the file."
    Public Const ERR_MSG_TYPE_NOT_FOUND As Integer = -9
    ''' <summary>
    ''' A caller appends the interactionId value after the trailing space to name the definition
    ''' that was not found.
    ''' </summary>
    Public Const DSC_MSG_TYPE_NOT_FOUND As String = "Failed to find in the domain.cfg file the definition for interactionId "
    Public Const ERR_LOCATION_NOT_FOUND As Integer = -10
    ''' <summary>
    ''' This text ends in two spaces, as do DSC_ACTION_NOT_FOUND and DSC_OPERATION_NOT_FOUND.
    ''' Appended detail therefore follows after a double space.
    ''' </summary>
    Public Const DSC_LOCATION_NOT_FOUND As String = "Failed to find LOCATION for  "
    Public Const ERR_ACTION_NOT_FOUND As Integer = -11
    Public Const DSC_ACTION_NOT_FOUND As String = "Failed to find ACTION for  "
    Public Const ERR_OPERATION_NOT_FOUND As Integer = -12
    Public Const DSC_OPERATION_NOT_FOUND As String = "Failed to find OPERATION for  "
    Public Const ERR_LOAD_API_CONFIG As Integer = -13
    Public Const DSC_LOAD_API_CONFIG As String = "Failed to open API config file "
    Public Const ERR_VAR_NOT_FOUND As Integer = -14
    Public Const DSC_VAR_NOT_FOUND As String = "Failed to find in the template a variable named "
    Public Const ERR_SET_SERVER As Integer = -15
    Public Const DSC_SET_SERVER As String = "Server name (exp: 'DORDELIO') must be set before calling this function."
    Public Const ERR_SOAP As Integer = -16
    ''' <summary>
    ''' The text ends in a colon with no space, so an appended detail sits directly against the
    ''' colon unless the caller adds its own separator.
    ''' </summary>
    Public Const DSC_SOAP As String = "SOAP error:"
    Public Const ERR_SEND As Integer = -17
    ''' <summary>
    ''' The text ends in ": " so the failure detail can follow directly. This is the same pattern as
    ''' DSC_QUEUING and DSC_POLL_GEN_FILE below.
    ''' </summary>
    Public Const DSC_SEND As String = "Send failed: "
    Public Const ERR_SERVER_NAME As Integer = -18
    Public Const DSC_SERVER_NAME As String = "Failed to find in territory.cfg definition of the server named "
    Public Const ERR_CREDENTIALS As Integer = -19
    Public Const DSC_CREDENTIALS As String = "Credentials must be set before calling this function."
    Public Const ERR_SECT_NOT_FOUND As Integer = -20
    ''' <summary>
    ''' Unlike most section prefixes, this one ends in ": " before the section name is appended.
    ''' </summary>
    Public Const DSC_SECT_NOT_FOUND As String = "Failed to find in the template a section named: "
    Public Const ERR_SECT_READ_ONLY As Integer = -21
    Public Const DSC_SECT_READ_ONLY As String = "Section you are trying to add is defined as read only in mapping file: "
    Public Const ERR_INTERACTIONID As Integer = -22
    Public Const DSC_INTERACTIONID As String = "Failed to find interactionId in the given response message."
    Public Const ERR_XPATH_MISSING As Integer = -23
    Public Const DSC_XPATH_MISSING As String = "Failed to find attribute XPATH for section/value "
    Public Const ERR_WRITE_MISSING As Integer = -24
    Public Const DSC_WRITE_MISSING As String = "Failed to find attribute WRITE for section "
    Public Const ERR_BAD_PARAM As Integer = -25
    Public Const DSC_BAD_PARAM As String = "Wrong parameter value passed to function."
    Public Const ERR_RULE_SECTION As Integer = -26
    Public Const DSC_RULE_SECTION As String = "Failed validation rule for section "
    Public Const ERR_RULE_VALUE As Integer = -27
    Public Const DSC_RULE_VALUE As String = "Failed validation rule for value "
    Public Const ERR_VALIDATION As Integer = -28
    Public Const DSC_VALIDATION As String = "The business validation (as defined in the mapping file) of xml message failed."
    Public Const ERR_GENERAL As Integer = -29
    Public Const DSC_GENERAL As String = "Internal error (see details in the log file). Please retry and if the error persists contact customer support."
    Public Const ERR_QTY_UNKNOWN_TYPE As Integer = -30
    Public Const DSC_QTY_UNKNOWN_TYPE As String = "Unknown type used for quantity."
    Public Const ERR_TIME_UNKNOWN_TYPE As Integer = -31
    Public Const DSC_TIME_UNKNOWN_TYPE As String = "Unknown type used for time."
    Public Const ERR_QTY_TYPE_SET As Integer = -32
    Public Const DSC_QTY_TYPE_SET As String = "Quantity type was already set."
    Public Const ERR_TIME_TYPE_SET As Integer = -33
    Public Const DSC_TIME_TYPE_SET As String = "Timing type was already set."
    Public Const ERR_CREATE_MESSAGING As Integer = -34
    Public Const DSC_CREATE_MESSAGING As String = "Failed to instantiate the messaging COM object."
    Public Const ERR_CREATE_QUEUING As Integer = -35
    Public Const DSC_CREATE_QUEUING As String = "Failed to instantiate the queuing COM object."
    Public Const ERR_CREATE_SECURITY As Integer = -36
    Public Const DSC_CREATE_SECURITY As String = "Failed to instantiate the security COM object."
    Public Const ERR_CREATE_PSWDMGMT As Integer = -37
    Public Const DSC_CREATE_PSWDMGMT As String = "Failed to instantiate the password mgmt COM object."
    Public Const ERR_CREATE_TRANSMITTER As Integer = -38
    Public Const DSC_CREATE_TRANSMITTER As String = "Failed to instantiate the transmitter COM object."
    Public Const ERR_CREATE_LOGGER As Integer = -39
    Public Const DSC_CREATE_LOGGER As String = "Failed to instantiate the logger COM object."
    Public Const ERR_CREATE_POLLING As Integer = -40
    Public Const DSC_CREATE_POLLING As String = "Failed to instantiate the polling COM object."
    Public Const ERR_INIT_POLLING As Integer = -41
    Public Const DSC_INIT_POLLING As String = "Failed to initialize the Polling component."
    Public Const ERR_INIT_QUEUING As Integer = -42
    Public Const DSC_INIT_QUEUING As String = "Failed to initialize the Queuing component."
    Public Const ERR_POLLING_DISABLED As Integer = -43
    Public Const DSC_POLLING_DISABLED As String = "Polling was no enabled."
    Public Const ERR_QUEUING_DISABLED As Integer = -44
    Public Const DSC_QUEUING_DISABLED As String = "Queuing was no enabled."
    Public Const ERR_QUEUE_GEN_FILE As Integer = -45
    Public Const DSC_QUEUE_GEN_FILE As String = "Failed to generate a unique file name for queuing."
    Public Const ERR_QUEUING As Integer = -46
    ''' <summary>
    ''' This text ends in "error=" so a caller appends the underlying error value. For example,
    ''' DSC_QUEUING &amp; 5 gives "Failed to save message to queue: error=5". DSC_FOLDER and
    ''' DSC_QUEUING_READ follow the same pattern.
    ''' </summary>
    Public Const DSC_QUEUING As String = "Failed to save message to queue: error="
    Public Const ERR_QUEUE_OPEN_FILE As Integer = -47
    Public Const DSC_QUEUE_OPEN_FILE As String = "Failed to open the queue manager file."
    Public Const ERR_FOLDER As Integer = -48
    Public Const DSC_FOLDER As String = "Failed to create user data folder: error="
    Public Const ERR_QUEUING_READ As Integer = -49
    Public Const DSC_QUEUING_READ As String = "Failed to read queued message: error="
    Public Const ERR_INIT_TRANSMITTER As Integer = -50
    Public Const DSC_INIT_TRANSMITTER As String = "Failed to initialize the Transmitter component."
    Public Const ERR_USER_NAME As Integer = -51
    Public Const DSC_USER_NAME As String = "User name may not be empty."
    Public Const ERR_PASSWORD As Integer = -52
    Public Const DSC_PASSWORD As String = "Password may not be empty."
    Public Const ERR_ROLE As Integer = -53
    Public Const DSC_ROLE As String = "EHR role may not be null."
    Public Const ERR_NAMESPACE As Integer = -54
    Public Const DSC_NAMESPACE As String = "Failed to set namespace xmlns urn:hl7-org:v3 at the document root level."
    Public Const ERR_NULL_FLAVOR As Integer = -55
    Public Const DSC_NULL_FLAVOR As String = "Failed to clean up nullFlavor attributes."
    Public Const ERR_SECTION_XPATH As Integer = -56
    ''' <summary>
    ''' The section name appended here is one whose XPATH was found but did not select a node in the
    ''' template. ERR_XPATH_MISSING covers the case where the attribute itself is absent.
    ''' </summary>
    Public Const DSC_SECTION_XPATH As String = "Bad XPATH (does not identify a node in the template) for section "
    Public Const ERR_INCORRECT_URI As Integer = -57
    Public Const DSC_INCORRECT_URI As String = "Bad definition for server URL: "
    Public Const ERR_NOT_HTTPS As Integer = -58
    Public Const DSC_NOT_HTTPS As String = "Server URL must start with https://, but it is "
    Public Const ERR_VAR_DEF_NOT_FOUND As Integer = -59
    Public Const DSC_VAR_DEF_NOT_FOUND As String = "Failed to find in the mapping file the definition for value "
    Public Const ERR_VAR_EMPTY As Integer = -60
    ''' <summary>
    ''' This text is complete and takes no name, because the name itself is what was empty.
    ''' </summary>
    Public Const DSC_VAR_EMPTY As String = "Name of the section or value cannot be empty."
    Public Const ERR_ARG_EMPTY As Integer = -61
    Public Const DSC_ARG_EMPTY As String = "Argument cannot be empty."
    Public Const ERR_LANG As Integer = -62
    Public Const DSC_LANG As String = "Language must be either [en] or [fr]."
    Public Const ERR_SECT_NOT_DEFINED As Integer = -63
    Public Const DSC_SECT_NOT_DEFINED As String = "Failed to find in the mapping file the definition for section "
    Public Const ERR_SECTION_MISMATCH As Integer = -64
    ''' <summary>
    ''' A caller appends the section name given to the end call that did not match the open section.
    ''' </summary>
    Public Const DSC_SECTION_MISMATCH As String = "endSection does not match the addSection for a section named "
    Public Const ERR_IVL As Integer = -65
    ''' <summary>
    ''' This text has neither a trailing period nor a trailing space.
    ''' </summary>
    Public Const DSC_IVL As String = "Failed to clean up IVL section"
    Public Const ERR_REC_SECT_NOT_DEFINED As Integer = -66
    Public Const DSC_REC_SECT_NOT_DEFINED As String = "Failed to find in the mapping file the definition for recursive section "
    Public Const ERR_REC_XPATH_MISSING As Integer = -67
    ''' <summary>
    ''' -67 closes the first block of codes. The next assigned code is ERR_POLL_SYS at -100.
    ''' </summary>
    Public Const DSC_REC_XPATH_MISSING As String = "Failed to find attribute RECURSIVE_XPATH for section "
    ''' <summary>
    ''' Polling codes start at -100, so -68 to -99 are unassigned. Other codes can be added
    ''' there without clashing with this block.
    ''' </summary>
    Public Const ERR_POLL_SYS As Integer = -100
    ''' <summary>
    ''' This text ends with ". " so a detail appended after it reads as a new sentence.
    ''' </summary>
    Public Const DSC_POLL_SYS As String = "Received NACK during polling. "
    'used by VB app to figure out if we should try to step thru sites and log to POLFAIL.TXT
    Public Const DSC_POLL_SYS2 As String = "AR: please check UserID, password etc."
    Public Const ERR_POLL_SET As Integer = -101
    Public Const DSC_POLL_SET As String = "Failed to save fields from the poll request message."
    Public Const ERR_POLL_FILE As Integer = -102
    Public Const DSC_POLL_FILE As String = "Failed to open the polling results file."
    Public Const ERR_POLL_SAVE As Integer = -103
    Public Const DSC_POLL_SAVE As String = "Failed to save poll results."
    Public Const ERR_POLL_NEXT As Integer = -104
    Public Const DSC_POLL_NEXT As String = "Failed to build PollNext request message."
    Public Const ERR_POLL_GEN_FILE As Integer = -105
    ''' <summary>
    ''' The error text from the failed save goes after the trailing ": ".
    ''' </summary>
    Public Const DSC_POLL_GEN_FILE As String = "Saving polling result data failed with error: "
    Public Const ERR_COMM As Integer = -106
    ''' <summary>
    ''' -106 is the last polling code. Numbering then continues at -107 with the node and section
    ''' codes below, with no gap.
    ''' </summary>
    Public Const DSC_COMM As String = "Communication/SOAP failure."
    ''' <summary>
    ''' This text has no code of its own and is not in the lookup table, so getErrorDesc never
    ''' returns it.
    ''' </summary>
    Public Const DSC_WARN_POLL As String = "Some results were successfully saved. "
    Public Const ERR_PARENT_NODE As Integer = -107
    ''' <summary>
    ''' The caller appends the ID of the node that could not be found.
    ''' </summary>
    Public Const DSC_PARENT_NODE As String = "Failed to find node with ID "
    Public Const ERR_REMOVE_TMPL_SECT As Integer = -108
    Public Const DSC_REMOVE_TMPL_SECT As String = "Failed to remove the empty template sections."
    Public Const ERR_REMOVE_NODEID As Integer = -109
    Public Const DSC_REMOVE_NODEID As String = "Failed to remove the internal 'nodeID' attributes."
    Public Const ERR_SECTION_PATH As Integer = -110
    Public Const DSC_SECTION_PATH As String = "Failed to find section "
    Public Const ERR_XML_FRAGMENT As Integer = -111
    Public Const DSC_XML_FRAGMENT As String = "Failed to load the given XML fragment "
    Public Const ERR_FILE_NOTFOUND As Integer = -112
    ''' <summary>
    ''' -112 is the lowest code defined in this class, and New adds it last.
    ''' </summary>
    Public Const DSC_FILE_NOTFOUND As String = "Failed to load the given file "

    ''' <summary>
    ''' Starts at 0, the same as SUCCESS. The description starts as Nothing, so getLastErrorDesc
    ''' returns Nothing until a description has been set.
    ''' </summary>
    Private m_nLastError As Long
    ''' <summary>
    ''' This field starts as Nothing, but clearLastError sets it to "". After a clear,
    ''' getLastErrorDesc therefore returns an empty string rather than Nothing.
    ''' </summary>
    Private m_strLastError As String
    ''' <summary>
    ''' Keys are boxed Integer values taken from the constants above.
    ''' </summary>
    Private m_errors As Hashtable

    '------ method to set last error code and description
    Public Function setLastError(ByVal nErr As Long, _
      Optional ByVal sErr As String = "") As Long

        ' The code is stored even when it is SUCCESS. If only nErr is passed, the code changes
        ' while the description keeps its earlier text. For example, setLastError(ERR_SEND) leaves
        ' any previous message in place.
        m_nLastError = nErr
        'Set the description of input description
        'is provided - otherwise assume that function
        'code has already set up the proper description
        If "" <> sErr Then
            ' The stored text is whatever the caller built, usually a DSC_ prefix plus detail. An
            ' empty argument cannot clear it; use setLastErrorDesc("") or clearLastError for that.
            m_strLastError = sErr
        End If
        ' Returning the code lets a caller write Return setLastError(ERR_..., text) in a
        ' single step.
        setLastError = nErr
    End Function

    '-------- method returns last error description
    Public Function getLastErrorDesc() As String

        ' This returns the stored, possibly detailed text, not the fixed table entry. It is
        ' independent of m_nLastError, so after setLastErrorDesc the two can describe different
        ' errors.
        getLastErrorDesc = m_strLastError

    End Function

    '-------- function sets the last error string
    Public Function setLastErrorDesc(ByVal strNewLastErrDesc As String) As Boolean

        ' Only the text changes. getLastErrorNum keeps returning whatever code was set before.
        m_strLastError = strNewLastErrDesc
        ' Always True. There is no failure path.
        setLastErrorDesc = True

    End Function

    '---------- method returns the last error number
    Public Function getLastErrorNum() As Long

        ' The value is whatever setLastError last stored, or 0 after clearLastError. It need not
        ' be one of the constants, because setLastError accepts any Long.
        getLastErrorNum = m_nLastError

    End Function

    '---------- method to clear last error
    Public Sub clearLastError()

        'Clear the last error number and last error string
        m_nLastError = 0
        ' Setting the code to 0 makes getLastErrorNum report SUCCESS until the next setLastError.
        m_strLastError = ""

    End Sub

    ''' <summary>
    ''' Returns the fixed prefix text for a code, not the detailed last-error text. The
    ''' parameter must stay Integer: the table keys are boxed Int32, and a boxed Long never
    ''' equals them, so every lookup would miss.
    ''' </summary>
    Public Function getErrorDesc(ByRef nErr As Integer) As String

        ' This receives the table text or Nothing. The Nothing case selects the numeric fallback
        ' below.
        Dim errString As String

        ' Hashtable.Item returns Nothing for an absent key, and CStr(Nothing) stays Nothing,
        ' which the check below relies on.
        errString = CStr(m_errors.Item(nErr))

        If Not (errString Is Nothing) Then
            ' A found code returns only its fixed text. For example, getErrorDesc(-5) gives
            ' "Failed to load template file " with no file name attached.
            getErrorDesc = errString
        Else
            ' An unknown code falls back to its number as text, e.g. -99 gives "-99".
            getErrorDesc = CStr(nErr)
        End If

    End Function

    ''' <summary>
    ''' Each RxError instance builds its own table and its own last-error state. Errors recorded on
    ''' one instance are not visible through another.
    ''' </summary>
    Public Sub New()
        ' The table is built once per instance. Hashtable.Add throws ArgumentException if two
        ' constants share a value, so a new code needs an unused number and its own Add line
        ' here before getErrorDesc can find it.
        m_errors = New Hashtable

        ' SUCCESS maps to "OK", which has no DSC_ constant of its own, so getErrorDesc(0) returns
        ' "OK".
        m_errors.Add(SUCCESS, "OK")
        ' Each Add uses an ERR_ constant as the key and the DSC_ text of the same name as the
        ' value. The keys -2 through -67 follow in order after SUCCESS.
        m_errors.Add(ERR_MSG_NAME_NOT_FOUND, DSC_MSG_NAME_NOT_FOUND)
        m_errors.Add(ERR_LOAD_TERRITORY_CFG, DSC_LOAD_TERRITORY_CFG)
        m_errors.Add(ERR_LOAD_DOMAIN_CFG, DSC_LOAD_DOMAIN_CFG)
        m_errors.Add(ERR_LOAD_TEMPLATE, DSC_LOAD_TEMPLATE)
        m_errors.Add(ERR_LOAD_MAPPING, DSC_LOAD_MAPPING)
        m_errors.Add(ERR_LOAD_RESPONSE, DSC_LOAD_RESPONSE)
        m_errors.Add(ERR_SAVE_RESPONSE, DSC_SAVE_RESPONSE)
        m_errors.Add(ERR_MSG_TYPE_NOT_FOUND, DSC_MSG_TYPE_NOT_FOUND)
        m_errors.Add(ERR_LOCATION_NOT_FOUND, DSC_LOCATION_NOT_FOUND)
        m_errors.Add(ERR_ACTION_NOT_FOUND, DSC_ACTION_NOT_FOUND)
        m_errors.Add(ERR_OPERATION_NOT_FOUND, DSC_OPERATION_NOT_FOUND)
        m_errors.Add(ERR_LOAD_API_CONFIG, DSC_LOAD_API_CONFIG)
        m_errors.Add(ERR_VAR_NOT_FOUND, DSC_VAR_NOT_FOUND)
        m_errors.Add(ERR_SET_SERVER, DSC_SET_SERVER)
        m_errors.Add(ERR_SOAP, DSC_SOAP)
        m_errors.Add(ERR_SEND, DSC_SEND)
        m_errors.Add(ERR_SERVER_NAME, DSC_SERVER_NAME)
        m_errors.Add(ERR_CREDENTIALS, DSC_CREDENTIALS)
        m_errors.Add(ERR_SECT_NOT_FOUND, DSC_SECT_NOT_FOUND)
        m_errors.Add(ERR_SECT_READ_ONLY, DSC_SECT_READ_ONLY)
        m_errors.Add(ERR_INTERACTIONID, DSC_INTERACTIONID)
        m_errors.Add(ERR_XPATH_MISSING, DSC_XPATH_MISSING)
        m_errors.Add(ERR_WRITE_MISSING, DSC_WRITE_MISSING)
        m_errors.Add(ERR_BAD_PARAM, DSC_BAD_PARAM)
        m_errors.Add(ERR_RULE_SECTION, DSC_RULE_SECTION)
        m_errors.Add(ERR_RULE_VALUE, DSC_RULE_VALUE)
        m_errors.Add(ERR_VALIDATION, DSC_VALIDATION)
        m_errors.Add(ERR_GENERAL, DSC_GENERAL)
        m_errors.Add(ERR_QTY_UNKNOWN_TYPE, DSC_QTY_UNKNOWN_TYPE)
        m_errors.Add(ERR_TIME_UNKNOWN_TYPE, DSC_TIME_UNKNOWN_TYPE)
        m_errors.Add(ERR_QTY_TYPE_SET, DSC_QTY_TYPE_SET)
        m_errors.Add(ERR_TIME_TYPE_SET, DSC_TIME_TYPE_SET)
        m_errors.Add(ERR_CREATE_MESSAGING, DSC_CREATE_MESSAGING)
        m_errors.Add(ERR_CREATE_QUEUING, DSC_CREATE_QUEUING)
        m_errors.Add(ERR_CREATE_SECURITY, DSC_CREATE_SECURITY)
        m_errors.Add(ERR_CREATE_PSWDMGMT, DSC_CREATE_PSWDMGMT)
        m_errors.Add(ERR_CREATE_TRANSMITTER, DSC_CREATE_TRANSMITTER)
        m_errors.Add(ERR_CREATE_LOGGER, DSC_CREATE_LOGGER)
        m_errors.Add(ERR_CREATE_POLLING, DSC_CREATE_POLLING)
        m_errors.Add(ERR_INIT_POLLING, DSC_INIT_POLLING)
        m_errors.Add(ERR_INIT_QUEUING, DSC_INIT_QUEUING)
        m_errors.Add(ERR_POLLING_DISABLED, DSC_POLLING_DISABLED)
        m_errors.Add(ERR_QUEUING_DISABLED, DSC_QUEUING_DISABLED)
        m_errors.Add(ERR_QUEUE_GEN_FILE, DSC_QUEUE_GEN_FILE)
        m_errors.Add(ERR_QUEUING, DSC_QUEUING)
        m_errors.Add(ERR_QUEUE_OPEN_FILE, DSC_QUEUE_OPEN_FILE)
        m_errors.Add(ERR_FOLDER, DSC_FOLDER)
        m_errors.Add(ERR_QUEUING_READ, DSC_QUEUING_READ)
        m_errors.Add(ERR_INIT_TRANSMITTER, DSC_INIT_TRANSMITTER)
        m_errors.Add(ERR_USER_NAME, DSC_USER_NAME)
        m_errors.Add(ERR_PASSWORD, DSC_PASSWORD)
        m_errors.Add(ERR_ROLE, DSC_ROLE)
        m_errors.Add(ERR_NAMESPACE, DSC_NAMESPACE)
        m_errors.Add(ERR_NULL_FLAVOR, DSC_NULL_FLAVOR)
        m_errors.Add(ERR_SECTION_XPATH, DSC_SECTION_XPATH)
        m_errors.Add(ERR_INCORRECT_URI, DSC_INCORRECT_URI)
        m_errors.Add(ERR_NOT_HTTPS, DSC_NOT_HTTPS)
        m_errors.Add(ERR_VAR_DEF_NOT_FOUND, DSC_VAR_DEF_NOT_FOUND)
        m_errors.Add(ERR_VAR_EMPTY, DSC_VAR_EMPTY)
        m_errors.Add(ERR_ARG_EMPTY, DSC_ARG_EMPTY)
        m_errors.Add(ERR_LANG, DSC_LANG)
        m_errors.Add(ERR_SECT_NOT_DEFINED, DSC_SECT_NOT_DEFINED)
        m_errors.Add(ERR_SECTION_MISMATCH, DSC_SECTION_MISMATCH)
        m_errors.Add(ERR_IVL, DSC_IVL)
        m_errors.Add(ERR_REC_SECT_NOT_DEFINED, DSC_REC_SECT_NOT_DEFINED)
        m_errors.Add(ERR_REC_XPATH_MISSING, DSC_REC_XPATH_MISSING)
        ' For -100 the table holds only DSC_POLL_SYS. DSC_POLL_SYS2 is never added, so
        ' getErrorDesc cannot return it.
        m_errors.Add(ERR_POLL_SYS, DSC_POLL_SYS)
        m_errors.Add(ERR_POLL_SET, DSC_POLL_SET)
        m_errors.Add(ERR_POLL_FILE, DSC_POLL_FILE)
        m_errors.Add(ERR_POLL_SAVE, DSC_POLL_SAVE)
        m_errors.Add(ERR_POLL_NEXT, DSC_POLL_NEXT)
        m_errors.Add(ERR_POLL_GEN_FILE, DSC_POLL_GEN_FILE)
        m_errors.Add(ERR_COMM, DSC_COMM)
        m_errors.Add(ERR_PARENT_NODE, DSC_PARENT_NODE)
        m_errors.Add(ERR_REMOVE_TMPL_SECT, DSC_REMOVE_TMPL_SECT)
        m_errors.Add(ERR_REMOVE_NODEID, DSC_REMOVE_NODEID)
        m_errors.Add(ERR_SECTION_PATH, DSC_SECTION_PATH)
        m_errors.Add(ERR_XML_FRAGMENT, DSC_XML_FRAGMENT)
        ' Codes -68 to -99 and any code below -112 have no entry, so getErrorDesc returns them as
        ' their number in text.
        m_errors.Add(ERR_FILE_NOTFOUND, DSC_FILE_NOTFOUND)
    End Sub
End Class
