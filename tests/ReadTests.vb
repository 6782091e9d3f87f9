Imports Xunit

Public Class ReadTests

    ''' <summary>
    ''' Two claimResult elements: C-1 with items A and B, and C-2 with item C; the acknowledgement
    ''' targets id R-1.
    ''' </summary>
    Const Reply As String = "<FICR_IN610102 ITSVersion='XML_1.0' xmlns='urn:hl7-org:v3'><id extension='7'/>" &
        "<acknowledgement typeCode='AA'><targetMessage><id root='R-1'/></targetMessage></acknowledgement><controlActEvent><subject>" &
        "<claimResult><id extension='C-1'/><netAmt value='5'/><component><item><code code='A'/></item></component><component><item><code code='B'/></item></component></claimResult>" &
        "<claimResult><id extension='C-2'/><netAmt value='6'/><component><item><code code='C'/></item></component></claimResult>" &
        "</subject></controlActEvent></FICR_IN610102>"

    <Fact>
    Sub ReplyIsWalkedBySectionsAndValues()
        Dim base As String = NewBase()
        Dim domain As String = IO.Path.Combine(base, "config", "claims", "domain.xml")
        ' A domain file with the mapping name on a line of its own
        IO.File.WriteAllText(domain, IO.File.ReadAllText(domain).Replace("<MAPPING>claim_result_map.xml", "<MAPPING>" & vbLf & "  claim_result_map.xml" & vbLf))
        Dim api As eClaimsAPI.Api = NewApi(base)
        Assert.Equal(0L, api.loadResponse(Reply))
        Assert.Equal("FICR_IN610102", api.getCurrentType())
        Assert.Equal("7", api.getValue("MSG_ID"))
        ' getValueAsNode gives the attribute node, while getValueAsXml gives the element's markup.
        Assert.Equal("AA", api.getValueAsNode("ACK_CODE").Value)
        Assert.Contains("<id root=""R-1""", api.getValueAsXml("ACKNOWLEDGEMENT"))
        Dim seen As New List(Of String)
        ' Each hasNextSection("CLAIM") moves to the next claim, and the inner ITEM loop walks only
        ' the items of the current claim, which gives C-1, A, B, C-2, C.
        While api.hasNextSection("CLAIM")
            seen.Add(api.getValue("CLAIM_ID") & "=" & api.getValue("AMOUNT"))
            While api.hasNextSection("ITEM")
                seen.Add(api.getValue("ITEM_CODE"))
            End While
        End While
        Assert.Equal({"C-1=5", "A", "B", "C-2=6", "C"}, seen)
        ' Once the loop has returned False, the next call starts over at the first claim;
        ' endSection closes that open loop.
        Assert.True(api.hasNextSection("CLAIM"))
        Assert.Equal(0L, api.endSection("CLAIM"))
        seen.Clear()
        ' hasRecursiveSection walks the items of all claims in one pass, and
        ' hasNextValue/getNextValue then iterate every CLAIM_ID value.
        While api.hasRecursiveSection("ALL_ITEMS")
            seen.Add(api.getValue("ITEM_CODE"))
        End While
        While api.hasNextValue("CLAIM_ID")
            seen.Add(api.getNextValue("CLAIM_ID"))
        End While
        Assert.Equal({"A", "B", "C", "C-1", "C-2"}, seen)
        ' A new reply drops the section loop left open on the last one.
        Assert.True(api.hasNextSection("CLAIM"))
        Assert.Equal(0L, api.loadResponse(Reply.Replace("C-1", "C-9")))
        ' After the new load, getValue reads the first claim again, now C-9.
        Assert.Equal("C-9", api.getValue("CLAIM_ID"))
    End Sub

    <Fact>
    Sub UnknownReplyTypeIsRefused()
        Dim api As eClaimsAPI.Api = NewApi(NewBase())
        ' Unparsable text gives -7, and a root of no known type gives -9.
        Assert.Equal(-7L, api.loadResponse("<not xml"))
        Assert.Equal(-9L, api.loadResponse("<Unknown ITSVersion='XML_1.0'><x/></Unknown>"))
        ' The empty-header form reads the type from an interactionId element.
        api.setServer("EHR_USIP3")
        ' For EHR_USIP3 the same document gives -22, because it holds no interactionId.
        Assert.Equal(-22L, api.loadResponse("<Unknown ITSVersion='XML_1.0'><x/></Unknown>"))
    End Sub

End Class
