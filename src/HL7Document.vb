' Wraps XmlDocument so callers can query HL7 content with bare element names. Each Select method
' passes its path through insertPrefixToPath, which adds the hl7 prefix to unprefixed steps. The
' path is then evaluated with a namespace manager built once in the constructor, and any exception
' during evaluation yields Nothing. Because these methods are declared Overloads rather than
' Overrides, the rewriting applies only when the object is called through an HL7Document
' reference.
Option Explicit On

Imports System.Xml
Imports Microsoft.Web.Services3

Friend Class HL7Document
    Inherits XmlDocument

    ' ==============================================
    ' Class: HL7Document
    ' Purpose: represents an HL7 SOAP envelope document
    ' ==============================================

    Private m_nsmgr As XmlNamespaceManager


    Public Sub New()
        MyBase.New()
        ' The manager is built from this document's NameTable. hl7 and prefix0 map to the same HL7
        ' namespace, so either prefix matches the same elements.
        m_nsmgr = New XmlNamespaceManager(NameTable)
        m_nsmgr.AddNamespace("hl7", "urn:hl7-org:v3")
        m_nsmgr.AddNamespace("xsi", "http://www.w3.org/2001/XMLSchema-instance")
        m_nsmgr.AddNamespace("prefix0", "urn:hl7-org:v3")
        m_nsmgr.AddNamespace("bce", "http://www.bcedordelio.com/eHealth/AIMECS")
    End Sub

    Public Overloads Function SelectSingleNode(xpath As String) As XmlNode
        Dim pathUpdated = insertPrefixToPath(xpath)
        Try
            Return MyBase.SelectSingleNode(pathUpdated, m_nsmgr)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Overloads Function SelectSingleNodeStartingFromNode(crtNode As System.Xml.XmlNode, xpath As String) As XmlNode
        Dim pathUpdated = insertPrefixToPath(xpath)
        Try
            Return crtNode.SelectSingleNode(pathUpdated, m_nsmgr)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Overloads Function SelectNodesStartingFromNode(crtNode As System.Xml.XmlNode, xpath As String) As XmlNodeList
        Dim pathUpdated = insertPrefixToPath(xpath)
        Try
            Return crtNode.SelectNodes(pathUpdated, m_nsmgr)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Overloads Function SelectNodes(xpath As String) As XmlNodeList
        Dim pathUpdated = insertPrefixToPath(xpath)
        Try
            Return MyBase.SelectNodes(pathUpdated, m_nsmgr)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Function insertPrefixToPath(ByVal strPath As String) As String
        ' With On Error Resume Next a failing statement is skipped, and the function returns
        ' whatever it has built from the empty start.
        On Error Resume Next
        insertPrefixToPath = ""
        Dim strPathUpdated As String = removeWhitespacesFromPath(strPath)

        Dim arrPathsBuff As String() = Split(strPathUpdated, "/")

        For i As Integer = 0 To arrPathsBuff.Length - 1
            ' Length acts as a Boolean here: zero leaves empty segments unprefixed, but they are
            ' still joined so the slashes survive.
            If arrPathsBuff(i).Length Then
                Dim intColon As Integer = InStr(arrPathsBuff(i), ":")
                Dim intAt As Integer = InStr(arrPathsBuff(i), "@")
                Dim intDot As Integer = InStr(arrPathsBuff(i), ".")
                Dim intAsterisk As Integer = InStr(arrPathsBuff(i), "*")

                ' A node test such as text() or node() takes no prefix.
                If intColon = 0 And (Not intAt = 1) And (Not intDot = 1) And (Not intAsterisk = 1) And Not arrPathsBuff(i).EndsWith("()") Then
                    arrPathsBuff(i) = "hl7:" & arrPathsBuff(i)
                End If
            End If

            If i = 0 Then
                insertPrefixToPath = arrPathsBuff(0)
            Else
                insertPrefixToPath = insertPrefixToPath & "/" & arrPathsBuff(i)
            End If
        Next
    End Function

    Private Function removeWhitespacesFromPath(ByVal strPath As String) As String
        On Error Resume Next
        ' Removes spaces, tabs, carriage returns and line feeds anywhere in the path, inside
        ' quoted values as well.
        removeWhitespacesFromPath = strPath.Replace(" ", "")
        removeWhitespacesFromPath = removeWhitespacesFromPath.Replace(Chr(9), "")
        removeWhitespacesFromPath = removeWhitespacesFromPath.Replace(Chr(13), "")
        removeWhitespacesFromPath = removeWhitespacesFromPath.Replace(Chr(10), "")
    End Function
End Class
