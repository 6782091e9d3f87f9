Imports System.IO.Path
Imports System.IO

'-------------------------------------------------------------------
' collection of common utility functions, common to Configurator 
' and Message Processor
Class RxUtils

    ' base folder, if set by the calling application
    ' otherwise, API is looking for config files (mapping, template etc.)
    ' relative to the location of API itself
    Private Shared m_strBasePath As String = Nothing

    ' to be called by the calling appplication
    Public Shared Function setApiBaseFolder(ByVal strBasePath As String) As Boolean

        ' Rejects Nothing or empty and returns False, keeping any earlier base folder. Once
        ' set, the base can never go back to Nothing.
        If strBasePath Is Nothing Or strBasePath = "" Then
            Return False
        Else
            m_strBasePath = strBasePath
            ' make sure it ends with a slash
            If Not (m_strBasePath.EndsWith("/") Or m_strBasePath.EndsWith("\")) Then
                m_strBasePath = m_strBasePath & "/"
            End If

            Return True
        End If

    End Function

    'retrieve the function's folder
    Public Shared Function getApiFolder() As String

        If m_strBasePath Is Nothing Then
            Return getAppPath()
        Else
            Return m_strBasePath
        End If

    End Function


    'get current application path including backslash
    Public Shared Function getAppPath() As String
        'NOTE: APP.PATH should not be used as on a VB .NET web server it will point to the
        ' windows SYSTEM32 directory!!!
        Dim strPath As String = Reflection.Assembly.GetAssembly(GetType(Api)).Location
        ' Keeps the trailing backslash, e.g. "C:\app\bin\api.dll" gives "C:\app\bin\". With no
        ' backslash the result is "".
        Return strPath.Substring(0, 1 + strPath.LastIndexOf("\"))
    End Function

End Class
