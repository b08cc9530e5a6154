Imports System.Xml

''' <summary>
''' Friend XML editor behind easyXMP. XMP_AddZUGFeRD parses the packet and finds x:xmpmeta,
''' EditXMPMetaNode finds rdf:RDF, and EditRDFNode adds the PDF/A identification and the zf
''' description. When the packet lacks it, EditRDFNode also adds the schema extension that
''' CreateSchemaNode builds.
''' </summary>
Friend Module XMP
    ''' <summary>
    ''' The pdfaSchema and pdfaProperty prefixes and their namespace URIs are used only by
    ''' CreateSchemaNode.
    ''' </summary>
    Private Const PDFASchema As String = "pdfaSchema"
    Private Const PDFASchemaURI As String = "http://www.aiim.org/pdfa/ns/schema" & "#"
    Private Const PDFAProperty As String = "pdfaProperty"
    Private Const PDFAPropertyURI As String = "http://www.aiim.org/pdfa/ns/property" & "#"
    ''' <summary>
    ''' RDF serves both as the prefix for new elements and as the lowercase local name that
    ''' EditXMPMetaNode compares against, so it must stay lowercase.
    ''' </summary>
    Private Const RDF As String = "rdf"
    Private Const RDFURI As String = "http://www.w3.org/1999/02/22-rdf-syntax-ns" & "#"

    ''' <summary>
    ''' Member order matters here, because easyXMP.ZUGFeRDProfile is cast to this enum by numeric
    ''' value.
    ''' </summary>
    Public Enum ZUGFeRDProfile
        basic
        comfort
        extended
    End Enum

    ''' <summary>
    ''' Returns Nothing for empty text, for text lacking either '&lt;' or '&gt;', or for text that does
    ''' not parse. With XmlResolver set to Nothing, no external DTDs or entities are fetched while
    ''' parsing.
    ''' </summary>
    Public ReadOnly Property XMLFromString(XMLString As String) As XmlDocument
        Get
            On Error Resume Next

            ' Starts as Nothing, so an early exit, or an error swallowed before the document is
            ' created, yields no document.
            XMLFromString = Nothing
            If XMLString <> "" Then
                If InStr(XMLString, "<") > 0 And InStr(XMLString, ">") > 0 Then
                    XMLFromString = New XmlDocument
                    XMLFromString.XmlResolver = Nothing
                    XMLFromString.LoadXml(XMLString)
                    If Err.Number <> 0 Then XMLFromString = Nothing
                End If
            End If
            Err.Clear()
        End Get
    End Property

    ''' <summary>
    ''' Reads the whole file as text and parses it through XMLFromString. An empty path or a missing
    ''' file gives Nothing.
    ''' </summary>
    Public ReadOnly Property XMLFromFile(FilePath As String) As XmlDocument
        Get
            On Error Resume Next

            XMLFromFile = Nothing

            If FilePath <> "" Then
                If IO.File.Exists(FilePath) = True Then
                    XMLFromFile = XMLFromString(IO.File.ReadAllText(FilePath))
                End If
            End If
            Err.Clear()
        End Get
    End Property

    ''' <summary>
    ''' Loads from a stream rather than a decoded string, so the parser takes the encoding from a
    ''' byte order mark or the XML declaration. Nothing, an empty array or data that does not parse
    ''' gives Nothing.
    ''' </summary>
    Public ReadOnly Property XMLFromBArray(XMPData As Byte()) As XmlDocument
        Get
            On Error Resume Next
            XMLFromBArray = Nothing
            Dim ms As IO.MemoryStream = Nothing

            If XMPData Is Nothing Then Exit Property
            Err.Clear()

            If XMPData.Length > 0 Then
                If Err.Number = 0 Then

                    XMLFromBArray = New Xml.XmlDocument
                    XMLFromBArray.XmlResolver = Nothing
                    ms = New IO.MemoryStream(XMPData)
                    XMLFromBArray.Load(ms)
                    If Err.Number <> 0 Then XMLFromBArray = Nothing

                End If
            End If
            ms = Nothing
            Err.Clear()
        End Get
    End Property

    ''' <summary>
    ''' Runs a file from a fixed path through XMP_AddZUGFeRD with the basic profile and discards the
    ''' result.
    ''' </summary>
    Public Sub test()
        On Error Resume Next
        Dim xmpf As String = "c:\xmpsimple.xml"
        Dim b() As Byte = IO.File.ReadAllBytes(xmpf)
        Dim p() As Byte = XMP_AddZUGFeRD(b, ZUGFeRDProfile.basic)
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Parses the XMP bytes, edits the first top-level xmpmeta element in place and returns the
    ''' whole document re-serialized. Input that does not parse gives an empty array.
    ''' </summary>
    Public Function XMP_AddZUGFeRD(XMPData() As Byte, Optional ZProfile As ZUGFeRDProfile = ZUGFeRDProfile.basic, Optional VersionSTR As String = "1p0") As Byte()
        On Error Resume Next
        Dim innerXML As String = ""
        Dim XMPDataSTR As String = System.Text.Encoding.UTF8.GetString(XMPData)
        Dim XMPDataTMP() As Byte = New Byte() {}

        ' Parsing works on the raw bytes. XMPDataSTR, decoded as UTF-8 above, only feeds the text
        ' check in EditRDFNode, and it is replaced by the serialized document once a node is
        ' visited.
        Dim doc As Xml.XmlDocument = XMLFromBArray(XMPData)
        Dim cNode As Xml.XmlNode = Nothing
        Dim ms As IO.MemoryStream = Nothing
        Dim sPos As Long = 0
        Array.Resize(XMPDataTMP, 0)
        XMP_AddZUGFeRD = XMPDataTMP

        ' The version is p-encoded for the namespace URN: "1.0" becomes "1p0" and "2.1" becomes
        ' "2p1". EditRDFNode turns it back for the zf:Version value. Text without a dot is used as
        ' given.
        If InStr(VersionSTR, ".") > 0 Then VersionSTR = Replace(VersionSTR, ".", "p")
        ' A packet that does not parse leaves the empty array set above as the result.
        If doc Is Nothing Then Exit Function

        If doc.HasChildNodes Then
            If doc.ChildNodes.Count > 0 Then
                If Err.Number = 0 Then

                    ' Visits the document's top-level nodes, such as the declaration, processing
                    ' instructions and the root element. Only nodes that have children can match.
                    For Each cNode In doc.ChildNodes
                        If cNode Is Nothing Then Continue For
                        ' The full serialized document, taken before any edit, is passed down.
                        ' EditRDFNode uses it to tell whether a ZUGFeRD namespace URN is already
                        ' present anywhere in the packet.
                        innerXML = doc.OuterXml
                        If Trim(innerXML) <> "" Then XMPDataSTR = innerXML


                        Err.Clear()
                        If cNode.HasChildNodes Then
                            If Err.Number = 0 Then
                                ' Accepts the exact name x:xmpmeta or any prefix with the local
                                ' name xmpmeta. Exit For ensures only the first such element is
                                ' edited.
                                If LCase(cNode.Name) = LCase("x:xmpmeta") Or Split(LCase(cNode.Name), ":")(1) = "xmpmeta" Then
                                    Call EditXMPMetaNode(cNode, doc, XMPDataSTR, ZProfile, VersionSTR)
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        End If

        ' The document is saved even when no xmpmeta element was found. The caller then receives
        ' the input re-serialized without additions.
        ms = New IO.MemoryStream()
        doc.Save(ms)
        ms.Flush()
        ' After Save, the position equals the number of bytes written. GetBuffer returns the
        ' stream's whole internal buffer, which can be longer, so it is cut to that length.
        sPos = ms.Position
        ms.Position = 0
        XMPDataTMP = ms.GetBuffer
        Array.Resize(XMPDataTMP, CInt(sPos))

        XMP_AddZUGFeRD = XMPDataTMP
    End Function

    ''' <summary>
    ''' Passes the first child named rdf:RDF, or with the local name rdf under any prefix, to
    ''' EditRDFNode; children after it are not visited. EditRDFNode takes the version before the
    ''' profile, the reverse of this method's own parameter order, so the call must keep that order.
    ''' </summary>
    Private Sub EditXMPMetaNode(ByRef Metanode As XmlNode, ByRef xDoc As XmlDocument, Optional ByRef XMLString As String = "", Optional ZProfile As ZUGFeRDProfile = ZUGFeRDProfile.basic, Optional VersionSTR As String = "1p0")
        On Error Resume Next
        Dim ChildNode As XmlNode = Nothing
        If Metanode Is Nothing Then Exit Sub
        Err.Clear()

        If Metanode.HasChildNodes Then
            If Metanode.ChildNodes.Count > 0 Then
                For Each ChildNode In Metanode.ChildNodes
                    ' A name without a prefix, such as #comment, makes the Split raise and Resume
                    ' Next enter the block. The Err check then skips that child.
                    Err.Clear()
                    If LCase(ChildNode.Name) = LCase("rdf:RDF") Or Split(LCase(ChildNode.Name), ":")(1) = RDF Then
                        If Err.Number = 0 Then
                            Call EditRDFNode(ChildNode, xDoc, XMLString, VersionSTR, ZProfile)
                            Exit For
                        End If
                    End If
                Next
            End If
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Edits the rdf:RDF node in four steps. It raises or adds the PDF/A identification, then
    ''' decides from the unedited text whether the schema extension exists. It then appends a zf
    ''' description, and finally appends the extension if it was missing. The zf description is
    ''' appended on every call, so running a packet through twice yields two of them.
    ''' </summary>
    Private Sub EditRDFNode(ByRef RDFNode As XmlNode, ByRef xDoc As XmlDocument, Optional ByRef XMLString As String = "", Optional VersionSTR As String = "1p0", Optional ZProfile As ZUGFeRDProfile = ZUGFeRDProfile.basic)
        'Ist der PDF/A-Teil schon bekannt? Ja, wenn das: <pdfaid:conformance>B</pdfaid:conformance>
        'und das: <pdfaid:part>3</pdfaid:part>
        'im xmp segment da stehen.

        'ZUGFeRD
        '<rdf:Description rdf:about="" xmlns:pdfaid="http://www.aiim.org/pdfa/ns/id/">
        '      <pdfaid:part>3</pdfaid:part>
        '      <pdfaid:conformance>B</pdfaid:conformance>
        '</rdf:Description>

        'XMP Schema Extension für ZUGFeRD
        '<rdf:Description rdf:about="" xmlns:pdfaExtension="http://www.aiim.org/pdfa/ns/extension/" xmlns:pdfaSchema="http://www.aiim.org/pdfa/ns/schema#" xmlns:pdfaProperty="http://www.aiim.org/pdfa/ns/property#">
        '      <pdfaExtension:schemas>
        '           <rdf:Bag>
        '                 <rdf:li rdf:parseType="Resource">
        '                      <pdfaSchema:schema>ZUGFeRD PDFA Extension Schema</pdfaSchema:schema>
        '                      <pdfaSchema:namespaceURI>urn:ferd:pdfa:CrossIndustryDocument:invoice:1p0#</pdfaSchema:namespaceURI>
        '                      <pdfaSchema:prefix>zf</pdfaSchema:prefix>
        '                      <pdfaSchema:property>
        '                           <rdf:Seq>
        '                                 <rdf:li rdf:parseType="Resource">
        '                                      <pdfaProperty:name>DocumentFileName</pdfaProperty:name>
        '                                      <pdfaProperty:valueType>Text</pdfaProperty:valueType>
        '                                      <pdfaProperty:category>external</pdfaProperty:category>
        '                                      <pdfaProperty:description>name of the embedded XML invoice file</pdfaProperty:description>
        '                                 </rdf:li>
        '                                 <rdf:li rdf:parseType="Resource">
        '                                      <pdfaProperty:name>DocumentType</pdfaProperty:name>
        '                                      <pdfaProperty:valueType>Text</pdfaProperty:valueType>
        '                                      <pdfaProperty:category>external</pdfaProperty:category>
        '                                      <pdfaProperty:description>INVOICE</pdfaProperty:description>
        '                                 </rdf:li>
        '                                 <rdf:li rdf:parseType="Resource">
        '                                      <pdfaProperty:name>Version</pdfaProperty:name>
        '                                      <pdfaProperty:valueType>Text</pdfaProperty:valueType>
        '                                      <pdfaProperty:category>external</pdfaProperty:category>
        '                                      <pdfaProperty:description>The actual version of the ZUGFeRD data</pdfaProperty:description>
        '                                 </rdf:li>
        '                                 <rdf:li rdf:parseType="Resource">
        '                                      <pdfaProperty:name>ConformanceLevel</pdfaProperty:name>
        '                                      <pdfaProperty:valueType>Text</pdfaProperty:valueType>
        '                                      <pdfaProperty:category>external</pdfaProperty:category>
        '                                      <pdfaProperty:description>The conformance level of the ZUGFeRD data</pdfaProperty:description>
        '                                 </rdf:li>
        '                           </rdf:Seq>
        '                      </pdfaSchema:property>
        '                 </rdf:li>
        '           </rdf:Bag>
        '      </pdfaExtension:schemas>
        'Wenn: <pdfaid:part>1 oder 2</pdfaid:part>
        '<pdfaid:part>3</pdfaid:part>
        'Wenn das auch nicht vorhanden ist: <pdfaid:part>3</pdfaid:part>
        '<pdfaid:part>3</pdfaid:part>
        'einsetzen

        'Wenn nicht bereits vorhanden, XMP-Schema-Extension zum xmp-packet hinzufügen
        'Gibt es bereits die Zeile: <pdfaSchema:namespaceURI>urn:ferd:pdfa:CrossIndustryDocument:invoice:1p0#</pdfaSchema:namespaceURI> ? (False) zuerst überprüfen, ob das File bereits ZugFerd Standard ist

        On Error Resume Next
        Dim ChildNode As XmlNode = Nothing
        Dim RDFAttr As XmlAttribute = Nothing
        Dim DescElement As XmlElement = Nothing
        Dim PositionVal As Boolean = False
        Dim i As Integer = 0
        Dim foundpart As Boolean = False

        Dim dPDFAid As XmlElement = Nothing
        Dim dPDFAid_part As XmlElement = Nothing
        Dim dPDFAid_conformance As XmlElement = Nothing
        Dim SNode As XmlNode = Nothing

        ' An RDF node without children is left as it is: no PDF/A identification and no zf
        ' description is added.
        If RDFNode Is Nothing Then Exit Sub
        If RDFNode.HasChildNodes = False Then Exit Sub
        If RDFNode.ChildNodes.Count < 1 Then Exit Sub



        If Err.Number = 0 Then

            foundpart = False
            ' Searches each child of rdf:RDF for an attribute or an element named exactly
            ' pdfaid:part. The name is compared as written, so a different prefix for the same
            ' namespace is not recognised.
            For Each ChildNode In RDFNode.ChildNodes

                Err.Clear()

                RDFAttr = Nothing
                If TypeOf ChildNode Is XmlElement Then RDFAttr = ChildNode.Attributes("pdfaid:part")
                If RDFAttr IsNot Nothing Then
                    foundpart = True
                    If RDFAttr.Value = "1" Or RDFAttr.Value = "2" Then RDFAttr.Value = "3"
                End If

                If ChildNode.HasChildNodes Then
                    ' Every child with child nodes is searched, also a description holding
                    ' nothing but a pdfaid:part.
                    If ChildNode.ChildNodes.Count > 0 Then
                        If Err.Number = 0 Then
                            For Each SNode In ChildNode.ChildNodes
                                If LCase(Trim(SNode.Name)) = "pdfaid:part" Then
                                    foundpart = True
                                    ' A part of 1 or 2 is raised to 3. Any other value, including
                                    ' 3, is left alone, and an existing pdfaid:conformance is
                                    ' never changed.
                                    If SNode.InnerText = "1" Or SNode.InnerText = "2" Then
                                        SNode.InnerText = "3"
                                        Exit For
                                    End If
                                End If
                            Next

                            '<pdfaid:part>3</pdfaid:part>
                        End If
                    End If
                End If
            Next

            ' When no part element was seen, a new description declaring part 3 with conformance B
            ' is appended after the existing children.
            If foundpart = False Then
                ' The description is built detached and attached to rdf:RDF only once both of its
                ' children are in place.
                dPDFAid = xDoc.CreateElement(RDF, "Description", RDFURI)
                dPDFAid.SetAttribute("about", RDFURI, "")

                ' We include PDF/A extension to XMP to find out PDF standard of the file
                dPDFAid.SetAttribute("xmlns:pdfaid", "http://www.aiim.org/pdfa/ns/id/")
                dPDFAid_part = xDoc.CreateElement("pdfaid", "part", "http://www.aiim.org/pdfa/ns/id/")
                dPDFAid_part.InnerText = "3"
                dPDFAid_conformance = xDoc.CreateElement("pdfaid", "conformance", "http://www.aiim.org/pdfa/ns/id/")
                dPDFAid_conformance.InnerText = "B"
                dPDFAid.AppendChild(dPDFAid_part)
                dPDFAid.AppendChild(dPDFAid_conformance)

                RDFNode.AppendChild(dPDFAid)
            End If

            ' XMLString holds the text serialized before this edit, so the test sees only what the
            ' input already contained. Any version of the invoice URN counts, compared
            ' case-insensitively.
            If InStr(LCase(XMLString), LCase("urn:ferd:pdfa:CrossIndustryDocument:invoice")) > 0 Then
                PositionVal = True
            Else
                PositionVal = False
            End If

            ' A new description is created on each call rather than an existing one being reused.
            DescElement = xDoc.CreateElement(RDF, "Description", RDFURI)
            DescElement.SetAttribute("about", RDFURI, "")
            ' The zf namespace carries the version: VersionSTR "1p0" gives
            ' urn:ferd:pdfa:CrossIndustryDocument:invoice:1p0#. CreateSchemaNode writes the same
            ' URN into namespaceURI, so the two stay in step.
            DescElement.SetAttribute("xmlns:zf", "urn:ferd:pdfa:CrossIndustryDocument:invoice:" & VersionSTR & "#")
            ' Children are added in a fixed order: ConformanceLevel, DocumentFileName,
            ' DocumentType, then Version.
            For i = 1 To 4
                Select Case i
                    Case 1
                        Dim child As XmlElement = xDoc.CreateElement("zf", "ConformanceLevel", "urn:ferd:pdfa:CrossIndustryDocument:invoice:" & VersionSTR & "#")
                        ' A profile value outside the three members leaves ConformanceLevel empty.
                        Select Case ZProfile
                            Case ZUGFeRDProfile.basic
                                child.InnerText = "BASIC"
                            Case ZUGFeRDProfile.comfort
                                child.InnerText = "COMFORT"
                            Case ZUGFeRDProfile.extended
                                child.InnerText = "EXTENDED"
                        End Select
                        DescElement.AppendChild(child)
                    Case 2
                        Dim child2 As XmlElement = xDoc.CreateElement("zf", "DocumentFileName", "urn:ferd:pdfa:CrossIndustryDocument:invoice:" & VersionSTR & "#")
                        child2.InnerText = "ZUGFeRD-invoice.xml"
                        DescElement.AppendChild(child2)
                    Case 3
                        Dim child3 As XmlElement = xDoc.CreateElement("zf", "DocumentType", "urn:ferd:pdfa:CrossIndustryDocument:invoice:" & VersionSTR & "#")
                        child3.InnerText = "INVOICE"
                        DescElement.AppendChild(child3)
                    Case 4
                        Dim child4 As XmlElement = xDoc.CreateElement("zf", "Version", "urn:ferd:pdfa:CrossIndustryDocument:invoice:" & VersionSTR & "#")
                        ' Undoes the p-encoding, so "1p0" becomes "1.0". Because the text is
                        ' lowercased first, an uppercase P is turned into a dot too.
                        child4.InnerText = Replace(LCase(VersionSTR), "p", ".")
                        DescElement.AppendChild(child4)
                End Select
            Next

            ' This follows any PDF/A description added above. The order inside rdf:RDF is
            ' therefore: existing children, PDF/A identification, zf description, extension.
            RDFNode.AppendChild(DescElement)

            ' The extension is added only when no invoice URN was in the original text. Repeated
            ' calls therefore do not stack extension schemas, unlike the zf description.
            If PositionVal = False Then
                Call CreateSchemaNode(RDFNode, xDoc, VersionSTR)
            End If

        End If

        Err.Clear()
    End Sub
    ''' <summary>
    ''' Builds the PDF/A extension schema description that declares the zf prefix and its four
    ''' properties, and appends it to Node as one subtree. It has no error handler of its own, so an
    ''' error passes to the caller's On Error Resume Next. Because Node.AppendChild is the last
    ''' step, a failure while building leaves Node unchanged.
    ''' </summary>
    Public Sub CreateSchemaNode(ByRef Node As XmlNode, ByRef xDoc As XmlDocument, Optional VersionSTR As String = "1p0")
        Dim DescriptionElement As System.Xml.XmlElement = Nothing
        Dim SchemaElement As System.Xml.XmlElement = Nothing
        Dim SchemaBag As System.Xml.XmlElement = Nothing
        Dim SchemaLiResource As System.Xml.XmlElement = Nothing
        Dim schemaProperty As System.Xml.XmlElement = Nothing
        Dim pdfaPropertySchema As System.Xml.XmlElement = Nothing

        Dim PDFAn As String = ""
        Dim PDFAv As String = ""
        Dim i As Integer = 0
        Dim j As Integer = 0

        '<rdf:Description rdf:about="" xmlns:pdfaExtension="http://www.aiim.org/pdfa/ns/extension/" xmlns:pdfaSchema="http://www.aiim.org/pdfa/ns/schema#" xmlns:pdfaProperty="http://www.aiim.org/pdfa/ns/property#">
        '      <pdfaExtension:schemas>
        '           <rdf:Bag>
        '                 <rdf:li rdf:parseType="Resource">
        '                      <pdfaSchema:schema>ZUGFeRD PDFA Extension Schema</pdfaSchema:schema>
        '                      <pdfaSchema:namespaceURI>urn:ferd:pdfa:CrossIndustryDocument:invoice:1p0#</pdfaSchema:namespaceURI>
        '                      <pdfaSchema:prefix>zf</pdfaSchema:prefix>
        '                      <pdfaSchema:property>
        '                           <rdf:Seq>
        '                                 <rdf:li rdf:parseType="Resource">
        '                                      <pdfaProperty:name>DocumentFileName</pdfaProperty:name>
        '                                      <pdfaProperty:valueType>Text</pdfaProperty:valueType>
        '                                      <pdfaProperty:category>external</pdfaProperty:category>
        '                                      <pdfaProperty:description>name of the embedded XML invoice file</pdfaProperty:description>
        '                                 </rdf:li>
        '                                 <rdf:li rdf:parseType="Resource">
        '                                      <pdfaProperty:name>DocumentType</pdfaProperty:name>
        '                                      <pdfaProperty:valueType>Text</pdfaProperty:valueType>
        '                                      <pdfaProperty:category>external</pdfaProperty:category>
        '                                      <pdfaProperty:description>INVOICE</pdfaProperty:description>
        '                                 </rdf:li>
        '                                 <rdf:li rdf:parseType="Resource">
        '                                      <pdfaProperty:name>Version</pdfaProperty:name>
        '                                      <pdfaProperty:valueType>Text</pdfaProperty:valueType>
        '                                      <pdfaProperty:category>external</pdfaProperty:category>
        '                                      <pdfaProperty:description>The actual version of the ZUGFeRD data</pdfaProperty:description>
        '                                 </rdf:li>
        '                                 <rdf:li rdf:parseType="Resource">
        '                                      <pdfaProperty:name>ConformanceLevel</pdfaProperty:name>
        '                                      <pdfaProperty:valueType>Text</pdfaProperty:valueType>
        '                                      <pdfaProperty:category>external</pdfaProperty:category>
        '                                      <pdfaProperty:description>The conformance level of the ZUGFeRD data</pdfaProperty:description>
        '                                 </rdf:li>
        '                           </rdf:Seq>
        '                      </pdfaSchema:property>
        '                 </rdf:li>
        '           </rdf:Bag>
        '      </pdfaExtension:schemas>

        If Node Is Nothing Then Exit Sub

        ' The description, schemas element, Bag and li are created detached and joined bottom-up
        ' at the end, so nothing reaches the document before then.
        DescriptionElement = xDoc.CreateElement(RDF, "Description", RDFURI)
        DescriptionElement.SetAttribute("about", RDFURI, "")
        DescriptionElement.SetAttribute("xmlns:pdfaExtension", "http://www.aiim.org/pdfa/ns/extension/")
        DescriptionElement.SetAttribute("xmlns:pdfaSchema", PDFASchemaURI)
        DescriptionElement.SetAttribute("xmlns:pdfaProperty", PDFAPropertyURI)

        SchemaElement = xDoc.CreateElement("pdfaExtension", "schemas", "http://www.aiim.org/pdfa/ns/extension/")
        SchemaBag = xDoc.CreateElement(RDF, "Bag", RDFURI)
        SchemaLiResource = xDoc.CreateElement(RDF, "li", RDFURI)
        ' parseType is set in the RDF namespace, marking the li as a resource whose child elements
        ' are its properties.
        SchemaLiResource.SetAttribute("parseType", RDFURI, "Resource")

        ' The li receives schema, namespaceURI and prefix in that order, ahead of the property
        ' sequence appended later.
        For i = 1 To 3
            Select Case i
                Case 1
                    Dim tElement As System.Xml.XmlElement = xDoc.CreateElement(PDFASchema, "schema", PDFASchemaURI)
                    tElement.InnerText = "ZUGFeRD PDFA Extension Schema"
                    SchemaLiResource.AppendChild(tElement)
                Case 2
                    Dim tElement As System.Xml.XmlElement = xDoc.CreateElement(PDFASchema, "namespaceURI", PDFASchemaURI)
                    tElement.InnerText = "urn:ferd:pdfa:CrossIndustryDocument:invoice:" & VersionSTR & "#"
                    SchemaLiResource.AppendChild(tElement)
                Case 3
                    Dim tElement As System.Xml.XmlElement = xDoc.CreateElement(PDFASchema, "prefix", PDFASchemaURI)
                    tElement.InnerText = "zf"
                    SchemaLiResource.AppendChild(tElement)
            End Select
        Next

        '<pdfaSchema:property>
        '                           <rdf:Seq>
        '                                 <rdf:li rdf:parseType="Resource">
        '                                      <pdfaProperty:name>DocumentFileName</pdfaProperty:name>
        '                                      <pdfaProperty:valueType>Text</pdfaProperty:valueType>
        '                                      <pdfaProperty:category>external</pdfaProperty:category>
        '                                      <pdfaProperty:description>name of the embedded XML invoice file</pdfaProperty:description>
        '                                 </rdf:li>
        '                                 <rdf:li rdf:parseType="Resource">
        '                                      <pdfaProperty:name>DocumentType</pdfaProperty:name>
        '                                      <pdfaProperty:valueType>Text</pdfaProperty:valueType>
        '                                      <pdfaProperty:category>external</pdfaProperty:category>
        '                                      <pdfaProperty:description>INVOICE</pdfaProperty:description>
        '                                 </rdf:li>
        '                                 <rdf:li rdf:parseType="Resource">
        '                                      <pdfaProperty:name>Version</pdfaProperty:name>
        '                                      <pdfaProperty:valueType>Text</pdfaProperty:valueType>
        '                                      <pdfaProperty:category>external</pdfaProperty:category>
        '                                      <pdfaProperty:description>The actual version of the ZUGFeRD data</pdfaProperty:description>
        '                                 </rdf:li>
        '                                 <rdf:li rdf:parseType="Resource">
        '                                      <pdfaProperty:name>ConformanceLevel</pdfaProperty:name>
        '                                      <pdfaProperty:valueType>Text</pdfaProperty:valueType>
        '                                      <pdfaProperty:category>external</pdfaProperty:category>
        '                                      <pdfaProperty:description>The conformance level of the ZUGFeRD data</pdfaProperty:description>
        '                                 </rdf:li>
        '                           </rdf:Seq>
        '                      </pdfaSchema:property>

        schemaProperty = xDoc.CreateElement(PDFASchema, "property", PDFASchemaURI)
        pdfaPropertySchema = xDoc.CreateElement(RDF, "Seq", RDFURI)
        ' The outer loop i picks the property: 1 DocumentFileName, 2 DocumentType, 3 Version, 4
        ' ConformanceLevel. The inner loop j fills that property's name, valueType, category and
        ' description fields in that order.
        For i = 1 To 4
            Dim ltmpRes As System.Xml.XmlElement = xDoc.CreateElement(RDF, "li", RDFURI)
            ltmpRes.SetAttribute("parseType", RDFURI, "Resource")

            For j = 1 To 4
                ' PDFAn is set for every j. PDFAv is fixed for j 2 and 3 ("Text" and "external")
                ' and comes from the Select below for j 1 and 4. For example, i 3 with j 4 gives
                ' pdfaProperty:description "The actual version of the ZUGFeRD data".
                If j = 1 Then PDFAn = "name"
                If j = 2 Then
                    PDFAn = "valueType"
                    PDFAv = "Text"
                End If
                If j = 3 Then
                    PDFAn = "category"
                    PDFAv = "external"
                End If
                If j = 4 Then PDFAn = "description"
                Select Case i
                    Case 1
                        Select Case j
                            Case 1
                                PDFAv = "DocumentFileName"
                            Case 4
                                PDFAv = "name of the embedded XML invoice file"
                        End Select
                    Case 2
                        Select Case j
                            Case 1
                                PDFAv = "DocumentType"
                            Case 4
                                PDFAv = "INVOICE"
                        End Select
                    Case 3
                        Select Case j
                            Case 1
                                PDFAv = "Version"
                            Case 4
                                PDFAv = "The actual version of the ZUGFeRD data"
                        End Select
                    Case 4
                        Select Case j
                            Case 1
                                PDFAv = "ConformanceLevel"
                            Case 4
                                PDFAv = "The conformance level of the ZUGFeRD data"
                        End Select
                End Select

                ' Every i and j pair sets both strings, so each li ends up with all four fields.
                ' The check only drops a field whose name or value is blank.
                If Trim(PDFAn) <> "" And Trim(PDFAv) <> "" Then
                    Dim schemaPropName As System.Xml.XmlElement = xDoc.CreateElement(PDFAProperty, PDFAn, PDFAPropertyURI)
                    schemaPropName.InnerText = PDFAv
                    ltmpRes.AppendChild(schemaPropName)
                End If

            Next

            pdfaPropertySchema.AppendChild(ltmpRes)
        Next

        ' Assembled innermost first: the Seq goes into property, property into the li, the li into
        ' the Bag, the Bag into schemas, and schemas into the description.
        schemaProperty.AppendChild(pdfaPropertySchema)
        SchemaLiResource.AppendChild(schemaProperty)
        SchemaBag.AppendChild(SchemaLiResource)
        SchemaElement.AppendChild(SchemaBag)
        DescriptionElement.AppendChild(SchemaElement)

        ' Appended as the last child of rdf:RDF, after the zf description that EditRDFNode added
        ' just before.
        Node.AppendChild(DescriptionElement)

        Err.Clear()
    End Sub
End Module
