Imports Xunit

Public Class NodeBuilderTests

    <Fact>
    Sub TimingBuildsBoundedPeriodicInterval()
        Dim timing As New eClaimsAPI.Timing()
        ' The date range and the frequency are joined into one SXPR_TS node with one comp element
        ' each.
        Dim node As Xml.XmlNode = timing.createBoundedPeriodicInterval(timing.createDateRange("20260101", "20260131"), timing.createFrequency("3", "1", "d"))
        Assert.Equal("SXPR_TS", node.Attributes("xsi:type").Value)
        Assert.Equal("I", node.SelectSingleNode("comp[@operator]/@operator").Value)
        Assert.Equal("20260131", node.SelectSingleNode("comp[1]/high/@value").Value)
        Assert.Equal("3", node.SelectSingleNode("comp[2]/frequency/numerator/@value").Value)
        ' The frequency comp, the second one, has no operator attribute; only the comp before it
        ' carries operator I.
        Assert.Null(node.SelectSingleNode("comp[2]/@operator"))
    End Sub

    <Fact>
    Sub QuantityDropsEmptyParts()
        Dim quantity As New eClaimsAPI.Quantity()
        ' Only low and high are set, so the serialized IVL_PQ holds just those two children, plus
        ' the xsi namespace needed for xsi:type.
        quantity.setNameAndType("doseQuantity", "IVL_PQ")
        quantity.setLow("1", "mg")
        quantity.setHigh("5", "mg")
        Assert.Equal("<doseQuantity xsi:type=""IVL_PQ"" xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"">" &
                     "<low value=""1"" unit=""mg"" /><high value=""5"" unit=""mg"" /></doseQuantity>", quantity.getNode().OuterXml)
        ' setBasic gives a plain element with value and unit and no xsi:type; it is cast because
        ' its declared return type is not XmlNode.
        Assert.Equal("<doseQuantity value=""5"" unit=""mg"" />", CType(quantity.setBasic("doseQuantity", "5", "mg"), Xml.XmlNode).OuterXml)
    End Sub

End Class
