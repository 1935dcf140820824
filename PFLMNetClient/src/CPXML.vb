' Converts license-service messages between objects and XML text and reads the encrypted license
' file. Each Build function makes a fresh XmlDocument with a declaration and a root element in
' that message's own namespace, fills child elements from the object passed in, and returns the
' serialized string. Each Parse function walks an XmlDocument with an XmlNodeReader and copies the
' text of known elements into the object or lists passed in, so a caller first uses
' DetermineMessageType to pick the matching Parse function. ValidateXMLConformsToSchema checks a
' document against an XSD embedded in the assembly, and ParseLicenseFile chains file reading,
' decryption, that validation and a node walk. Option Compare Text makes the = and Select Case
' string comparisons here case-insensitive, including every element-name match and the hello
' passkey check. The only state kept between calls is the pair of validation fields at the end of
' the class, which each validation resets before it runs.
Option Compare Text
Option Strict On
Option Explicit On

Imports System.Xml

''' <summary>
''' Holds no per-message state, so one instance can build and parse any number of messages; element
''' names are the only link between a Build function and the Parse function that reads its output,
''' so a name changed in one must be changed in the other.
''' </summary>
Friend Class CPXML
    ' Handles all Tasks/Operations associated with XML
    ' Creating new, writing, reading and parsing messages from the remote client

    Public Function BuildHelloMessage(ByVal udtHelloMessage As CHelloMessage) As String
        ' Builds the Hello Message Based Upon the UDT Passed In
        Dim xml As New XmlDocument
        Dim xmlProcessingInstruction As XmlProcessingInstruction
        Dim xmlRootElement As XmlNode
        Dim xmlPasskey As XmlNode

        ' The declaration is added as a processing instruction and appended before the root so
        ' that it is the first node and OuterXml starts with it.
        xmlProcessingInstruction = xml.CreateProcessingInstruction("xml", "version='1.0' encoding='utf-8'")
        xml.AppendChild(xmlProcessingInstruction)

        ' The root is created with a namespace URI and no prefix, so it serializes with a default
        ' xmlns declaration. The child below repeats the same URI and therefore inherits that
        ' default unprefixed; created with no URI, it would serialize with xmlns="" and fall
        ' outside the root's namespace.
        xmlRootElement = xml.CreateNode(XmlNodeType.Element, "PHelloMsg", "http://www.vendor.example/flm/PHelloMsgSchema.xsd")
        xml.AppendChild(xmlRootElement)

        xmlPasskey = xml.CreateNode(XmlNodeType.Element, "Passkey", "http://www.vendor.example/flm/PHelloMsgSchema.xsd")
        ' InnerText stores the value as a text node, so characters such as < or & are escaped on
        ' output rather than read as markup.
        xmlPasskey.InnerText = udtHelloMessage.Passkey
        xmlRootElement.AppendChild(xmlPasskey)

        ' OuterXml serializes the whole document, declaration included, and adds no indentation
        ' because no whitespace nodes were ever added.
        BuildHelloMessage = xml.OuterXml
        Exit Function
    End Function

    ''' <summary>
    ''' Same pattern as BuildHelloMessage, with a PHelloMsgResponse root that carries OldPasskey
    ''' followed by NewPasskey. ParseHelloMessageResponse accepts these two elements in either
    ''' order.
    ''' </summary>
    Public Function BuildHelloMessageResponse(ByVal udtHelloMessageResponse As CHelloMessageResponse) As String
        ' Builds the Hello Response Message Based Upon the UDT Passed In
        Dim xml As New XmlDocument
        Dim xmlProcessingInstruction As XmlProcessingInstruction
        Dim xmlRootElement As XmlElement
        Dim xmlOldPasskey As XmlElement
        Dim xmlNewPasskey As XmlElement

        xmlProcessingInstruction = xml.CreateProcessingInstruction("xml", "version='1.0' encoding='utf-8'")
        xml.AppendChild(xmlProcessingInstruction)

        ' CreateNode is declared to return XmlNode. Asking for XmlNodeType.Element yields an
        ' XmlElement, so this CType, which Option Strict requires, succeeds.
        xmlRootElement = CType(xml.CreateNode(XmlNodeType.Element, "PHelloMsgResponse", "http://www.vendor.example/flm/PHelloMsgResponseSchema.xsd"), System.Xml.XmlElement)
        xml.AppendChild(xmlRootElement)

        xmlOldPasskey = CType(xml.CreateNode(XmlNodeType.Element, "OldPasskey", "http://www.vendor.example/flm/PHelloMsgResponseSchema.xsd"), System.Xml.XmlElement)
        xmlOldPasskey.InnerText = udtHelloMessageResponse.OldPasskey
        xmlRootElement.AppendChild(xmlOldPasskey)

        xmlNewPasskey = CType(xml.CreateNode(XmlNodeType.Element, "NewPasskey", "http://www.vendor.example/flm/PHelloMsgResponseSchema.xsd"), System.Xml.XmlElement)
        xmlNewPasskey.InnerText = udtHelloMessageResponse.NewPasskey
        xmlRootElement.AppendChild(xmlNewPasskey)

        BuildHelloMessageResponse = xml.OuterXml
        Exit Function
    End Function

    ''' <summary>
    ''' Writes five children under PLicenseRequest in the order Passkey, SerialNumber, AccessCode,
    ''' PCName, UserName. ParseLicenseRequest needs all five to be present but does not depend on
    ''' their order.
    ''' </summary>
    Public Function BuildLicenseRequest(ByVal udtLicenseRequest As CLicenseRequest) As String
        ' Builds the License Request Message based upon the UDT Passed In
        Dim xml As New XmlDocument
        Dim xmlProcessingInstruction As XmlProcessingInstruction
        Dim xmlRootElement As XmlElement
        Dim xmlPasskey As XmlElement
        Dim xmlSerialNumber As XmlElement
        Dim xmlAccessCode As XmlElement
        Dim xmlPCName As XmlElement
        Dim xmlUserName As XmlElement

        xmlProcessingInstruction = xml.CreateProcessingInstruction("xml", "version='1.0' encoding='utf-8'")
        xml.AppendChild(xmlProcessingInstruction)

        xmlRootElement = CType(xml.CreateNode(XmlNodeType.Element, "PLicenseRequest", "http://www.vendor.example/flm/PLicenseRequestSchema.xsd"), System.Xml.XmlElement)
        xml.AppendChild(xmlRootElement)

        xmlPasskey = CType(xml.CreateNode(XmlNodeType.Element, "Passkey", "http://www.vendor.example/flm/PLicenseRequestSchema.xsd"), System.Xml.XmlElement)
        xmlPasskey.InnerText = udtLicenseRequest.Passkey
        xmlRootElement.AppendChild(xmlPasskey)

        xmlSerialNumber = CType(xml.CreateNode(XmlNodeType.Element, "SerialNumber", "http://www.vendor.example/flm/PLicenseRequestSchema.xsd"), System.Xml.XmlElement)
        xmlSerialNumber.InnerText = udtLicenseRequest.SerialNumber
        xmlRootElement.AppendChild(xmlSerialNumber)

        xmlAccessCode = CType(xml.CreateNode(XmlNodeType.Element, "AccessCode", "http://www.vendor.example/flm/PLicenseRequestSchema.xsd"), System.Xml.XmlElement)
        xmlAccessCode.InnerText = udtLicenseRequest.AccessCode
        xmlRootElement.AppendChild(xmlAccessCode)

        xmlPCName = CType(xml.CreateNode(XmlNodeType.Element, "PCName", "http://www.vendor.example/flm/PLicenseRequestSchema.xsd"), System.Xml.XmlElement)
        xmlPCName.InnerText = udtLicenseRequest.PCName
        xmlRootElement.AppendChild(xmlPCName)

        xmlUserName = CType(xml.CreateNode(XmlNodeType.Element, "UserName", "http://www.vendor.example/flm/PLicenseRequestSchema.xsd"), System.Xml.XmlElement)
        xmlUserName.InnerText = udtLicenseRequest.UserName
        xmlRootElement.AppendChild(xmlUserName)

        BuildLicenseRequest = xml.OuterXml
        Exit Function
    End Function

    ''' <summary>
    ''' Writes six children under PLicenseRequestResponse. ErrorCode and CustomerNumber are numeric
    ''' and are turned to text with CStr; ParseLicenseRequestResponse turns them back with CLng, so
    ''' an error code of 42 travels as "42" and returns as 42.
    ''' </summary>
    Public Function BuildLicenseRequestResponse(ByVal udtLicenseRequestResponse As CLicenseRequestResponse) As String
        ' Builds the License Request Response Message Based upon the UDT Passed In
        Dim xml As New XmlDocument
        Dim xmlProcessingInstruction As XmlProcessingInstruction
        Dim xmlRootElement As XmlElement
        Dim xmlErrorCode As XmlElement
        Dim xmlErrorDescription As XmlElement
        Dim xmlNewPasskey As XmlElement
        Dim xmlOldPasskey As XmlElement
        Dim xmlCustomerNumber As XmlElement
        Dim xmlHandle As XmlElement

        xmlProcessingInstruction = xml.CreateProcessingInstruction("xml", "version='1.0' encoding='utf-8'")
        xml.AppendChild(xmlProcessingInstruction)

        xmlRootElement = CType(xml.CreateNode(XmlNodeType.Element, "PLicenseRequestResponse", "http://www.vendor.example/flm/PLicenseRequestResponseSchema.xsd"), System.Xml.XmlElement)
        xml.AppendChild(xmlRootElement)

        ' If ErrorCode is moved or renamed, ParseLicenseRequestResponse never sets its matching
        ' flag and returns False for every message.
        xmlErrorCode = CType(xml.CreateNode(XmlNodeType.Element, "ErrorCode", "http://www.vendor.example/flm/PLicenseRequestResponseSchema.xsd"), System.Xml.XmlElement)
        xmlErrorCode.InnerText = CStr(udtLicenseRequestResponse.ErrorCode)
        xmlRootElement.AppendChild(xmlErrorCode)

        xmlErrorDescription = CType(xml.CreateNode(XmlNodeType.Element, "ErrorDescription", "http://www.vendor.example/flm/PLicenseRequestResponseSchema.xsd"), System.Xml.XmlElement)
        xmlErrorDescription.InnerText = udtLicenseRequestResponse.ErrorDescription
        xmlRootElement.AppendChild(xmlErrorDescription)

        xmlOldPasskey = CType(xml.CreateNode(XmlNodeType.Element, "OldPasskey", "http://www.vendor.example/flm/PLicenseRequestResponseSchema.xsd"), System.Xml.XmlElement)
        xmlOldPasskey.InnerText = udtLicenseRequestResponse.OldPasskey
        xmlRootElement.AppendChild(xmlOldPasskey)

        xmlNewPasskey = CType(xml.CreateNode(XmlNodeType.Element, "NewPasskey", "http://www.vendor.example/flm/PLicenseRequestResponseSchema.xsd"), System.Xml.XmlElement)
        xmlNewPasskey.InnerText = udtLicenseRequestResponse.NewPasskey
        xmlRootElement.AppendChild(xmlNewPasskey)

        xmlCustomerNumber = CType(xml.CreateNode(XmlNodeType.Element, "CustomerNumber", "http://www.vendor.example/flm/PLicenseRequestResponseSchema.xsd"), System.Xml.XmlElement)
        xmlCustomerNumber.InnerText = CStr(udtLicenseRequestResponse.CustomerNumber)
        xmlRootElement.AppendChild(xmlCustomerNumber)

        xmlHandle = CType(xml.CreateNode(XmlNodeType.Element, "Handle", "http://www.vendor.example/flm/PLicenseRequestResponseSchema.xsd"), System.Xml.XmlElement)
        xmlHandle.InnerText = udtLicenseRequestResponse.Handle
        xmlRootElement.AppendChild(xmlHandle)

        BuildLicenseRequestResponse = xml.OuterXml
        Exit Function
    End Function

    ''' <summary>
    ''' Writes a PHeartbeatMsg root with a single Passkey child. ParseHeartbeatMessage reads it back
    ''' and accepts any passkey text.
    ''' </summary>
    Public Function BuildHeartbeatMessage(ByVal udtHeartbeatMessage As CHeartbeatMessage) As String
        ' Builds the Heartbeat Message Based Upon the UDT Passed In
        Dim xml As New XmlDocument
        Dim xmlProcessingInstruction As XmlProcessingInstruction
        Dim xmlRootElement As XmlElement
        Dim xmlPasskey As XmlElement

        xmlProcessingInstruction = xml.CreateProcessingInstruction("xml", "version='1.0' encoding='utf-8'")
        xml.AppendChild(xmlProcessingInstruction)

        xmlRootElement = CType(xml.CreateNode(XmlNodeType.Element, "PHeartbeatMsg", "http://www.vendor.example/flm/PHeartbeatMsgSchema.xsd"), System.Xml.XmlElement)
        xml.AppendChild(xmlRootElement)

        xmlPasskey = CType(xml.CreateNode(XmlNodeType.Element, "Passkey", "http://www.vendor.example/flm/PHeartbeatMsgSchema.xsd"), System.Xml.XmlElement)
        xmlPasskey.InnerText = udtHeartbeatMessage.Passkey
        xmlRootElement.AppendChild(xmlPasskey)

        BuildHeartbeatMessage = xml.OuterXml
        Exit Function
    End Function

    ''' <summary>
    ''' Writes a PHeartbeatMsgResponse root carrying ValidationCode, OldPasskey and NewPasskey.
    ''' ValidationCode is numeric and goes through CStr here and through CLng in
    ''' ParseHeartbeatMessageResponse.
    ''' </summary>
    Public Function BuildHeartbeatMessageResponse(ByVal udtHeartbeatMessageResponse As CHeartbeatMessageResponse) As String
        ' Builds the Heartbeat Message Based Upon the UDT Passed In
        Dim xml As New XmlDocument
        Dim xmlProcessingInstruction As XmlProcessingInstruction
        Dim xmlRootElement As XmlElement
        Dim xmlValidationCode As XmlElement
        Dim xmlNewPasskey As XmlElement
        Dim xmlOldPasskey As XmlElement

        xmlProcessingInstruction = xml.CreateProcessingInstruction("xml", "version='1.0' encoding='utf-8'")
        xml.AppendChild(xmlProcessingInstruction)

        xmlRootElement = CType(xml.CreateNode(XmlNodeType.Element, "PHeartbeatMsgResponse", "http://www.vendor.example/flm/PHeartbeatMsgResponseSchema.xsd"), System.Xml.XmlElement)
        xml.AppendChild(xmlRootElement)

        xmlValidationCode = CType(xml.CreateNode(XmlNodeType.Element, "ValidationCode", "http://www.vendor.example/flm/PHeartbeatMsgResponseSchema.xsd"), System.Xml.XmlElement)
        xmlValidationCode.InnerText = CStr(udtHeartbeatMessageResponse.ValidationCode)
        xmlRootElement.AppendChild(xmlValidationCode)

        xmlOldPasskey = CType(xml.CreateNode(XmlNodeType.Element, "OldPasskey", "http://www.vendor.example/flm/PHeartbeatMsgResponseSchema.xsd"), System.Xml.XmlElement)
        xmlOldPasskey.InnerText = udtHeartbeatMessageResponse.OldPasskey
        xmlRootElement.AppendChild(xmlOldPasskey)

        xmlNewPasskey = CType(xml.CreateNode(XmlNodeType.Element, "NewPasskey", "http://www.vendor.example/flm/PHeartbeatMsgResponseSchema.xsd"), System.Xml.XmlElement)
        xmlNewPasskey.InnerText = udtHeartbeatMessageResponse.NewPasskey
        xmlRootElement.AppendChild(xmlNewPasskey)

        BuildHeartbeatMessageResponse = xml.OuterXml
        Exit Function
    End Function

    ''' <summary>
    ''' Writes a PLicenseReleaseMsg root with one Handle child, which identifies the license being
    ''' given back.
    ''' </summary>
    Public Function BuildLicenseReleaseMessage(ByVal udtLicenseReleaseMessage As CLicenseReleaseMessage) As String
        ' Builds the License Release Message Based Upon the UDT Passed In
        Dim xml As New XmlDocument
        Dim xmlProcessingInstruction As XmlProcessingInstruction
        Dim xmlRootElement As XmlElement
        Dim xmlHandle As XmlElement

        xmlProcessingInstruction = xml.CreateProcessingInstruction("xml", "version='1.0' encoding='utf-8'")
        xml.AppendChild(xmlProcessingInstruction)

        xmlRootElement = CType(xml.CreateNode(XmlNodeType.Element, "PLicenseReleaseMsg", "http://www.vendor.example/flm/PLicenseReleaseMsgSchema.xsd"), System.Xml.XmlElement)
        xml.AppendChild(xmlRootElement)

        xmlHandle = CType(xml.CreateNode(XmlNodeType.Element, "Handle", "http://www.vendor.example/flm/PLicenseReleaseMsgSchema.xsd"), System.Xml.XmlElement)
        xmlHandle.InnerText = udtLicenseReleaseMessage.Handle
        xmlRootElement.AppendChild(xmlHandle)

        BuildLicenseReleaseMessage = xml.OuterXml
        Exit Function
    End Function

    ''' <summary>
    ''' Writes a PLicenseStatusRequest root with a single GUID child. The value is copied as text,
    ''' with no check of its format.
    ''' </summary>
    Public Function BuildLicenseStatusRequest(ByVal udtLicenseStatusRequest As CLicenseStatusRequest) As String
        ' Builds the License Status Request Message Based Upon the UDT Passed In
        Dim xml As New XmlDocument
        Dim xmlProcessingInstruction As XmlProcessingInstruction
        Dim xmlRootElement As XmlElement
        Dim xmlGUID As XmlElement

        xmlProcessingInstruction = xml.CreateProcessingInstruction("xml", "version='1.0' encoding='utf-8'")
        xml.AppendChild(xmlProcessingInstruction)

        xmlRootElement = CType(xml.CreateNode(XmlNodeType.Element, "PLicenseStatusRequest", "http://www.vendor.example/flm/PLicenseStatusRequestSchema.xsd"), System.Xml.XmlElement)
        xml.AppendChild(xmlRootElement)

        xmlGUID = CType(xml.CreateNode(XmlNodeType.Element, "GUID", "http://www.vendor.example/flm/PLicenseStatusRequestSchema.xsd"), System.Xml.XmlElement)
        xmlGUID.InnerText = udtLicenseStatusRequest.GUID
        xmlRootElement.AppendChild(xmlGUID)

        BuildLicenseStatusRequest = xml.OuterXml
        Exit Function
    End Function

    ''' <summary>
    ''' Writes a PLicenseStatusResponse that holds an AvailableLicenseList and then an
    ''' ActiveLicenseList. Each list gets one child record per entry of the matching type in its
    ''' ArrayList. ParseLicenseStatusResponse depends on the order of fields inside each record: it
    ''' stores a License record when it reads Handle and an ActiveLicense record when it reads
    ''' LastHeartbeat, so those fields must stay last.
    ''' </summary>
    Public Function BuildLicenseStatusResponse(ByVal udtLicenses As ArrayList, _
                                                ByVal udtActiveLicenses As ArrayList) As String
        ' Builds the License Status Response Message Based Upon the UDT's Passed In
        Dim xml As New XmlDocument
        Dim xmlProcessingInstruction As XmlProcessingInstruction
        Dim xmlRootElement As XmlElement
        Dim xmlAvailableLicenseList As XmlElement
        Dim xmlLicense As XmlElement
        Dim xmlActiveLicenseList As XmlElement
        Dim xmlActiveLicense As XmlElement
        Dim xmlElement As XmlElement
        ' The index is declared Long, so every access converts it with CInt, because the ArrayList
        ' indexer takes an Integer under Option Strict.
        Dim lIndex As Long
        Dim udtLicense As CLicense
        Dim udtActiveLicense As CActiveLicense
        Dim strLastHeartBeat As String
        Dim dtmLastHeartbeat As DateTime

        xmlProcessingInstruction = xml.CreateProcessingInstruction("xml", "version='1.0' encoding='utf-8'")
        xml.AppendChild(xmlProcessingInstruction)

        xmlRootElement = CType(xml.CreateNode(XmlNodeType.Element, "PLicenseStatusResponse", "http://www.vendor.example/flm/PLicenseStatusResponseSchema.xsd"), System.Xml.XmlElement)
        xml.AppendChild(xmlRootElement)

        ' Both list containers are written even when their list is empty, so a reply with no
        ' licenses still has the same outer structure, holding empty elements.
        xmlAvailableLicenseList = CType(xml.CreateNode(XmlNodeType.Element, "AvailableLicenseList", "http://www.vendor.example/flm/PLicenseStatusResponseSchema.xsd"), System.Xml.XmlElement)
        xmlRootElement.AppendChild(xmlAvailableLicenseList)

        ' For a list of three entries, Count - 1 is 2 and indexes 0, 1 and 2 are visited. An empty
        ' list makes the upper bound -1, so the body never runs.
        For lIndex = 0 To udtLicenses.Count - 1
            ' Don't attempt to grab itms from the array as an active license, always license!
            If TypeOf udtLicenses(CInt(lIndex)) Is CLicense Then
                udtLicense = CType(udtLicenses(CInt(lIndex)), CLicense)

                xmlLicense = CType(xml.CreateNode(XmlNodeType.Element, "License", "http://www.vendor.example/flm/PLicenseStatusResponseSchema.xsd"), System.Xml.XmlElement)
                xmlAvailableLicenseList.AppendChild(xmlLicense)

                xmlElement = CType(xml.CreateNode(XmlNodeType.Element, "ProductName", "http://www.vendor.example/flm/PLicenseStatusResponseSchema.xsd"), System.Xml.XmlElement)
                xmlElement.InnerText = udtLicense.ProductName
                xmlLicense.AppendChild(xmlElement)

                xmlElement = CType(xml.CreateNode(XmlNodeType.Element, "SerialNumber", "http://www.vendor.example/flm/PLicenseStatusResponseSchema.xsd"), System.Xml.XmlElement)
                xmlElement.InnerText = udtLicense.SerialNumber
                xmlLicense.AppendChild(xmlElement)

                xmlElement = CType(xml.CreateNode(XmlNodeType.Element, "AccessCode", "http://www.vendor.example/flm/PLicenseStatusResponseSchema.xsd"), System.Xml.XmlElement)
                xmlElement.InnerText = udtLicense.AccessCode
                xmlLicense.AppendChild(xmlElement)

                ' LicensedSeats has to come before AvailableSeats, because
                ' ParseLicenseStatusResponse subtracts the available count from the licensed count
                ' it has already read.
                xmlElement = CType(xml.CreateNode(XmlNodeType.Element, "LicensedSeats", "http://www.vendor.example/flm/PLicenseStatusResponseSchema.xsd"), System.Xml.XmlElement)
                xmlElement.InnerText = CStr(udtLicense.LicensedSeats)
                xmlLicense.AppendChild(xmlElement)

                xmlElement = CType(xml.CreateNode(XmlNodeType.Element, "AvailableSeats", "http://www.vendor.example/flm/PLicenseStatusResponseSchema.xsd"), System.Xml.XmlElement)
                xmlElement.InnerText = CStr(udtLicense.AvailableSeats)
                xmlLicense.AppendChild(xmlElement)

                ' Handle is the last field of a License record. The parser stores the record when
                ' it sees Handle, and it ignores any field placed after it.
                xmlElement = CType(xml.CreateNode(XmlNodeType.Element, "Handle", "http://www.vendor.example/flm/PLicenseStatusResponseSchema.xsd"), System.Xml.XmlElement)
                xmlElement.InnerText = udtLicense.Handle
                xmlLicense.AppendChild(xmlElement)
            End If
        Next lIndex

        xmlActiveLicenseList = CType(xml.CreateNode(XmlNodeType.Element, "ActiveLicenseList", "http://www.vendor.example/flm/PLicenseStatusResponseSchema.xsd"), System.Xml.XmlElement)
        xmlRootElement.AppendChild(xmlActiveLicenseList)

        ' Mirrors the loop above for CActiveLicense entries. Items of other types are skipped the
        ' same way.
        For lIndex = 0 To udtActiveLicenses.Count - 1
            ' Don't attempt to grab itms from the array as a license, always active license!
            If TypeOf udtActiveLicenses(CInt(lIndex)) Is CActiveLicense Then
                udtActiveLicense = CType(udtActiveLicenses(CInt(lIndex)), CActiveLicense)

                xmlActiveLicense = CType(xml.CreateNode(XmlNodeType.Element, "ActiveLicense", "http://www.vendor.example/flm/PLicenseStatusResponseSchema.xsd"), System.Xml.XmlElement)
                xmlActiveLicenseList.AppendChild(xmlActiveLicense)

                xmlElement = CType(xml.CreateNode(XmlNodeType.Element, "ProductName", "http://www.vendor.example/flm/PLicenseStatusResponseSchema.xsd"), System.Xml.XmlElement)
                xmlElement.InnerText = udtActiveLicense.ProductName
                xmlActiveLicense.AppendChild(xmlElement)

                xmlElement = CType(xml.CreateNode(XmlNodeType.Element, "SerialNumber", "http://www.vendor.example/flm/PLicenseStatusResponseSchema.xsd"), System.Xml.XmlElement)
                xmlElement.InnerText = udtActiveLicense.SerialNumber
                xmlActiveLicense.AppendChild(xmlElement)

                xmlElement = CType(xml.CreateNode(XmlNodeType.Element, "AccessCode", "http://www.vendor.example/flm/PLicenseStatusResponseSchema.xsd"), System.Xml.XmlElement)
                xmlElement.InnerText = udtActiveLicense.AccessCode
                xmlActiveLicense.AppendChild(xmlElement)

                ' A Passkey field exists only in active records; the parser ignores it inside a
                ' License record.
                xmlElement = CType(xml.CreateNode(XmlNodeType.Element, "Passkey", "http://www.vendor.example/flm/PLicenseStatusResponseSchema.xsd"), System.Xml.XmlElement)
                xmlElement.InnerText = udtActiveLicense.Passkey
                xmlActiveLicense.AppendChild(xmlElement)

                xmlElement = CType(xml.CreateNode(XmlNodeType.Element, "PCName", "http://www.vendor.example/flm/PLicenseStatusResponseSchema.xsd"), System.Xml.XmlElement)
                xmlElement.InnerText = udtActiveLicense.PCName
                xmlActiveLicense.AppendChild(xmlElement)

                xmlElement = CType(xml.CreateNode(XmlNodeType.Element, "UserName", "http://www.vendor.example/flm/PLicenseStatusResponseSchema.xsd"), System.Xml.XmlElement)
                xmlElement.InnerText = udtActiveLicense.UserName
                xmlActiveLicense.AppendChild(xmlElement)

                xmlElement = CType(xml.CreateNode(XmlNodeType.Element, "Handle", "http://www.vendor.example/flm/PLicenseStatusResponseSchema.xsd"), System.Xml.XmlElement)
                xmlElement.InnerText = udtActiveLicense.Handle
                xmlActiveLicense.AppendChild(xmlElement)

                xmlElement = CType(xml.CreateNode(XmlNodeType.Element, "ParentHandle", "http://www.vendor.example/flm/PLicenseStatusResponseSchema.xsd"), System.Xml.XmlElement)
                xmlElement.InnerText = udtActiveLicense.ParentHandle
                xmlActiveLicense.AppendChild(xmlElement)

                ' LastHeartbeat must stay the last field of an ActiveLicense record, because the
                ' parser adds the record to its list when it reads this element.
                xmlElement = CType(xml.CreateNode(XmlNodeType.Element, "LastHeartbeat", "http://www.vendor.example/flm/PLicenseStatusResponseSchema.xsd"), System.Xml.XmlElement)
                With udtActiveLicense
                    dtmLastHeartbeat = .LastHeartbeat
                    ' Builds an ISO-style timestamp piece by piece. MM is the month and mm is
                    ' minutes; HH is the 24-hour clock; fffff gives five fractional digits. A time
                    ' of 2:05:09.12345 PM is written as 14:05:09.12345 after the date and the T,
                    ' with no time-zone suffix.
                    strLastHeartBeat = Format(dtmLastHeartbeat, "yyyy") & "-" & _
                                        Format(dtmLastHeartbeat, "MM") & "-" & _
                                        Format(dtmLastHeartbeat, "dd") & "T" & _
                                        Format(dtmLastHeartbeat, "HH") & ":" & _
                                        Format(dtmLastHeartbeat, "mm") & ":" & _
                                        Format(dtmLastHeartbeat, "ss") & "." & _
                                        Format(dtmLastHeartbeat, "fffff")
                End With

                ' ParseLicenseStatusResponse reads this text back with XmlConvert.ToDateTime, so
                ' the pattern above must stay in a form that method accepts.
                xmlElement.InnerText = strLastHeartBeat
                xmlActiveLicense.AppendChild(xmlElement)
            End If
        Next lIndex

        ' Both lists are serialized together in one OuterXml string, so the caller sends the whole
        ' status as a single message.
        BuildLicenseStatusResponse = xml.OuterXml
        Exit Function
    End Function

    ''' <summary>
    ''' The first Passkey element found decides the result either way. It returns True only if that
    ''' element's text equals the fixed literal below, compared without regard to case because of
    ''' Option Compare Text. The object is filled only on a match. A document with no Passkey, or
    ''' one that makes the reader throw, gives False.
    ''' </summary>
    Public Function ParseHelloMessage(ByVal xml As XmlDocument, ByVal udtHelloMessage As CHelloMessage) As Boolean
        ' Parses the Hello Message from the remote client
        Dim objXmlNodeReader As XmlNodeReader

        Try
            ' Use the XML node reader to verify the information within the message
            objXmlNodeReader = New XmlNodeReader(xml)
            ' Read walks the document in order and visits declarations, start tags, text and end
            ' tags alike; only element starts are tested below.
            Do While objXmlNodeReader.Read
                ' Node Type tells us what kind of node this is
                If objXmlNodeReader.NodeType = XmlNodeType.Element Then

                    ' Name is the qualified name, so a prefixed element such as p:Passkey would
                    ' not match. The Build functions write unprefixed names, which do match.
                    Select Case objXmlNodeReader.Name
                        Case "Passkey"
                            ' This inner Read steps onto the node after the start tag, normally
                            ' its text, whose Value is the element's content. With no content, the
                            ' next node is an end tag or a sibling element and Value is an empty
                            ' string. Because the outer loop then reads again, the node reached
                            ' here is never itself tested as an element.
                            objXmlNodeReader.Read()
                            ' Matching text is copied into the object before returning, so the
                            ' caller sees the passkey exactly as received, whatever its case.
                            If objXmlNodeReader.Value.ToString = "YOUR-HELLO-PASSKEY-GUID" Then
                                udtHelloMessage.Passkey = objXmlNodeReader.Value.ToString
                                objXmlNodeReader = Nothing
                                ParseHelloMessage = True
                                Exit Function
                            Else
                                objXmlNodeReader = Nothing
                                ParseHelloMessage = False
                                Exit Function
                            End If

                    End Select
                End If ' Nodetype = element
            Loop

            ' Reaching the end of the document means no Passkey element was present at all.
            objXmlNodeReader = Nothing
            ParseHelloMessage = False
            Exit Function

        Catch ex As Exception
            ' Any exception from reading or from the object's setter gives False rather than
            ' propagating.
            ParseHelloMessage = False
        End Try
    End Function

    ''' <summary>
    ''' Collects OldPasskey and NewPasskey in either order and returns True as soon as both have
    ''' been seen; anything after that is not read. A repeated element seen before completion
    ''' overwrites the earlier value. If one is missing the result is False, but the field that was
    ''' read stays in the object.
    ''' </summary>
    Public Function ParseHelloMessageResponse(ByVal xml As XmlDocument, ByVal udtHelloMessageResponse As CHelloMessageResponse) As Boolean
        ' Parses the Hello Message Response from the remote client
        Dim objXmlNodeReader As XmlNodeReader
        Dim boolOldPasskeyRecieved As Boolean = False
        Dim boolNewPasskeyRecieved As Boolean = False

        Try

            ' Use the XML node reader to verify the information within the message
            objXmlNodeReader = New XmlNodeReader(xml)
            Do While objXmlNodeReader.Read
                ' Node Type tells us what kind of node this is
                If objXmlNodeReader.NodeType = XmlNodeType.Element Then

                    Select Case objXmlNodeReader.Name
                        Case "OldPasskey"
                            objXmlNodeReader.Read()
                            udtHelloMessageResponse.OldPasskey = objXmlNodeReader.Value.ToString
                            boolOldPasskeyRecieved = True
                            ' The same completion test is repeated in every case, so the function
                            ' returns at the moment the last missing field arrives, whichever
                            ' field that is. And on Booleans evaluates both sides, which is
                            ' harmless here.
                            If boolOldPasskeyRecieved And boolNewPasskeyRecieved Then
                                objXmlNodeReader = Nothing
                                ParseHelloMessageResponse = True
                                Exit Function
                            End If

                        Case "NewPasskey"
                            objXmlNodeReader.Read()
                            udtHelloMessageResponse.NewPasskey = objXmlNodeReader.Value.ToString
                            boolNewPasskeyRecieved = True
                            If boolOldPasskeyRecieved And boolNewPasskeyRecieved Then
                                objXmlNodeReader = Nothing
                                ParseHelloMessageResponse = True
                                Exit Function
                            End If

                    End Select
                End If ' Nodetype = element
            Loop

            ' Reaching here means at least one of the two passkeys never appeared in the document.
            objXmlNodeReader = Nothing
            ParseHelloMessageResponse = False
            Exit Function

        Catch ex As Exception
            ParseHelloMessageResponse = False
        End Try
    End Function

    ''' <summary>
    ''' Requires all five request fields and accepts them in any order. For example, if UserName,
    ''' Passkey, SerialNumber, AccessCode and PCName arrive in that order, the function returns True
    ''' on PCName. Fields read before a failure stay in the object.
    ''' </summary>
    Public Function ParseLicenseRequest(ByVal xml As XmlDocument, ByVal udtLicenseRequest As CLicenseRequest) As Boolean
        ' Parses the License Request Message from the remote client
        Dim objXmlNodeReader As XmlNodeReader

        ' One flag per required element; each is set the first time its element is read and never
        ' cleared.
        Dim bPasskeyRecieved As Boolean = False
        Dim bSerialNumberRecieved As Boolean = False
        Dim bAccessCodeRecieved As Boolean = False
        Dim bPCNameRecieved As Boolean = False
        Dim bUserNameRecieved As Boolean = False

        Try
            ' Use the XML node reader to verify the information within the message
            objXmlNodeReader = New XmlNodeReader(xml)
            Do While objXmlNodeReader.Read
                ' Node Type tells us what kind of node this is
                If objXmlNodeReader.NodeType = XmlNodeType.Element Then

                    Select Case objXmlNodeReader.Name
                        Case "Passkey"
                            objXmlNodeReader.Read()
                            udtLicenseRequest.Passkey = objXmlNodeReader.Value.ToString
                            bPasskeyRecieved = True
                            ' A sixth field added to the request would need its own flag and a
                            ' place in this test in every case, or the function would return
                            ' before that field is read.
                            If bPasskeyRecieved And bSerialNumberRecieved And bAccessCodeRecieved And bPCNameRecieved And bUserNameRecieved Then
                                objXmlNodeReader = Nothing
                                ParseLicenseRequest = True
                                Exit Function
                            End If

                        Case "SerialNumber"
                            objXmlNodeReader.Read()
                            udtLicenseRequest.SerialNumber = objXmlNodeReader.Value.ToString
                            bSerialNumberRecieved = True
                            If bPasskeyRecieved And bSerialNumberRecieved And bAccessCodeRecieved And bPCNameRecieved And bUserNameRecieved Then
                                objXmlNodeReader = Nothing
                                ParseLicenseRequest = True
                                Exit Function
                            End If

                        Case "AccessCode"
                            objXmlNodeReader.Read()
                            udtLicenseRequest.AccessCode = objXmlNodeReader.Value.ToString
                            bAccessCodeRecieved = True
                            If bPasskeyRecieved And bSerialNumberRecieved And bAccessCodeRecieved And bPCNameRecieved And bUserNameRecieved Then
                                objXmlNodeReader = Nothing
                                ParseLicenseRequest = True
                                Exit Function
                            End If

                        Case "PCName"
                            objXmlNodeReader.Read()
                            udtLicenseRequest.PCName = objXmlNodeReader.Value.ToString
                            bPCNameRecieved = True
                            If bPasskeyRecieved And bSerialNumberRecieved And bAccessCodeRecieved And bPCNameRecieved And bUserNameRecieved Then
                                objXmlNodeReader = Nothing
                                ParseLicenseRequest = True
                                Exit Function
                            End If

                        Case "UserName"
                            objXmlNodeReader.Read()
                            udtLicenseRequest.UserName = objXmlNodeReader.Value.ToString
                            bUserNameRecieved = True
                            If bPasskeyRecieved And bSerialNumberRecieved And bAccessCodeRecieved And bPCNameRecieved And bUserNameRecieved Then
                                objXmlNodeReader = Nothing
                                ParseLicenseRequest = True
                                Exit Function
                            End If

                    End Select
                End If ' Nodetype = element
            Loop

            ' Reaching here means at least one of the five fields was absent; the object may hold
            ' some of the others.
            objXmlNodeReader = Nothing
            ParseLicenseRequest = False
            Exit Function

        Catch ex As Exception
            ParseLicenseRequest = False
        End Try
    End Function

    ''' <summary>
    ''' Requires six fields in any order. ErrorCode and CustomerNumber go through CLng, so "0"
    ''' becomes 0, while text such as "abc" or an empty element throws, and the Catch turns that
    ''' into False.
    ''' </summary>
    Public Function ParseLicenseRequestResponse(ByVal xml As XmlDocument, ByVal udtLicenseRequestResponse As CLicenseRequestResponse) As Boolean
        ' Parses the License Request Response Message from the remote client
        Dim objXmlNodeReader As XmlNodeReader

        Dim bErrorCodeRecieved As Boolean = False
        Dim bErrorDescriptionRecieved As Boolean = False
        Dim bOldPasskeyRecieved As Boolean = False
        Dim bNewPasskeyRecieved As Boolean = False
        Dim bCustomerNumberRecieved As Boolean = False
        ' Plays the same role for Handle that the other flags play for their elements.
        Dim bHandle As Boolean = False

        Try
            ' Use the XML node reader to verify the information within the message
            objXmlNodeReader = New XmlNodeReader(xml)
            Do While objXmlNodeReader.Read
                ' Node Type tells us what kind of node this is
                If objXmlNodeReader.NodeType = XmlNodeType.Element Then

                    Select Case objXmlNodeReader.Name
                        Case "ErrorCode"
                            objXmlNodeReader.Read()
                            ' CLng accepts any text Visual Basic can convert to a number and
                            ' rounds a fractional value, so "2.5" is stored as 2.
                            udtLicenseRequestResponse.ErrorCode = CLng(objXmlNodeReader.Value.ToString)

                            bErrorCodeRecieved = True
                            If bErrorCodeRecieved And bErrorDescriptionRecieved And bOldPasskeyRecieved And bNewPasskeyRecieved And bCustomerNumberRecieved And bHandle Then
                                objXmlNodeReader = Nothing
                                ParseLicenseRequestResponse = True
                                Exit Function
                            End If

                        Case "ErrorDescription"
                            objXmlNodeReader.Read()
                            udtLicenseRequestResponse.ErrorDescription = objXmlNodeReader.Value.ToString

                            bErrorDescriptionRecieved = True
                            If bErrorCodeRecieved And bErrorDescriptionRecieved And bOldPasskeyRecieved And bNewPasskeyRecieved And bCustomerNumberRecieved And bHandle Then
                                objXmlNodeReader = Nothing
                                ParseLicenseRequestResponse = True
                                Exit Function
                            End If

                        Case "OldPasskey"
                            objXmlNodeReader.Read()
                            udtLicenseRequestResponse.OldPasskey = objXmlNodeReader.Value.ToString

                            bOldPasskeyRecieved = True
                            If bErrorCodeRecieved And bErrorDescriptionRecieved And bOldPasskeyRecieved And bNewPasskeyRecieved And bCustomerNumberRecieved And bHandle Then
                                objXmlNodeReader = Nothing
                                ParseLicenseRequestResponse = True
                                Exit Function
                            End If

                        Case "NewPasskey"
                            objXmlNodeReader.Read()
                            udtLicenseRequestResponse.NewPasskey = objXmlNodeReader.Value.ToString

                            bNewPasskeyRecieved = True
                            If bErrorCodeRecieved And bErrorDescriptionRecieved And bOldPasskeyRecieved And bNewPasskeyRecieved And bCustomerNumberRecieved And bHandle Then
                                objXmlNodeReader = Nothing
                                ParseLicenseRequestResponse = True
                                Exit Function
                            End If

                        Case "CustomerNumber"
                            objXmlNodeReader.Read()
                            ' Converted the same way as ErrorCode. Non-numeric text ends the parse
                            ' with False, and the fields read before it stay set.
                            udtLicenseRequestResponse.CustomerNumber = CLng(objXmlNodeReader.Value.ToString)

                            bCustomerNumberRecieved = True
                            If bErrorCodeRecieved And bErrorDescriptionRecieved And bOldPasskeyRecieved And bNewPasskeyRecieved And bCustomerNumberRecieved And bHandle Then
                                objXmlNodeReader = Nothing
                                ParseLicenseRequestResponse = True
                                Exit Function
                            End If

                        Case "Handle"
                            objXmlNodeReader.Read()
                            udtLicenseRequestResponse.Handle = objXmlNodeReader.Value.ToString

                            bHandle = True
                            If bErrorCodeRecieved And bErrorDescriptionRecieved And bOldPasskeyRecieved And bNewPasskeyRecieved And bCustomerNumberRecieved And bHandle Then
                                objXmlNodeReader = Nothing
                                ParseLicenseRequestResponse = True
                                Exit Function
                            End If

                    End Select
                End If ' Nodetype = element
            Loop

            ' Reaching here means at least one of the six fields never appeared.
            objXmlNodeReader = Nothing
            ParseLicenseRequestResponse = False
            Exit Function

        Catch ex As Exception
            ParseLicenseRequestResponse = False
        End Try
    End Function

    ''' <summary>
    ''' Takes the first Passkey element found and returns True. Unlike ParseHelloMessage, it does
    ''' not compare the value, so any text, including an empty string, is accepted.
    ''' </summary>
    Public Function ParseHeartbeatMessage(ByVal xml As XmlDocument, ByVal udtHeartbeatMessage As CHeartbeatMessage) As Boolean
        ' Parses the Heartbeat Message from the remote client
        Dim objXmlNodeReader As XmlNodeReader

        Try
            ' Use the XML node reader to verify the information within the message
            objXmlNodeReader = New XmlNodeReader(xml)
            Do While objXmlNodeReader.Read
                ' Node Type tells us what kind of node this is
                If objXmlNodeReader.NodeType = XmlNodeType.Element Then

                    Select Case objXmlNodeReader.Name
                        Case "Passkey"
                            objXmlNodeReader.Read()
                            udtHeartbeatMessage.Passkey = objXmlNodeReader.Value.ToString
                            objXmlNodeReader = Nothing
                            ParseHeartbeatMessage = True
                            Exit Function

                    End Select
                End If ' Nodetype = element
            Loop

            objXmlNodeReader = Nothing
            ParseHeartbeatMessage = False
            Exit Function

        Catch ex As Exception
            ParseHeartbeatMessage = False
        End Try
    End Function

    ''' <summary>
    ''' Collects ValidationCode, OldPasskey and NewPasskey in any order and returns True once all
    ''' three have been read. ValidationCode goes through CLng, so non-numeric text gives False
    ''' through the Catch.
    ''' </summary>
    Public Function ParseHeartbeatMessageResponse(ByVal xml As XmlDocument, ByVal udtHeartbeatMessageResponse As CHeartbeatMessageResponse) As Boolean
        ' Parses the Heartbeat Message Response from the remote client
        Dim objXmlNodeReader As XmlNodeReader

        Dim bValidationCodeRecieved As Boolean = False
        Dim boolOldPasskeyRecieved As Boolean = False
        Dim boolNewPasskeyRecieved As Boolean = False

        Try
            ' Use the XML node reader to verify the information within the message
            objXmlNodeReader = New XmlNodeReader(xml)
            Do While objXmlNodeReader.Read
                ' Node Type tells us what kind of node this is
                If objXmlNodeReader.NodeType = XmlNodeType.Element Then

                    Select Case objXmlNodeReader.Name
                        Case "ValidationCode"
                            objXmlNodeReader.Read()
                            ' For example, "1" stores 1, and an empty ValidationCode element
                            ' throws on conversion.
                            udtHeartbeatMessageResponse.ValidationCode = CLng(objXmlNodeReader.Value.ToString)
                            bValidationCodeRecieved = True
                            If bValidationCodeRecieved And boolOldPasskeyRecieved And boolNewPasskeyRecieved Then
                                objXmlNodeReader = Nothing
                                ParseHeartbeatMessageResponse = True
                                Exit Function
                            End If

                        Case "OldPasskey"
                            objXmlNodeReader.Read()
                            udtHeartbeatMessageResponse.OldPasskey = objXmlNodeReader.Value.ToString
                            boolOldPasskeyRecieved = True
                            If bValidationCodeRecieved And boolOldPasskeyRecieved And boolNewPasskeyRecieved Then
                                objXmlNodeReader = Nothing
                                ParseHeartbeatMessageResponse = True
                                Exit Function
                            End If

                        Case "NewPasskey"
                            objXmlNodeReader.Read()
                            udtHeartbeatMessageResponse.NewPasskey = objXmlNodeReader.Value.ToString
                            boolNewPasskeyRecieved = True
                            If bValidationCodeRecieved And boolOldPasskeyRecieved And boolNewPasskeyRecieved Then
                                objXmlNodeReader = Nothing
                                ParseHeartbeatMessageResponse = True
                                Exit Function
                            End If

                    End Select
                End If ' Nodetype = element
            Loop

            objXmlNodeReader = Nothing
            ParseHeartbeatMessageResponse = False
            Exit Function

        Catch ex As Exception
            ParseHeartbeatMessageResponse = False
        End Try
    End Function

    ''' <summary>
    ''' Takes the first Handle element and returns True. The handle is copied as text and not
    ''' checked further.
    ''' </summary>
    Public Function ParseLicenseReleaseMessage(ByVal xml As XmlDocument, ByVal udtLicenseReleaseMessage As CLicenseReleaseMessage) As Boolean
        ' Parses the License Release Message from the remote client
        Dim objXmlNodeReader As XmlNodeReader

        Try
            ' Use the XML node reader to verify the information within the message
            objXmlNodeReader = New XmlNodeReader(xml)
            Do While objXmlNodeReader.Read
                ' Node Type tells us what kind of node this is
                If objXmlNodeReader.NodeType = XmlNodeType.Element Then

                    Select Case objXmlNodeReader.Name
                        Case "Handle"
                            objXmlNodeReader.Read()
                            udtLicenseReleaseMessage.Handle = objXmlNodeReader.Value.ToString
                            objXmlNodeReader = Nothing
                            ParseLicenseReleaseMessage = True
                            Exit Function

                    End Select
                End If ' Nodetype = element
            Loop

            objXmlNodeReader = Nothing
            ParseLicenseReleaseMessage = False
            Exit Function

        Catch ex As Exception
            ParseLicenseReleaseMessage = False
        End Try
    End Function

    ''' <summary>
    ''' Takes the first GUID element's text as it stands and returns True. Its format is not checked
    ''' here.
    ''' </summary>
    Public Function ParseLicenseStatusRequest(ByVal xml As XmlDocument, ByVal udtLicenseStatusRequest As CLicenseStatusRequest) As Boolean
        ' Parses the License Status Request Message from the remote client
        Dim objXmlNodeReader As XmlNodeReader

        Try
            ' Use the XML node reader to verify the information within the message
            objXmlNodeReader = New XmlNodeReader(xml)
            Do While objXmlNodeReader.Read
                ' Node Type tells us what kind of node this is
                If objXmlNodeReader.NodeType = XmlNodeType.Element Then

                    Select Case objXmlNodeReader.Name
                        Case "GUID"
                            objXmlNodeReader.Read()
                            udtLicenseStatusRequest.GUID = objXmlNodeReader.Value.ToString
                            objXmlNodeReader = Nothing
                            ParseLicenseStatusRequest = True
                            Exit Function


                    End Select
                End If ' Nodetype = element
            Loop

            objXmlNodeReader = Nothing
            ParseLicenseStatusRequest = False
            Exit Function

        Catch ex As Exception
            ParseLicenseStatusRequest = False
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds both license lists from a status response. Two flags say which kind of record is
    ''' open. A License start tag opens a CLicense, and an ActiveLicense start tag opens a
    ''' CActiveLicense. Fields shared by both record types are routed by those flags. A CLicense is
    ''' added to udtLicenses when its Handle is read, and a CActiveLicense is added to
    ''' udtActiveLicenses when its LastHeartbeat is read, matching the field order written by
    ''' BuildLicenseStatusResponse.
    ''' </summary>
    Public Function ParseLicenseStatusResponse(ByVal xml As XmlDocument, _
                                                ByRef udtLicenses As ArrayList, ByRef udtActiveLicenses As ArrayList) As Boolean
        ' Parses the License Status Resposne Message from the remote client
        Dim objXmlNodeReader As XmlNodeReader
        ' At most one of these two flags is True at a time; both are False between records and
        ' after a record has been stored.
        Dim boolIsLicense As Boolean = False
        Dim boolIsActiveLicense As Boolean = False
        Dim udtLicense As CLicense = Nothing
        Dim udtActiveLicense As CActiveLicense = Nothing
        Dim lAvailableSeats As Long
        Dim lIndex As Long

        ' Clear Both License Lists
        udtLicenses.Clear()
        ' Both lists are emptied before the Try. If either argument is Nothing, the error goes
        ' straight to the caller, and a later failure leaves only the records stored before it.
        udtActiveLicenses.Clear()

        Try
            ' Use the XML node reader to verify the information within the message
            objXmlNodeReader = New XmlNodeReader(xml)
            ' Container elements such as AvailableLicenseList and the root match no case and are
            ' passed over.
            Do While objXmlNodeReader.Read
                If objXmlNodeReader.NodeType = XmlNodeType.Element Then
                    ' Start a New Record
                    Select Case objXmlNodeReader.Name
                        ' Starting a License record drops any active record not yet stored,
                        ' because its flag is cleared here.
                        Case "License"
                            udtLicense = New CLicense
                            boolIsLicense = True
                            boolIsActiveLicense = False

                        Case "ActiveLicense"
                            ' The active record starts from placeholder values and Now; each of
                            ' those values is replaced when its element is read, and LastHeartbeat
                            ' is replaced last.
                            udtActiveLicense = New CActiveLicense("", "", "", "", "", "", "", Now, "", "")
                            boolIsActiveLicense = True
                            boolIsLicense = False

                        ' ProductName, SerialNumber and AccessCode occur in both record types, so
                        ' the open-record flags decide which object receives them. Outside any
                        ' record, the value is read and dropped.
                        Case "ProductName"
                            objXmlNodeReader.Read()
                            If boolIsLicense Then
                                udtLicense.ProductName = objXmlNodeReader.Value.ToString
                            ElseIf boolIsActiveLicense Then
                                udtActiveLicense.ProductName = objXmlNodeReader.Value.ToString
                            End If

                        Case "SerialNumber"
                            objXmlNodeReader.Read()
                            If boolIsLicense Then
                                udtLicense.SerialNumber = objXmlNodeReader.Value.ToString
                            ElseIf boolIsActiveLicense Then
                                udtActiveLicense.SerialNumber = objXmlNodeReader.Value.ToString
                            End If

                        Case "AccessCode"
                            objXmlNodeReader.Read()
                            If boolIsLicense Then
                                udtLicense.AccessCode = objXmlNodeReader.Value.ToString
                            ElseIf boolIsActiveLicense Then
                                udtActiveLicense.AccessCode = objXmlNodeReader.Value.ToString
                            End If

                        ' For a License record, Handle is the last field and stores the record.
                        ' For an active record it is only a field; storing waits for
                        ' LastHeartbeat.
                        Case "Handle"
                            ' Handle correctly typed object
                            objXmlNodeReader.Read()
                            If boolIsLicense Then
                                udtLicense.Handle = objXmlNodeReader.Value.ToString
                                udtLicenses.Add(udtLicense)
                                ' Clearing the flag means any License field that arrives before
                                ' the next License start tag is ignored.
                                boolIsLicense = False
                            ElseIf boolIsActiveLicense Then
                                udtActiveLicense.Handle = objXmlNodeReader.Value.ToString
                            End If

                        ' LicensedSeats is read only inside a License record and must come before
                        ' AvailableSeats for the subtraction below.
                        Case "LicensedSeats"
                            objXmlNodeReader.Read()

                            If boolIsLicense Then
                                udtLicense.LicensedSeats = CLng(objXmlNodeReader.Value.ToString)
                            End If

                        ' Works out how many seats are in use from the two counts. With
                        ' LicensedSeats 10 and AvailableSeats 3, the difference is 7 and
                        ' GrantLicense is called seven times. If the available count equals or
                        ' exceeds the licensed count, the difference is zero or negative and no
                        ' call is made.
                        Case "AvailableSeats"
                            objXmlNodeReader.Read()

                            If boolIsLicense Then
                                lAvailableSeats = udtLicense.LicensedSeats - CLng(objXmlNodeReader.Value.ToString)
                                If 0 < lAvailableSeats Then
                                    ' The loop runs from 1 to the difference inclusive, so it
                                    ' makes exactly that many GrantLicense calls on the new
                                    ' CLicense.
                                    For lIndex = 1 To lAvailableSeats
                                        udtLicense.GrantLicense()
                                    Next lIndex
                                End If
                            End If


                        ' Passkey, PCName, UserName and ParentHandle belong only to active
                        ' records; inside a License record they are read past and dropped.
                        Case "Passkey"
                            objXmlNodeReader.Read()
                            If boolIsActiveLicense Then
                                udtActiveLicense.Passkey = objXmlNodeReader.Value.ToString
                            End If

                        Case "PCName"
                            objXmlNodeReader.Read()
                            If boolIsActiveLicense Then
                                udtActiveLicense.PCName = objXmlNodeReader.Value.ToString
                            End If

                        Case "UserName"
                            objXmlNodeReader.Read()
                            If boolIsActiveLicense Then
                                udtActiveLicense.UserName = objXmlNodeReader.Value.ToString
                            End If

                        Case "ParentHandle"
                            objXmlNodeReader.Read()
                            If boolIsActiveLicense Then
                                udtActiveLicense.ParentHandle = objXmlNodeReader.Value.ToString
                            End If

                        ' This is the last field of an active record, so reading it also stores
                        ' the record in the list.
                        Case "LastHeartbeat"
                            objXmlNodeReader.Read()
                            If boolIsActiveLicense Then
                                ' XmlConvert parses the timestamp text in UTC mode. Text it cannot
                                ' parse throws, and the record being built is never stored.
                                udtActiveLicense.LastHeartbeat = XmlConvert.ToDateTime(objXmlNodeReader.Value.ToString, XmlDateTimeSerializationMode.Utc)
                                udtActiveLicenses.Add(udtActiveLicense)
                                boolIsActiveLicense = False
                            End If
                    End Select
                End If 'Nodetype = Element
            Loop

            ParseLicenseStatusResponse = False
            Exit Function

        Catch ex As Exception
            ' Any exception, such as a bad number or timestamp or a field arriving with no record
            ' open, ends the parse. The lists then keep whatever was stored before the failure.
            ParseLicenseStatusResponse = False
        End Try
    End Function

    ''' <summary>
    ''' Checks a document against an XSD embedded as a manifest resource in this assembly. It sets
    ''' lErrorCode and strError and returns True only when no error has been recorded. Problems
    ''' found while reading the schema itself go to ValidationEventHandler, which writes the shared
    ''' field. Problems in the document are raised by the reader and handled by the Catch. The
    ''' shared field is reset at the start of each call, so errors from an earlier call do not fail
    ''' this one.
    ''' </summary>
    Public Function ValidateXMLConformsToSchema(ByVal oXmlDoc As XmlDocument, ByVal strXSDName As String, _
                                            ByRef lErrorCode As Long, ByRef strError As String) As Boolean
        ' Validates that the recieved XML is of the correct schema as defined byt eh passed in XSD
        Dim oXmlReader As System.Xml.XmlReader
        Dim oSchema As System.Xml.Schema.XmlSchema
        Dim oReaderSettings As XmlReaderSettings
        Dim oAssembly As System.Reflection.Assembly
        Dim oStream As System.IO.Stream
        Dim oTempAssemblyName As System.Reflection.AssemblyName
        Dim strAssemblyName As String
        Dim strTempSchemaName As String

        ' Make sure that are are no eventsinks open from a previous Validation where
        ' this function was called simultaneously
        InitializeValidationEventHandler()

        ' Everything from here on, including a failure inside the validating read, ends in one of
        ' the three result paths below.
        Try
            'The version independent way to Get the current (Executing) assembly
            '  is to use: System.Reflection.Assembly.GetExecutingAssembly
            oAssembly = System.Reflection.Assembly.GetExecutingAssembly

            ' Extract the name of this assembly
            oTempAssemblyName = Me.GetType.Assembly.GetName
            ' Uses the simple name of the assembly that contains this class. That is the same
            ' assembly GetExecutingAssembly returns here, so the resource name and the lookup
            ' agree.
            strAssemblyName = oTempAssemblyName.Name

            ' Get a stream to the resource relative to this assembly using this namespace
            ' <Assembly_Name>.filename.extension
            strTempSchemaName = strAssemblyName + "." + strXSDName

            ' Resource names are the assembly name, a dot, then the XSD file name. With an
            ' assembly named App, PLicenseFileSchema.xsd is looked up as
            ' App.PLicenseFileSchema.xsd. The lookup is case-sensitive, and a missing resource
            ' returns Nothing instead of throwing.
            oStream = oAssembly.GetManifestResourceStream(strTempSchemaName)

            ' With no schema resource, the function returns the could-not-validate code before the
            ' document is read at all.
            If oStream Is Nothing Then
                lErrorCode = PErrorType.PERROR_COULD_NOT_VALIDATE_SCHEMA
                m_strValidationErrors = "Unable to locate XSD resources"
                ValidateXMLConformsToSchema = False
                Exit Function
            End If

            ' Read the Stream into the Schema object
            oSchema = System.Xml.Schema.XmlSchema.Read(oStream, AddressOf ValidationEventHandler)

            'Read the data into an XmlReader, and validate against the schema
            oReaderSettings = New XmlReaderSettings
            ' No ValidationEventHandler is attached to these settings, so a schema violation in
            ' the document makes Read throw, and the Catch below reports it with the exception
            ' text.
            oReaderSettings.ValidationType = ValidationType.Schema

            ' Add in the schema (XSD) for Validation
            oReaderSettings.Schemas.Add(oSchema)
            ' Validation runs over a new parse of the document's serialized text, not over its
            ' in-memory nodes, so what is checked is exactly what OuterXml produces.
            oXmlReader = XmlReader.Create(New System.IO.StringReader(oXmlDoc.OuterXml), oReaderSettings)
            ' Read the data using the reader (oXMlReader)
            Do While oXmlReader.Read
            Loop

            'Close and clean up the StreamReader
            oStream.Close()
            ' The streams are closed only on this path; if an exception occurs earlier, the code
            ' goes to the Catch without reaching these lines.
            oStream = Nothing
            oXmlReader.Close()
            oXmlReader = Nothing

            ' An empty field means ValidationEventHandler never ran during the schema read.
            ' Otherwise the last message it recorded becomes strError.
            If m_strValidationErrors = "" Then
                lErrorCode = PErrorType.PERROR_SUCCESS
                strError = "Success"
                ValidateXMLConformsToSchema = True
            Else
                lErrorCode = PErrorType.PERROR_COULD_NOT_VALIDATE_SCHEMA
                strError = m_strValidationErrors
                ValidateXMLConformsToSchema = False
            End If

        Catch ex As Exception
            ' The Catch also receives validation failures thrown by the reader. ex.ToString gives
            ' the message together with the exception type and stack trace.
            lErrorCode = PErrorType.PERROR_COULD_NOT_VALIDATE_SCHEMA
            strError = ex.ToString
            ValidateXMLConformsToSchema = False
        End Try
    End Function

    ''' <summary>
    ''' Returns the message type of the first element whose name matches one of the nine known root
    ''' names, compared without regard to case. Elements with other names are passed over and
    ''' scanning goes on into their descendants. A document with no known name, or one that makes
    ''' the reader throw, gives PMSG_UNKNOWN.
    ''' </summary>
    Public Function DetermineMessageType(ByVal xml As XmlDocument) As PMsgType
        ' Determines the type of message that was sent
        Dim objXmlNodeReader As XmlNodeReader
        Try
            ' Use the XML node reader to verify the information within the message
            ' First Node will be the Message type, thus we dont waste alot of time
            '   parsing the XML
            objXmlNodeReader = New XmlNodeReader(xml)
            Do While objXmlNodeReader.Read
                ' Node Type tells us what kind of node this is
                If objXmlNodeReader.NodeType = XmlNodeType.Element Then
                    ' Because we want to identify the type of XML message sent we
                    ' return to the calling class the type of message that we recieved!
                    Select Case objXmlNodeReader.Name
                        ' Each case returns at once, so in a well-formed message only the root
                        ' element is examined and the rest of the document is not walked.
                        Case "PHelloMsg"
                            DetermineMessageType = PMsgType.PMSG_HELLO
                            Exit Function

                        Case "PHelloMsgResponse"
                            DetermineMessageType = PMsgType.PMSG_HELLO_RESPONSE
                            Exit Function

                        Case "PLicenseRequest"
                            DetermineMessageType = PMsgType.PMSG_LICENSE_REQUEST
                            Exit Function

                        Case "PLicenseRequestResponse"
                            DetermineMessageType = PMsgType.PMSG_LICENSE_REQUEST_RESPONSE
                            Exit Function

                        Case "PHeartbeatMsg"
                            DetermineMessageType = PMsgType.PMSG_HEARTBEAT
                            Exit Function

                        Case "PHeartbeatMsgResponse"
                            DetermineMessageType = PMsgType.PMSG_HEARTBEAT_RESPONSE
                            Exit Function

                        Case "PLicenseReleaseMsg"
                            DetermineMessageType = PMsgType.PMSG_LICENSE_RELEASE
                            Exit Function

                        Case "PLicenseStatusRequest"
                            DetermineMessageType = PMsgType.PMSG_STATUS_REQUEST
                            Exit Function

                        Case "PLicenseStatusResponse"
                            DetermineMessageType = PMsgType.PMSG_STATUS_RESPONSE
                            Exit Function
                    End Select
                End If
            Loop
            ' User if none of the above!
            DetermineMessageType = PMsgType.PMSG_UNKNOWN
            ' Reached only after every node has been read without a match.
            Exit Function

        Catch ex As Exception
            ' A reader failure is reported as an unknown type, so the caller cannot tell it apart
            ' from a message of an unrecognized kind.
            DetermineMessageType = PMsgType.PMSG_UNKNOWN
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Reads the license file, passes its text to DecryptLicenseFile, loads the result into a
    ''' document, validates it against the embedded PLicenseFileSchema.xsd, then walks it. The
    ''' file-level CustomerNumber, FLMSerialNumber and FLMAccessCode go to the ByRef outputs, and
    ''' each License block becomes a CLicense in udtLicenseArray. On success, lErrorCode and
    ''' strError keep the success values set by the validation step. Each failure step leaves its
    ''' own code and message.
    ''' </summary>
    Public Function ParseLicenseFile(ByVal udtLicenseArray As ArrayList, _
                                    ByRef lCustomerNumber As Long, ByRef strSerialNumber As String, ByRef strAccessCode As String, _
                                    ByRef lErrorCode As Long, ByRef strError As String) As Boolean
        ' Parses the License File for Client Information
        Dim strXMLFileName As String
        Dim strXSDName As String
        Dim objXMLReader As XmlNodeReader
        Dim objStreamReader As IO.StreamReader
        Dim strEncryptedText As String
        Dim strDecryptedText As String
        Dim udtLicense As CLicense

        ' The path comes from LicenseFilePath, so the file name and folder are fixed and cannot be
        ' passed in.
        strXMLFileName = Me.LicenseFilePath
        strXSDName = "PLicenseFileSchema.xsd"

        ' The list is cleared before anything is read. A failure after this point leaves it empty
        ' or holding the licenses added before the failure.
        udtLicenseArray.Clear()

        Try
            ' Read the encrypted license file
            objStreamReader = IO.File.OpenText(strXMLFileName)
            ' OpenText reads the file as UTF-8 text. A missing or unreadable file throws and is
            ' reported through the Catch with PERROR_WINDOWS_ERROR.
            With objStreamReader
                strEncryptedText = .ReadToEnd()
                .Close()
            End With

            ' Decrypt the File Data to XML
            strDecryptedText = ""
            ' DecryptLicenseFile sets lErrorCode and strError itself, so they are passed on
            ' unchanged when decryption fails.
            If Not DecryptLicenseFile(strEncryptedText, strDecryptedText, lErrorCode, strError) Then
                ParseLicenseFile = False
                Exit Function
            End If

            ' Make Sure it validates against the schema
            ' Parse the passed in decrypted XML
            Dim oXmlDoc As New System.Xml.XmlDocument
            ' With no resolver, loading the text does not fetch any external resource it might
            ' refer to, such as an external DTD or entity.
            oXmlDoc.XmlResolver = Nothing
            ' Text that is not well-formed XML throws here, and the Catch reports it.
            oXmlDoc.LoadXml(strDecryptedText)

            ' Validate against the known Schema
            If Not ValidateXMLConformsToSchema(oXmlDoc, strXSDName, lErrorCode, strError) Then
                ' The validation function has already set lErrorCode and strError, so this return
                ' leaves them unchanged.
                ParseLicenseFile = False
                Exit Function
            End If

            ' Use the XML node reader to verify the information within the message
            objXMLReader = New XmlNodeReader(oXmlDoc)

            ' No record is open until the first License element. A ProductName, SerialNumber,
            ' AccessCode or NumSeats element before it would dereference Nothing and end in the
            ' Catch.
            udtLicense = Nothing
            Do While objXMLReader.Read
                If objXMLReader.NodeType = XmlNodeType.Element Then
                    Select Case objXMLReader.Name
                        ' The file-level serial number and access code use distinct FLM-prefixed
                        ' names, so they never collide with the per-license SerialNumber and
                        ' AccessCode below. A second occurrence of any of them overwrites the
                        ' first.
                        Case "CustomerNumber"
                            objXMLReader.Read()
                            lCustomerNumber = CLng(objXMLReader.Value.ToString)

                        Case "FLMSerialNumber"
                            objXMLReader.Read()
                            strSerialNumber = objXMLReader.Value.ToString

                        Case "FLMAccessCode"
                            objXMLReader.Read()
                            strAccessCode = objXMLReader.Value.ToString


                        ' Each License start tag replaces the current record. A block that never
                        ' reaches NumSeats is dropped without error.
                        Case "License"
                            ' Handle correctly typed object
                            udtLicense = New CLicense

                        Case "ProductName"
                            objXMLReader.Read()
                            udtLicense.ProductName = objXMLReader.Value.ToString

                        Case "SerialNumber"
                            objXMLReader.Read()
                            udtLicense.SerialNumber = objXMLReader.Value.ToString

                        Case "AccessCode"
                            objXMLReader.Read()
                            udtLicense.AccessCode = objXMLReader.Value.ToString

                        ' NumSeats stores the record, so it must be the last field of each License
                        ' block; for example, two blocks that each end with NumSeats give two list
                        ' entries. Non-numeric seat text throws, and the Catch reports it.
                        Case "NumSeats"
                            objXMLReader.Read()
                            udtLicense.LicensedSeats = CLng(objXMLReader.Value.ToString)
                            udtLicenseArray.Add(udtLicense)

                    End Select
                End If ' Node type is element
            Loop
        Catch ex As Exception
            ' Every exception in this routine, including file, XML and conversion errors, is
            ' reported under the same Windows-error code, with the full exception text.
            lErrorCode = PErrorType.PERROR_WINDOWS_ERROR
            strError = ex.ToString
            ParseLicenseFile = False
            Exit Function
        End Try

        ' Return Successful
        Return True
    End Function

    ''' <summary>
    ''' Wraps the CEncrypt call, turning its result or any exception into the error code, error text
    ''' and Boolean convention used by ParseLicenseFile.
    ''' </summary>
    Private Function DecryptLicenseFile(ByVal strInXML As String, ByRef strOutXML As String, _
                                        ByRef lErrorCode As Long, ByRef strError As String) As Boolean
        ' Decrypt License File
        Try
            ' decrypt the text
            Dim oEncrypt As New CEncrypt
            ' The decrypted text replaces strOutXML only when the call returns; if it throws, the
            ' caller's empty string is left in place.
            strOutXML = oEncrypt.DecryptEnhancedHardCoded3DES(strInXML)

            lErrorCode = PErrorType.PERROR_SUCCESS
            strError = "Success"
            DecryptLicenseFile = True

        Catch ex As Exception
            lErrorCode = PErrorType.PERROR_WINDOWS_ERROR
            strError = ex.ToString
            DecryptLicenseFile = False
        End Try
    End Function

    ''' <summary>
    ''' Builds the license file path each time it is read. The path is the application base folder
    ''' followed directly by a fixed file name.
    ''' </summary>
    Public ReadOnly Property LicenseFilePath() As String
        ' Finds the Path and Returns it to the Calling Module
        Get
            'strLicenseFilePath contains the path to the license file
            Dim strLicenseFilePath As String
            ' The file name is appended with no separator added, so the result is a full path only
            ' when ApplicationBase already ends with one.
            strLicenseFilePath = System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "PFLM Service.license"
            Return strLicenseFilePath
        End Get
    End Property

    ''' <summary>
    ''' Reports whether the file at LicenseFilePath exists. Any exception on the way counts as the
    ''' file being absent, so callers get False and no error.
    ''' </summary>
    Public ReadOnly Property LicenseFileExists() As Boolean
        ' Checks if license file exists
        Get
            Try
                Dim strLicenseFilePath As String = Me.LicenseFilePath
                ' File.Exists returns False instead of throwing for an empty or invalid path or
                ' one the process cannot access.
                If IO.File.Exists(strLicenseFilePath) Then
                    LicenseFileExists = True
                    Exit Property
                End If

            Catch ex As Exception

            End Try

            ' Reached when the file is absent or an exception was swallowed above.
            LicenseFileExists = False
        End Get
    End Property

    ''' <summary>
    ''' Resets the shared validation result so that ValidateXMLConformsToSchema starts each run with
    ''' no recorded errors.
    ''' </summary>
    Private Sub InitializeValidationEventHandler()
        ' Sets the Validation Error to blank and sets that no error has occured
        m_strValidationErrors = ""
        m_bValidationErrors = False
    End Sub

    ''' <summary>
    ''' Called for each warning or error found while the schema is read. Each call overwrites the
    ''' previous message, so after two problems only the second one's text is kept.
    ''' </summary>
    Private Sub ValidationEventHandler(ByVal sender As Object, ByVal args As System.Xml.Schema.ValidationEventArgs)
        ' Checks for a Validation Error which would mean that the XML was not 
        '   valid to the XSD
        m_strValidationErrors = args.Message
        m_bValidationErrors = True
    End Sub

    ''' <summary>
    ''' Last validation message recorded by ValidationEventHandler. An empty value means none has
    ''' been recorded since the last reset; ValidateXMLConformsToSchema also writes its
    ''' missing-resource message here.
    ''' </summary>
    Private m_strValidationErrors As String = ""
    ''' <summary>
    ''' Set together with the message field by the handler and cleared with it by the reset routine.
    ''' </summary>
    Private m_bValidationErrors As Boolean = False
End Class
