''' <summary>
''' Checks UDPCommandObject's text form and its CompareTo without any network. The first test turns
''' a command into wire text and parses it back; the second fixes which differences CompareTo
''' reports.
''' </summary>
Public Class UdpCommandObjectTests

    <Fact>
    Public Sub ToStringAndParseRoundTripWithEncodedValues()
        Dim id = Guid.NewGuid()
        ' The Name value holds a comma, an ampersand and an equals sign, each of which would split
        ' a field or a pair if it were not URL-encoded on the way out.
        Dim sent As New UDPCommandObject(UDPCommand.ObjectChanged, id, New NameValueCollection From {{"Name", "a,b&c=d"}, {"Id", "7"}})
        Dim wire = sent.ToString()
        ' ObjectChanged is 20, so the wire text opens with 20 and then the guid.
        Assert.StartsWith($"20,{id},", wire)
        Dim received As New UDPCommandObject(wire)
        Assert.Equal(UDPCommand.ObjectChanged, received.Command)
        Assert.Equal(id, received.GUID)
        Assert.Equal("a,b&c=d", received.Parameters("Name"))
        Assert.Equal(0, received.CompareTo(sent))
    End Sub

    <Fact>
    Public Sub CompareToIsAnEqualityTest()
        Dim id = Guid.NewGuid()
        Dim withParams = New UDPCommandObject(UDPCommand.Patients, id, New NameValueCollection From {{"a", "1"}, {"b", "2"}})
        Dim reordered = New UDPCommandObject(UDPCommand.Patients, id, New NameValueCollection From {{"b", "2"}, {"a", "1"}})
        Assert.Equal(1, withParams.CompareTo(Nothing))
        Assert.Equal(0, New UDPCommandObject(UDPCommand.Patients, id).CompareTo(New UDPCommandObject(UDPCommand.Patients, id)))
        Assert.Equal(1, New UDPCommandObject(UDPCommand.Patients, id).CompareTo(New UDPCommandObject(UDPCommand.Ledgers, id)))
        Assert.Equal(1, New UDPCommandObject(UDPCommand.Patients, id).CompareTo(withParams))
        Assert.Equal(1, withParams.CompareTo(reordered))
        ' An empty third field parses to an empty collection, which differs from Nothing.
        Assert.Equal(1, New UDPCommandObject($"1,{id},").CompareTo(New UDPCommandObject(UDPCommand.Patients, id)))
    End Sub

End Class
