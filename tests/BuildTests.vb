Imports System.Xml
Imports Xunit

Public Class BuildTests

    <Fact>
    Sub RequestKeepsCallOrderAndIsCleanedUp()
        ' NewApi deletes the cached auth token and initializes EHR/CLAIMS against a fresh copy of
        ' the shipped config, so no state carries over from other tests.
        Dim api As eClaimsAPI.Api = NewApi(NewBase())
        Assert.Equal(0L, api.createRequest("FICR_IN600102"))
        api.setValue("MESSAGE_ID", "m-1")
        api.setValue("SENDER_ADDRESS", "http://127.0.0.1/clinic?a=1&b=2")
        api.setValue("SENDER_ADDRESS", "&c=3", True)
        api.setAllValues("RECEIVER_ADDRESS", "http://127.0.0.1/ehr?a=1&b=2")
        api.addSection("CLAIM")
        api.setValue("CLAIM_ID", "C-1")
        api.setValue("SERVICE_FROM", "20261201")
        api.endSection("CLAIM")
        ' The second CLAIM gets STATUS and two ITEM sections, while the first gets neither, so the
        ' two claims can be told apart after finalizing.
        api.addSection("CLAIM")
        api.setValue("CLAIM_ID", "C-2")
        api.setValue("STATUS", "active")
        For Each code As String In {"A", "B"}
            api.addSection("ITEM")
            api.setValue("ITEM_CODE", code)
            api.endSection("ITEM")
        Next
        api.endSection("CLAIM")
        ' Setting a value with setAllValues after every section is closed still returns 0.
        Assert.Equal(0L, api.setAllValues("CREATION_TIME", "20261215"))
        Assert.Equal(0L, api.addSectionXml("REASON", "<reasonOf><note value='routine'/></reasonOf>"))
        Assert.Equal(0L, api.addSectionNode("EFFECTIVE_TIME", New eClaimsAPI.Timing().createTimestamp("20261214")))
        ' GetTempFileName creates an empty file, so the attachment path exists.
        Dim attachment As String = IO.Path.GetTempFileName()
        Assert.Equal(0L, api.addFileAttachment("note.txt", "note", attachment))
        Assert.Equal(0L, api.finalizeRequest())

        Dim doc As New XmlDocument()
        doc.LoadXml(api.getRequest())
        Dim ns As New XmlNamespaceManager(doc.NameTable)
        ns.AddNamespace("h", "urn:hl7-org:v3")
        Dim claims As XmlNodeList = doc.SelectNodes("//h:claim", ns)
        Assert.Equal(2, claims.Count)
        Assert.Equal("C-1", claims(0).SelectSingleNode("h:id/@extension", ns).Value)
        Assert.Equal("C-2", claims(1).SelectSingleNode("h:id/@extension", ns).Value)
        ' The first claim had no ITEM section, so no component elements are left under it.
        Assert.Equal(0, claims(0).SelectNodes("h:component", ns).Count)
        ' component[2] is the second ITEM added to C-2, whose code is B.
        Assert.Equal("B", claims(1).SelectSingleNode("h:component[2]/h:item/h:code/@code", ns).Value)
        ' After finalizing, no element still carries a WIPE or IVL attribute.
        Assert.Equal(0, doc.SelectNodes("//*[@WIPE or @IVL]").Count)
        ' IVL: the empty high is gone; nullFlavor: an empty one leaves a bare element, a value stays
        Assert.Equal(1, claims(0).SelectNodes("h:effectiveTime/*", ns).Count)
        ' The first claim never set STATUS, so its statusCode element is left with no attributes,
        ' while C-2 keeps code="active".
        Assert.Equal(0, claims(0).SelectSingleNode("h:statusCode", ns).Attributes.Count)
        Assert.Equal("<statusCode code=""active"" xmlns=""urn:hl7-org:v3"" />", claims(1).SelectSingleNode("h:statusCode", ns).OuterXml)
        Assert.Equal("routine", doc.SelectSingleNode("//reasonOf/note/@value").Value)
        Assert.Equal("20261214", doc.SelectSingleNode("//effectiveTime/@value").Value)
        Assert.Equal("http://127.0.0.1/clinic?a=1&b=2&c=3", doc.SelectSingleNode("/h:FICR_IN600102/h:sender/h:telecom/@value", ns).Value)
        Assert.Equal("http://127.0.0.1/ehr?a=1&b=2", doc.SelectSingleNode("/h:FICR_IN600102/h:receiver/h:telecom/@value", ns).Value)
    End Sub

    <Fact>
    Sub UnknownValueBlocksLaterBuildingCalls()
        Dim api As eClaimsAPI.Api = NewApi(NewBase())
        ' An unknown message type gives -2, and the error text names the type.
        Assert.Equal(-2L, api.createRequest("NoSuchMessage"))
        Assert.Contains("NoSuchMessage", api.getLastError())
        Assert.Equal(0L, api.createRequest("ClaimRequest"))
        ' -59 marks an unknown value name, and the next two building calls return the same -59
        ' instead of running, because a previous error is still held.
        Assert.Equal(-59L, api.setValue("NO_SUCH_VALUE", "x"))
        Assert.Equal(-59L, api.addSection("CLAIM"))
        Assert.Equal(-59L, api.finalizeRequest())
        ' The attachment call reports its own file-load code -112 here rather than -59.
        Assert.Equal(-112L, api.addFileAttachment("a.txt", "note", "/no/such/file"))
        ' With the previous-error check off, each call returns its own code: -63 for an ITEM with
        ' no CLAIM open, and -64 for ending ITEM while CLAIM is the open section.
        api.setCheckForPreviousError(False)
        Assert.Equal(-63L, api.addSection("ITEM"))
        Assert.Equal(0L, api.addSection("CLAIM"))
        Assert.Equal(-64L, api.endSection("ITEM"))
        ' A new request forgets the section the last one left open.
        Assert.Equal(0L, api.createRequest("ClaimRequest"))
        For i As Integer = 1 To 2
            Assert.Equal(0L, api.addSection("CLAIM"))
            Assert.Equal(0L, api.endSection("CLAIM"))
        Next
        ' Once finalized, the unused template sections are gone, and nothing more goes into them.
        api.finalizeRequest()
        ' -20 is returned for both kinds of insertion once the request is finalized.
        Assert.Equal(-20L, api.addSectionXml("REASON", "<reasonOf/>"))
        Assert.Equal(-20L, api.addSectionNode("EFFECTIVE_TIME", New eClaimsAPI.Timing().createTimestamp("20261214")))
    End Sub

End Class
