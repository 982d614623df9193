Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.RegularExpressions
Imports System.Xml

''' <summary>Form1's seven document buttons, through the VirtualXML stand-in.</summary>
Public Class DocumentTests

    ' Button, XML file, Total, then what the XML holds: "Name#n" n elements of that local name,
    ' "Name@Attr=value" some element of that name with that attribute value.
    Public Shared ReadOnly Property Buttons As New TheoryData(Of String, String, String, String) From {
        {"btnGeneraCFDI40", "demoIngresoCFDI40.xml", "7000.00",
         "CfdiRelacionados#2;CfdiRelacionado#6;CfdiRelacionado@UUID=02000000-0000-0000-0000-222222222222;Concepto#1;Traslado#2;Concepto@Importe=6034.48;Traslado@Importe=965.52;Impuestos@TotalImpuestosTrasladados=965.52"},
        {"btnGeneraPagos20", "demoPagos20CFDI40.xml", "0",
         "Pagos@Version=2.0;Pago#2;DoctoRelacionado#2;TrasladoDR#2;TrasladoP#2;Totales@MontoTotalPagos=21600.00;Totales@TotalTrasladosImpuestoIVA16=2979.31;Pago@Monto=11600.00;DoctoRelacionado@ImpSaldoInsoluto=5000.00;TrasladoDR@ImporteDR=1379.31"},
        {"btnGeneraCartaPorte20", "DemoCfdi40TrasladoCartaPorte20.xml", "0",
         "CartaPorte@Version=2.0;Concepto#2;Ubicacion#3;Mercancia#2;CantidadTransporta@IDDestino=DE202021;Remolque@Placa=PAX1234;TiposFigura#3;PartesTransporte#2;Concepto@Cantidad=330"},
        {"btnGeneraCartaPorte20Ingreso", "DemoCfdi40IngresoCartaPorte20.xml", "28000.00",
         "CartaPorte@Version=2.0;Ubicacion#3;Mercancia#2;Retencion#2;Traslado#2;Retencion@Importe=1000.00;Traslado@Importe=4000.00;Impuestos@TotalImpuestosRetenidos=1000.00;Seguros@AseguraCarga=ABA Seguros"},
        {"btnGeneraHonorarios", "DemoCfdi40Nomina12.xml", "6312.57",
         "Nomina@Version=1.2;Nomina@TotalPercepciones=8628.40;Nomina@TotalDeducciones=2315.83;Percepcion#4;Deduccion#5;OtroPago#1;Percepcion@ImporteExento=418.00;Deduccion@Importe=1199.18;Receptor@Antigüedad=P15D;SubsidioAlEmpleo@SubsidioCausado=0.00"},
        {"btnVentasDia", "DemoIngresoCfdi40VentasDiarias.xml", "13340.00",
         "InformacionGlobal@Año=2022;Concepto#3;Traslado#4;Concepto@Importe=500.00;Traslado@Importe=1840.00;Receptor@Rfc=XAXX010101000"},
        {"btnPublicoGeneral", "DemoIngresoCfdi40PublicoGeneral.xml", "7000.00",
         "Concepto#1;Traslado#2;Traslado@Importe=965.52;Receptor@Nombre=PONER CUALQUIER NOMBRE AQUI"}}

    ''' <summary>
    ''' Runs once per Buttons row. Each FormDriver works in its own temporary folder, so the XML and
    ''' timbres.txt of one row never reach another.
    ''' </summary>
    <Theory, MemberData(NameOf(Buttons))>
    Public Sub ButtonWritesItsSealedAndStampedXml(button As String, file As String, total As String, holds As String)
        Using form As New FormDriver
            Dim boxes = form.Click(button)
            ' A successful click shows exactly 21 boxes, captioned GetValue [1] to [21] in order,
            ' so an error box fails here before any XML is read.
            Assert.Equal(Enumerable.Range(1, 21).Select(Function(i) $"GetValue [{i}]"), boxes.Select(Function(b) b.Caption))
            Dim doc As New XmlDocument
            doc.Load(file)
            ' named matches on local-name(), so any namespace prefix fits without a namespace
            ' manager. The name goes into the XPath as is, so it must be a plain word.
            Dim root = doc.DocumentElement, named = Function(n As String) doc.SelectNodes($"//*[local-name()='{n}']").Cast(Of XmlElement)
            Assert.Equal({"cfdi:Comprobante", "4.0", total, "EKU9003173C9"}, {root.Name, root.GetAttribute("Version"), root.GetAttribute("Total"), named("Emisor").First.GetAttribute("Rfc")})
            For Each check In holds.Split(";"c)
                ' "Pago@Monto=11600.00" gives group 1 Pago, 3 Monto and 4 11600.00, while "Pago#2"
                ' gives 1 Pago and 2 the count 2. Names such as Antigüedad and Año match \w, which
                ' in .NET covers Unicode letters.
                Dim m = Regex.Match(check, "^(\w+)(?:#(\d+)|@(\w+)=(.*))$")
                If m.Groups(2).Success Then
                    Assert.True(named(m.Groups(1).Value).Count = CInt(m.Groups(2).Value), check)
                Else
                    ' Passes when any one element of that name has the value; the others may
                    ' differ.
                    Assert.True(named(m.Groups(1).Value).Any(Function(e) e.GetAttribute(m.Groups(3).Value) = m.Groups(4).Value), check)
                End If
            Next
            Dim tfd = named("TimbreFiscalDigital").Single
            ' boxes(0), boxes(19) and boxes(20) are GetValue 1, 20 and 21. The XML text is parsed
            ' before comparing, so its declaration and whitespace formatting do not count.
            Assert.Equal({tfd.GetAttribute("UUID"), file, root.OuterXml}, {boxes(0).Text, boxes(19).Text, LoadXml(boxes(20).Text).DocumentElement.OuterXml})
            ' The ledger line is UUID|emisor Rfc|receptor Rfc|Total|Vigente, the format that
            ' ServiceTests writes by hand.
            Assert.Contains($"{tfd.GetAttribute("UUID")}|EKU9003173C9|{named("Receptor").First.GetAttribute("Rfc")}|{total}|Vigente", IO.File.ReadAllLines("timbres.txt"))

            ' The Sello verifies against the certificate: the cadena original of attribute values.
            Dim cert As New X509Certificate2("CSD_EKU9003173C9.cer")
            ' Certificado must be the Base64 of the certificate's DER bytes.
            Assert.Equal(Convert.ToBase64String(cert.RawData), root.GetAttribute("Certificado"))
            Dim values As New List(Of String)
            Collect(root, root, values)
            ' For values 4.0, A and 7000.00 this gives "||4.0|A|7000.00||".
            Dim cadena = "||" & String.Join("|", values) & "||"
            Assert.Equal(cadena, boxes(7).Text)
            ' The Sello is an RSA PKCS#1 v1.5 signature over the SHA-256 of the cadena's UTF-8
            ' bytes, checked with the public key of the .cer file.
            Assert.True(cert.GetRSAPublicKey().VerifyData(Text.Encoding.UTF8.GetBytes(cadena), Convert.FromBase64String(root.GetAttribute("Sello")), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1))
        End Using
    End Sub

    <Fact>
    Public Sub WithoutTheKeyAClickShowsTheFieldAndTheMessage()
        Using form As New FormDriver
            ' FormDriver has just copied the CSD pair in, so only the key is missing for this
            ' click.
            IO.File.Delete("CSD_EKU9003173C9.key")
            ' Single fails unless the click shows exactly one box.
            Dim box = form.Click("btnGeneraCFDI40").Single
            Assert.Equal("LlavePrivada", box.Caption)
            Assert.StartsWith("Error en el CFDI: ", box.Text)
            Assert.Contains("CSD_EKU9003173C9.key", box.Text)
            Assert.False(IO.File.Exists("demoIngresoCFDI40.xml"))
        End Using
    End Sub

    Private Shared Function LoadXml(text As String) As XmlDocument
        Dim doc As New XmlDocument
        ' Malformed text throws XmlException, which fails the test.
        doc.LoadXml(text)
        Return doc
    End Function

    ' Attribute values in document order, leaving out namespace declarations, the comprobante's
    ' Sello and Certificado, and the timbre.
    Private Shared Sub Collect(e As XmlElement, root As XmlElement, values As List(Of String))
        ' Returning here skips the timbre's attributes and all its children.
        If e.LocalName = "TimbreFiscalDigital" Then Return
        For Each a As XmlAttribute In e.Attributes
            ' Prefixed declarations such as xmlns:cfdi and xsi attributes such as schemaLocation
            ' are skipped. Sello and Certificado are skipped only on the root, since the cadena is
            ' what Sello signs.
            If a.Prefix = "xmlns" OrElse a.Prefix = "xsi" OrElse (e Is root AndAlso (a.Name = "Sello" OrElse a.Name = "Certificado")) Then Continue For
            ' Trims and collapses runs of whitespace, so " A  B " becomes "A B".
            values.Add(Regex.Replace(a.Value.Trim(), "\s+", " "))
        Next
        ' Only element children are walked, in document order, so text and comments add nothing.
        For Each c In e.ChildNodes.OfType(Of XmlElement)
            Collect(c, root, values)
        Next
    End Sub
End Class
