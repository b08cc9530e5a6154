''' <summary>
''' Tests easyXMP.XMP_AddZUGFeRD, which takes an XMP packet as bytes and returns it with a ZUGFeRD
''' description and PDF/A identification added. Bare is a minimal packet with one description and no
''' PDF/A entries; Add passes a packet through UTF-8 with version "1.0", and Count counts how often
''' a substring occurs. The tests cover a bare packet, a comment before rdf:RDF, existing PDF/A
''' entries, the xpacket wrapper, a second run on the output, and input that gives an empty result.
''' </summary>
Public Class XMPTests

    Private Const Bare As String = "<x:xmpmeta xmlns:x=""adobe:ns:meta/""><rdf:RDF xmlns:rdf=""http://www.w3.org/1999/02/22-rdf-syntax-ns#""><rdf:Description rdf:about="""" xmlns:dc=""http://purl.org/dc/elements/1.1/""><dc:format>application/pdf</dc:format></rdf:Description></rdf:RDF></x:xmpmeta>"

    Private Shared Function Add(ByVal Packet As String, ByVal Profile As easyXMP.ZUGFeRDProfile) As String
        Return Text.Encoding.UTF8.GetString(easyXMP.XMP_AddZUGFeRD(Text.Encoding.UTF8.GetBytes(Packet), Profile, "1.0"))
    End Function

    Private Shared Function Count(ByVal Text As String, ByVal Part As String) As Integer
        ' Each removed occurrence shortens the text by Part.Length, so "abab" with "ab" gives (4 -
        ' 0) \ 2 = 2; Part must not be empty.
        Return (Text.Length - Replace(Text, Part, "").Length) \ Part.Length
    End Function

    <Fact>
    Public Sub AddsTheZUGFeRDDescriptionToABarePacket()
        Dim Result As String = Add(Bare, easyXMP.ZUGFeRDProfile.basic)
        Assert.Contains("<pdfaid:part>3</pdfaid:part>", Result)
        Assert.Contains("urn:ferd:pdfa:CrossIndustryDocument:invoice:1p0#", Result)
        Assert.Contains("BASIC", Result)
        Assert.Contains("pdfaExtension:schemas", Result)
        Assert.Contains("<dc:format>application/pdf</dc:format>", Result)
        ' Any about attribute that is written carries a namespace prefix.
        Assert.DoesNotContain(" about=", Result)
    End Sub

    <Fact>
    Public Sub FindsRdfAfterACommentAndKeepsAnExistingPDFAIdentification()
        Assert.Contains("<pdfaid:part>3</pdfaid:part>", Add(Replace(Bare, "<rdf:RDF", "<!-- packet --><rdf:RDF"), easyXMP.ZUGFeRDProfile.basic))
        Dim Id As String = " xmlns:pdfaid=""http://www.aiim.org/pdfa/ns/id/"""
        Dim AsAttributes As String = Add(Replace(Bare, " xmlns:dc=", Id & " pdfaid:part=""3"" pdfaid:conformance=""B"" xmlns:dc="), easyXMP.ZUGFeRDProfile.basic)
        ' PDF/A identification given as attributes is not added a second time.
        Assert.Equal(1, Count(AsAttributes, "pdfaid:part"))
        Dim LonePart As String = Add(Replace(Bare, "<dc:format>application/pdf</dc:format>", "<pdfaid:part" & Id & ">1</pdfaid:part>"), easyXMP.ZUGFeRDProfile.basic)
        ' The two matches are the open and close tags of one element, whose value 1 has become 3.
        Assert.Equal(2, Count(LonePart, "pdfaid:part"))
        Assert.Contains(">3</pdfaid:part>", LonePart)
    End Sub

    <Fact>
    Public Sub KeepsTheXpacketWrapperAndAddsTheSchemaExtensionOnce()
        Dim Head As String = "<?xpacket begin="""" id=""W5M0MpCehiHzreSzNTczkc9d""?>"
        Dim Tail As String = "<?xpacket end=""w""?>"
        Dim Once As String = Add(Head & Bare & Tail, easyXMP.ZUGFeRDProfile.extended)
        Assert.StartsWith(Head, Once)
        Assert.EndsWith(Tail, Once)
        Assert.Contains("EXTENDED", Once)
        Dim Twice As String = Add(Once, easyXMP.ZUGFeRDProfile.extended)
        ' A second run on its own output adds no second schema extension.
        Assert.Equal(1, Count(Twice, "<pdfaExtension:schemas"))
    End Sub

    <Fact>
    Public Sub GivesNothingForPacketsThatAreTooShortOrNotXml()
        Assert.Empty(easyXMP.XMP_AddZUGFeRD(Nothing))
        Assert.Empty(easyXMP.XMP_AddZUGFeRD(New Byte() {1, 2, 3}))
        Assert.Empty(easyXMP.XMP_AddZUGFeRD(Text.Encoding.UTF8.GetBytes("this is no xml at all")))
        ' A valid packet followed by 40 extra characters is no longer well-formed XML, and it also
        ' gives an empty result.
        Assert.Empty(easyXMP.XMP_AddZUGFeRD(Text.Encoding.UTF8.GetBytes(Bare & Left(Bare, 40))))
    End Sub

End Class
