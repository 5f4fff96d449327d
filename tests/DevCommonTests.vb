''' <summary>
''' The rules of devCommon that the server's calls rest on.
''' </summary>
Public Class DevCommonTests

    <Fact>
    Public Sub DatesWrittenThroughValueSortAsDates()
        Dim oList As New dbPacket
        For Each dDate As Date In {#10/1/2026#, #1/5/2027#, #9/1/2026 10:00:00 AM#}
            ' Item with True creates the child, and naming it by Count gives Row0, Row1 and Row2
            ' in insertion order.
            oList.Item("Row" & oList.Count, True).Value("DateStart") = dDate
        Next
        ' The values compare as dates, so ascending puts the earliest, Row2, first and descending
        ' gives the exact reverse.
        oList.Sort("DateStart", True)
        Assert.Equal({"Row2", "Row0", "Row1"}, oList.SubPackets.Select(Function(o) o.Name))
        oList.Sort("DateStart", False)
        Assert.Equal({"Row1", "Row0", "Row2"}, oList.SubPackets.Select(Function(o) o.Name))
    End Sub

    <Fact>
    Public Sub ValuesReachNestedChildrenAndFallBackToTheirDefault()
        Dim oPacket As New dbPacket("Packet", "Eof=1")
        ' A backslash path with True creates the missing CreateUser parent; the constructor's
        ' Eof=1 is already a child.
        oPacket.Value("CreateUser\Name", True) = "Ann"
        Assert.Equal("<Packet><Eof>1</Eof><CreateUser><Name>Ann</Name></CreateUser></Packet>", oPacket.OuterXml)
        oPacket.Value("Empty") = ""
        ' The default, returned as the string 100, replaces both a missing and an empty value,
        ' while a missing child is Nothing.
        Assert.Equal({"100", "100"}, {oPacket.Value("MaxRows", 100), oPacket.Value("Empty", 100)})
        Assert.Null(oPacket("Missing"))
    End Sub

    <Fact>
    Public Sub EqualsComparesTheXmlOfAConfiguration()
        Dim oConfig As dbPacket = UCDatabase.StringToPacket("<Configuration><Profile>Outlook</Profile></Configuration>")
        ' Equals compares against XML text, unparsable text is never equal, and StringToPacket
        ' turns unparsable or empty text into Nothing.
        Assert.True(oConfig.Equals("<Configuration><Profile>Outlook</Profile></Configuration>"))
        Assert.False(oConfig.Equals("<Configuration><Profile>Work</Profile></Configuration>"))
        Assert.False(oConfig.Equals("<Configuration>"))
        Assert.Null(UCDatabase.StringToPacket("<Configuration>"))
        Assert.Null(UCDatabase.StringToPacket(""))
    End Sub

    <Fact>
    Public Sub TrueAndFalseAreExplicitAndEmptyIsNeither()
        ' Both checks ignore case, and empty or unknown text counts as neither true nor false.
        Assert.Equal({True, True, True, False, False, False}, {"1", "Yes", "true", "0", "", "maybe"}.Select(AddressOf IsTrue))
        Assert.Equal({True, True, True, False, False}, {"0", "No", "FALSE", "1", ""}.Select(AddressOf IsFalse))
    End Sub

End Class
