Imports System.Xml
Imports PFLMNetClient

''' <summary>
''' The rules both ends rest on: CPXML's messages and schemas, and CEncrypt.
''' </summary>
Public Class SharedRulesTests

    Private Function Load(ByVal strXml As String) As XmlDocument
        Dim udtDoc As New XmlDocument
        udtDoc.LoadXml(strXml)
        Return udtDoc
    End Function

    <Fact>
    Public Sub CPXML_BuildsAndParsesEachMessageType()
        Dim udtXml As New CPXML
        ' Messages are built by the client's CPXML and parsed by the server's, which checks that
        ' both ends agree on the format.
        Dim udtServerXml As New BelteTor.CPXML

        Dim udtHello = Load(udtXml.BuildHelloMessage(New CHelloMessage With {.Passkey = "YOUR-HELLO-PASSKEY-GUID"}))
        Assert.Equal(BelteTor.PMsgType.PMSG_HELLO, udtServerXml.DetermineMessageType(udtHello))
        Dim udtHelloMessage As New BelteTor.CHelloMessage
        ' The server's hello parser accepts this passkey and rejects "other", so it checks the
        ' passkey's value and not just that it is present.
        Assert.True(udtServerXml.ParseHelloMessage(udtHello, udtHelloMessage))
        Assert.Equal("YOUR-HELLO-PASSKEY-GUID", udtHelloMessage.Passkey)
        Assert.False(udtServerXml.ParseHelloMessage(Load(udtXml.BuildHelloMessage(New CHelloMessage With {.Passkey = "other"})), udtHelloMessage))

        Dim udtHelloResponse As New CHelloMessageResponse
        ' The remaining round trips build and parse on the client's CPXML, checking each message
        ' type and one field that survives the trip.
        Dim udtDoc = Load(udtXml.BuildHelloMessageResponse(New CHelloMessageResponse With {.OldPasskey = "old", .NewPasskey = "new"}))
        Assert.Equal(PMsgType.PMSG_HELLO_RESPONSE, udtXml.DetermineMessageType(udtDoc))
        Assert.True(udtXml.ParseHelloMessageResponse(udtDoc, udtHelloResponse))
        Assert.Equal("new", udtHelloResponse.NewPasskey)

        Dim udtRequest As New CLicenseRequest
        udtDoc = Load(udtXml.BuildLicenseRequest(New CLicenseRequest With {.Passkey = "p", .SerialNumber = "s", .AccessCode = "a", .PCName = "pc", .UserName = "u"}))
        Assert.Equal(PMsgType.PMSG_LICENSE_REQUEST, udtXml.DetermineMessageType(udtDoc))
        Assert.True(udtXml.ParseLicenseRequest(udtDoc, udtRequest))
        Assert.Equal("pc", udtRequest.PCName)

        Dim udtRequestResponse As New CLicenseRequestResponse
        ' A nonzero ErrorCode is still parsed successfully, so a refusal arrives as data and not
        ' as a parse failure.
        udtDoc = Load(udtXml.BuildLicenseRequestResponse(New CLicenseRequestResponse With {.ErrorCode = 1, .ErrorDescription = "d", .CustomerNumber = 42, .Handle = "h"}))
        Assert.Equal(PMsgType.PMSG_LICENSE_REQUEST_RESPONSE, udtXml.DetermineMessageType(udtDoc))
        Assert.True(udtXml.ParseLicenseRequestResponse(udtDoc, udtRequestResponse))
        Assert.Equal(42, udtRequestResponse.CustomerNumber)
        Assert.Equal(1, udtRequestResponse.ErrorCode)

        Dim udtHeartbeat As New CHeartbeatMessage
        udtDoc = Load(udtXml.BuildHeartbeatMessage(New CHeartbeatMessage With {.Passkey = "hp"}))
        Assert.Equal(PMsgType.PMSG_HEARTBEAT, udtXml.DetermineMessageType(udtDoc))
        Assert.True(udtXml.ParseHeartbeatMessage(udtDoc, udtHeartbeat))
        Assert.Equal("hp", udtHeartbeat.Passkey)

        Dim udtHeartbeatResponse As New CHeartbeatMessageResponse
        udtDoc = Load(udtXml.BuildHeartbeatMessageResponse(New CHeartbeatMessageResponse With {.ValidationCode = 1, .OldPasskey = "o", .NewPasskey = "n"}))
        Assert.Equal(PMsgType.PMSG_HEARTBEAT_RESPONSE, udtXml.DetermineMessageType(udtDoc))
        Assert.True(udtXml.ParseHeartbeatMessageResponse(udtDoc, udtHeartbeatResponse))
        Assert.Equal(1, udtHeartbeatResponse.ValidationCode)

        Dim udtRelease As New CLicenseReleaseMessage
        udtDoc = Load(udtXml.BuildLicenseReleaseMessage(New CLicenseReleaseMessage With {.Handle = "rh"}))
        Assert.Equal(PMsgType.PMSG_LICENSE_RELEASE, udtXml.DetermineMessageType(udtDoc))
        Assert.True(udtXml.ParseLicenseReleaseMessage(udtDoc, udtRelease))
        Assert.Equal("rh", udtRelease.Handle)

        Dim udtStatus As New CLicenseStatusRequest
        udtDoc = Load(udtXml.BuildLicenseStatusRequest(New CLicenseStatusRequest With {.GUID = "g"}))
        Assert.Equal(PMsgType.PMSG_STATUS_REQUEST, udtXml.DetermineMessageType(udtDoc))
        Assert.True(udtXml.ParseLicenseStatusRequest(udtDoc, udtStatus))
        Assert.Equal("g", udtStatus.GUID)

        ' A root element that no message uses gives PMSG_UNKNOWN.
        Assert.Equal(PMsgType.PMSG_UNKNOWN, udtXml.DetermineMessageType(Load("<Other />")))
    End Sub

    <Fact>
    Public Sub CPXML_ParsersNeedEveryRequiredField()
        Dim udtXml As New CPXML
        Dim udtDoc = Load(udtXml.BuildLicenseRequest(New CLicenseRequest With {.Passkey = "p"}))
        ' With only Passkey set, the other fields are present but empty. Removing the last element
        ' is enough for the parse to fail.
        udtDoc.DocumentElement.RemoveChild(udtDoc.DocumentElement.LastChild)
        Assert.False(udtXml.ParseLicenseRequest(udtDoc, New CLicenseRequest))

        udtDoc = Load(udtXml.BuildHeartbeatMessageResponse(New CHeartbeatMessageResponse))
        ' Non-numeric text in the first element makes the heartbeat response parser return False.
        udtDoc.DocumentElement.FirstChild.InnerText = "x"
        Assert.False(udtXml.ParseHeartbeatMessageResponse(udtDoc, New CHeartbeatMessageResponse))
    End Sub

    <Fact>
    Public Sub CPXML_ASchemaFailureGives5()
        Dim udtXml As New CPXML
        Dim lError As Long = -1
        Dim strError As String = ""
        Dim udtDoc = Load(udtXml.BuildHelloMessageResponse(New CHelloMessageResponse With {.OldPasskey = "o", .NewPasskey = "n"}))
        ' A complete hello response passes with 0. Without its first element it fails with 5.
        ' Checked against the hello schema instead, it also gives 5.
        Assert.True(udtXml.ValidateXMLConformsToSchema(udtDoc, "PHelloMsgResponseSchema.xsd", lError, strError), strError)
        Assert.Equal(0, lError)

        udtDoc.DocumentElement.RemoveChild(udtDoc.DocumentElement.FirstChild)
        Assert.False(udtXml.ValidateXMLConformsToSchema(udtDoc, "PHelloMsgResponseSchema.xsd", lError, strError))
        Assert.Equal(5, lError)

        ' Reset so the last assertion proves that a schema mismatch sets 5 itself.
        lError = 0
        Assert.False(udtXml.ValidateXMLConformsToSchema(udtDoc, "PHelloMsgSchema.xsd", lError, strError))
        Assert.Equal(5, lError)
    End Sub

    <Fact>
    Public Sub CEncrypt_RoundTripsAsAsciiAndRejectsOtherText()
        Dim udtEncrypt As New CEncrypt
        ' The text contains a non-ASCII character, yet the cipher text must survive an ASCII round
        ' trip unchanged, as the wire code sends it with Encoding.ASCII.
        Dim strCipher As String = udtEncrypt.EncryptEnhancedHardCoded3DES("<PHelloMsg>é</PHelloMsg>")
        Assert.NotEqual("<PHelloMsg>é</PHelloMsg>", strCipher)
        Assert.Equal(strCipher, Text.Encoding.ASCII.GetString(Text.Encoding.ASCII.GetBytes(strCipher)))
        Assert.Equal("<PHelloMsg>é</PHelloMsg>", udtEncrypt.DecryptEnhancedHardCoded3DES(strCipher))
        ' Decrypting plain XML throws, so text that was never encrypted is not passed through.
        Assert.ThrowsAny(Of Exception)(Function() udtEncrypt.DecryptEnhancedHardCoded3DES("<PHelloMsg />"))
    End Sub
End Class
