' Builds small XML timing fragments (single timestamps, intervals given by low, high, center or
' width, frequencies, and a combined bounded periodic expression) by splicing caller strings into
' fixed markup. Each builder wraps its markup in a DocRoot element that declares the xsi prefix,
' parses it into its own XmlDocument, and returns a deep copy of the first element under that
' root. A parse or other failure is caught, and the caller gets Nothing instead of an exception.
' createBoundedPeriodicInterval consumes the nodes returned by the interval and frequency
' builders, while getNode and parseLiteral read the shared m_xmlDoc field.
Option Strict Off
Option Explicit On

Imports System
Imports System.Xml
Imports System.Math
Imports System.Convert

''' <summary>
''' The ComClass attribute exposes this class to COM under the three GUIDs below, so changing any of
''' them changes the identity that registered COM clients bind to.
''' </summary>
<ComClass(Timing.ClassId, Timing.InterfaceId, Timing.EventsId)> _
Public Class Timing

    Public Const ClassId As String = "7bbed036-80df-40ae-a252-45299cc96f91"
    Public Const InterfaceId As String = "5f30fe09-4f65-4c4a-8816-a741f2690dc1"
    Public Const EventsId As String = "31fc1f08-0e0b-474a-92bf-2a84cfbb6e97"

    Private m_xmlDoc As New XmlDocument()

    Private m_strXmlIvl As String = _
        "<DocRoot xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance'>" & _
            "<effectiveTime xsi:type=''>" & _
                "<low value=''/>" & _
                    "<high value=''/>" & _
                        "<center value=''/>" & _
                            "<width value='' unit=''/>" & _
                                "</effectiveTime>" & _
                                    "</DocRoot>"

    Private m_strXmlFreq As String = _
        "<DocRoot xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance'>" & _
            "<effectiveTime xsi:type='PIVL_TS'>" & _
            "<frequency>" & _
                 vbTab & "<numerator value='3'/>" & _
                 "<denominator value='1' unit='d'/>" & _
            "</frequency>" & _
            "</effectiveTime>" & _
         "</DocRoot>"


    Private m_type As String = ""

    Private IVL_TS As String = "IVL_TS"
    Private URG_TS As String = "URG_TS"
    Private SXPR_TS As String = "SXPR_TS"
    Private PIVL_TS As String = "PIVL_TS"

    ''' <summary>
    ''' Returns the first node of the caller's fragment. It wraps the fragment in a DocRoot that
    ''' declares xsi, so fragments that carry xsi:type can be parsed. For null, empty or blank input
    ''' it sets Err.Number and Err.Description and returns Nothing, while a parse failure returns
    ''' Nothing without touching Err.
    ''' </summary>
    Public Function parseXml(ByVal strXmlValue As String) As XmlNode

        parseXml = Nothing

        ' In Visual Basic, comparing a string with Nothing is the same as comparing with "", and
        ' OrElse skips the Trim call when the string is null, so Trim never runs on a null
        ' reference.
        If strXmlValue = Nothing OrElse strXmlValue.Trim = "" Then
            Err.Number = RxError.ERR_XML_FRAGMENT ' The XML fragment was invalid, empty or corrupt
            Err.Description = "Timing::parseXml: Failed to load the given XML fragment " & strXmlValue
            Exit Function
        End If

        Dim xmlDoc As New XmlDocument
        Dim strNewDoc As String = "<DocRoot xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance'>" & strXmlValue & "</DocRoot>"

        Try
            xmlDoc.LoadXml(strNewDoc)
            ' The built string has no XML declaration, so the document's FirstChild is DocRoot and
            ' its FirstChild is the fragment's first node. For a fragment such as "<a/><b/>", only
            ' <a/> is returned.
            parseXml = xmlDoc.ImportNode(xmlDoc.FirstChild.FirstChild, True)

        Catch ex As Exception

        End Try

    End Function

    Public Function parseLiteral(ByVal strTimeDesc As String) As XmlNode
        parseLiteral = m_xmlDoc.ImportNode(m_xmlDoc.FirstChild.FirstChild, True)

    End Function

    ''' <summary>
    ''' Strips every element whose value attribute is empty from m_xmlDoc, then returns a deep copy
    ''' of the first element under its root. The removal is permanent, so later calls on the shared
    ''' document see the trimmed tree.
    ''' </summary>
    Public Function getNode() As XmlNode
        Try
            Dim reqElement As XmlNode
            ' The XPath matches only elements whose value attribute is present and empty. A <width
            ' value='' unit='d'/> element is removed even though unit is set, while elements with
            ' no value attribute stay.
            reqElement = m_xmlDoc.SelectSingleNode("//*[@value='']")
            ' The query is re-run after each removal instead of once, because removing a node
            ' (with all its children) changes the tree. The loop ends when no match remains.
            Do While (Not (reqElement Is Nothing))
                reqElement.ParentNode.RemoveChild(reqElement)
                reqElement = m_xmlDoc.SelectSingleNode("//*[@value='']")
            Loop
            getNode = m_xmlDoc.ImportNode(m_xmlDoc.FirstChild.FirstChild, True)
        Catch ex As Exception
            getNode = Nothing
        End Try

    End Function

    ''' <summary>
    ''' The value goes inside a single-quoted attribute without escaping. A value that contains a
    ''' single quote, a '&lt;' or a bare '&amp;' makes LoadXml throw, so the method returns Nothing.
    ''' </summary>
    Public Function createTimestamp(ByVal value As String) As XmlNode

        Try
            Dim strXmlIvl As String
            strXmlIvl = "<DocRoot xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance'>" & _
                            "<effectiveTime value='" & value & "'/>" & _
                        "</DocRoot>"

            Dim xmlDoc As New XmlDocument
            xmlDoc.LoadXml(strXmlIvl)

            createTimestamp = xmlDoc.ImportNode(xmlDoc.FirstChild.FirstChild, True)
        Catch ex As Exception
            createTimestamp = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Produces an IVL_TS interval that has only a low bound. The same quoting rule as
    ''' createTimestamp applies.
    ''' </summary>
    Public Function createStartDate(ByVal low As String) As XmlNode

        Try
            Dim strXmlIvl As String
            strXmlIvl = "<DocRoot xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance'>" & _
                            "<effectiveTime xsi:type='IVL_TS'>" & _
                                "<low value='" & low & "'/>" & _
                            "</effectiveTime>" & _
                        "</DocRoot>"

            Dim xmlDoc As New XmlDocument
            xmlDoc.LoadXml(strXmlIvl)
            createStartDate = xmlDoc.ImportNode(xmlDoc.FirstChild.FirstChild, True)
        Catch ex As Exception
            createStartDate = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Produces an IVL_TS interval that has only a high bound.
    ''' </summary>
    Public Function createEndDate(ByVal high As String) As XmlNode

        Try
            Dim strXmlIvl As String
            strXmlIvl = "<DocRoot xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance'>" & _
                            "<effectiveTime xsi:type='IVL_TS'>" & _
                            "<high value='" & high & "'/>" & _
                            "</effectiveTime>" & _
                        "</DocRoot>"

            Dim xmlDoc As New XmlDocument
            xmlDoc.LoadXml(strXmlIvl)

            createEndDate = xmlDoc.ImportNode(xmlDoc.FirstChild.FirstChild, True)
        Catch ex As Exception
            createEndDate = Nothing
        End Try

    End Function

    ''' <summary>
    ''' This two-argument overload gives an IVL_TS with both low and high. The three-argument
    ''' overload below gives low plus a width and unit instead, and Visual Basic picks between them
    ''' by argument count.
    ''' </summary>
    Public Function createDateRange(ByVal low As String, _
                                    ByVal high As String) As XmlNode
        Dim strXmlIvl As String
        Dim xmlDoc As New XmlDocument()

        Try
            strXmlIvl = "<DocRoot xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance'>" & _
                            "<effectiveTime xsi:type='IVL_TS'>" & _
                                "<low value='" & low & "'/>" & _
                                "<high value='" & high & "'/>" & _
                            "</effectiveTime>" & _
                        "</DocRoot>"

            xmlDoc.LoadXml(strXmlIvl)

            createDateRange = xmlDoc.ImportNode(xmlDoc.FirstChild.FirstChild, True)
        Catch ex As Exception
            createDateRange = Nothing
        End Try

    End Function

    Public Function createDateRange(ByVal low As String, _
                                    ByVal width As String, _
                                    ByVal unit As String) As XmlNode
        Try
            Dim strXmlIvl As String
            strXmlIvl = "<DocRoot xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance'>" & _
                            "<effectiveTime xsi:type='IVL_TS'>" & _
                                "<low value='" & low & "'/>" & _
                                "<width value='" & width & "' unit='" & unit & "'/>" & _
                            "</effectiveTime>" & _
                        "</DocRoot>"

            Dim xmlDoc As New XmlDocument()
            xmlDoc.LoadXml(strXmlIvl)

            createDateRange = xmlDoc.ImportNode(xmlDoc.FirstChild.FirstChild, True)
        Catch ex As Exception
            createDateRange = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Produces a URG_TS element built from a center value and a width with its unit, instead of
    ''' explicit bounds.
    ''' </summary>
    Public Function createUncertainDateRange(ByVal center As String, ByVal width As String, ByVal unit As String) As XmlNode

        Try
            Dim strXmlIvl As String
            strXmlIvl = "<DocRoot xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance'>" & _
                            "<effectiveTime xsi:type='URG_TS'>" & _
                                "<center value='" & center & "'/>" & _
                                "<width value='" & width & "' unit='" & unit & "'/>" & _
                            "</effectiveTime>" & _
                        "</DocRoot>"

            Dim xmlDoc As New XmlDocument
            xmlDoc.LoadXml(strXmlIvl)

            createUncertainDateRange = xmlDoc.ImportNode(xmlDoc.FirstChild.FirstChild, True)
        Catch ex As Exception
            createUncertainDateRange = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Produces an IVL_TS that holds only a width and unit, with no anchoring low, high or center.
    ''' </summary>
    Public Function createDuration(ByVal width As String, ByVal unit As String) As XmlNode

        Try
            Dim strXmlIvl As String
            strXmlIvl = "<DocRoot xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance'>" & _
                            "<effectiveTime xsi:type='IVL_TS'>" & _
                                "<width value='" & width & "' unit='" & unit & "'/>" & _
                            "</effectiveTime>" & _
                        "</DocRoot>"

            Dim xmlDoc As New XmlDocument
            xmlDoc.LoadXml(strXmlIvl)

            createDuration = xmlDoc.ImportNode(xmlDoc.FirstChild.FirstChild, True)
        Catch ex As Exception
            createDuration = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Produces a PIVL_TS frequency. For example, ("3", "1", "d") yields
    ''' &lt;frequency&gt;&lt;numerator value='3'/&gt;&lt;denominator value='1'
    ''' unit='d'/&gt;&lt;/frequency&gt;.
    ''' </summary>
    Public Function createFrequency(ByVal numerator As String, ByVal denominator As String, ByVal unit As String) As XmlNode

        Try
            Dim strXmlFreq As String
            strXmlFreq = "<DocRoot xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance'>" & _
                            "<effectiveTime xsi:type='PIVL_TS'>" & _
                            "<frequency>" & _
                                 "<numerator value='" & numerator & "'/>" & _
                                 "<denominator value='" & denominator & "' unit='" & unit & "'/>" & _
                            "</frequency>" & _
                         "</effectiveTime>" & _
                        "</DocRoot>"

            Dim xmlDoc As New XmlDocument
            xmlDoc.LoadXml(strXmlFreq)

            createFrequency = xmlDoc.ImportNode(xmlDoc.FirstChild.FirstChild, True)
        Catch ex As Exception
            createFrequency = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Combines an interval node and a frequency node, such as those returned above, into one
    ''' SXPR_TS effectiveTime whose children are the two parts renamed to comp. A null argument
    ''' throws inside the Try, so the method returns Nothing.
    ''' </summary>
    Public Function createBoundedPeriodicInterval(ByVal interval As XmlNode, ByVal frequency As XmlNode) As XmlNode

        Try
            Dim strXmlIvl As String
            Dim strXmlFreq As String
            strXmlIvl = interval.OuterXml
            strXmlFreq = frequency.OuterXml

            Dim strXmlBoundedPeriodicInterval As String
            strXmlBoundedPeriodicInterval = strXmlIvl & strXmlFreq

            ' This is a plain text replace, so every occurrence of "effectiveTime" is renamed,
            ' including the matching closing tags of both parts.
            strXmlBoundedPeriodicInterval = strXmlBoundedPeriodicInterval.Replace("effectiveTime", "comp")
            ' OuterXml writes attributes in double quotes, which is why the search uses double
            ' quotes even though the builders wrote single quotes. Only an IVL_TS part gets
            ' operator="I". For example, <effectiveTime xsi:type="IVL_TS"><low
            ' value="A"/></effectiveTime> becomes <comp xsi:type="IVL_TS" operator="I"><low
            ' value="A"/></comp>, while a URG_TS or untyped interval is left without an operator.
            strXmlBoundedPeriodicInterval = strXmlBoundedPeriodicInterval.Replace("xsi:type=""IVL_TS""", "xsi:type=""IVL_TS"" operator=""I""")

            Dim strXmlTiming As String

            ' Both comp parts become sibling children of the new SXPR_TS element, interval first
            ' and then frequency, in the order they were concatenated.
            strXmlTiming = "<DocRoot xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance'>" & _
                            "<effectiveTime xsi:type='SXPR_TS'>" & strXmlBoundedPeriodicInterval & "</effectiveTime>" & _
                        "</DocRoot>"

            Dim xmlDoc As New XmlDocument()
            xmlDoc.LoadXml(strXmlTiming)

            createBoundedPeriodicInterval = xmlDoc.ImportNode(xmlDoc.FirstChild.FirstChild, True)
        Catch ex As Exception
            createBoundedPeriodicInterval = Nothing
        End Try

    End Function

End Class
