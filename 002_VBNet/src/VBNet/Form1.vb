Imports System.Runtime.InteropServices

Namespace VBNet
''' <summary>
''' A form whose eleven click handlers each run one library demo. Seven of them build a document
''' through an IntPtr handle, fill it in a fixed order, process it with the certificate and key
''' files, show the results and free the handle. The other four make a single call that returns an
''' integer code and writes INI and log files, which the handler then reads back and shows. The
''' handlers share no fields, so clicks in any order give the same output files.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' Builds and stamps an income invoice ("I") that lists related documents in two groups. The
    ''' handle carries the document through every call: related UUIDs, comprobante totals, emisor,
    ''' receptor, one taxed concept, then the tax summary. VirtualXML_ProcesaDocumento then signs it
    ''' with the certificate and key files and writes demoIngresoCFDI40.xml. The handler shows the
    ''' result values, or the error field and message, and then frees the handle.
    ''' </summary>
    Private Sub btnGeneraCFDI40_Click(sender As Object, e As EventArgs) Handles btnGeneraCFDI40.Click
        ' Nothing on an IntPtr gives IntPtr.Zero, so the variable holds no handle until
        ' VirtualXML_NewWithLog returns one.
        Dim vxml As IntPtr = Nothing
        ' Holds the integer from ProcesaDocumento. Only the test against zero is used to pick the
        ' result branch.
        Dim exitCode As Integer = 0

        ' Each button creates its own handle and log file and frees the handle at the end, so
        ' clicks share no builder state.
        vxml = VirtualXML_NewWithLog("4.0", "demoIngresoCFDI40.log")
        ' Comes right after the handle is created and before any content call. Every later call
        ' takes the same vxml as its first argument, so they all add to this one document.
        VirtualXML_SetVirtualPACInfo(vxml, "demo_dallanex", "demo")

        ' The type code is followed by exactly ten UUID slots, and unused slots are passed as
        ' empty strings. Three UUIDs plus seven blanks here, and one plus nine in the 02 group,
        ' keep the count at ten.
        VirtualXML_AddCfdiRelacionados_cfdi40(vxml, "01", "01000000-0000-0000-0000-000000000001",
                                                       "01000000-0000-0000-0000-000000000002",
                                                       "01000000-0000-0000-0000-000000000003",
                                                       "", "", "", "", "", "", "")
        ' Sits directly after the 01 group and shares that group's UUID prefix. The 02 pair below
        ' follows the same order.
        VirtualXML_AddCfdiRelacionado_cfdi40(vxml, "01000000-0000-0000-0000-111111111111")

        ' Second related group, type code "02". One UUID fills the first slot and the nine empty
        ' strings make up the fixed count of ten.
        VirtualXML_AddCfdiRelacionados_cfdi40(vxml, "02", "02000000-0000-0000-0000-000000000001",
                                                           "", "", "", "", "", "", "", "", "")
        ' The single UUID that follows the 02 group uses the 02 prefix, the same way the call
        ' after the 01 group uses the 01 prefix.
        VirtualXML_AddCfdiRelacionado_cfdi40(vxml, "02000000-0000-0000-0000-222222222222")

        ' Totals worked through: 6034.48 × 0.16 = 965.5168, rounded to 965.52, and 6034.48 +
        ' 965.52 = 7000.00. The subtotal and total here must move together with the concept and
        ' the tax summary below.
        VirtualXML_SetComprobanteInfo_cfdi40(vxml, "CJZ", "7303", "%cb_date", "99", "CREDITO", "6034.48", "0.00", "MXN", "1", "7000.00", "I", "PPD", "07270", "", "01")

        ' The emisor RFC EKU9003173C9 is the same text that names the .cer and .key files passed
        ' to ProcesaDocumento, so emisor and signing files stay paired. Change both together.
        VirtualXML_SetEmisorInfo_cfdi40(vxml, "EKU9003173C9", "ESCUELA KEMPER URGATE", "601", "")

        ' All arguments are strings, codes included. The fifth to seventh values here (G03, 53050,
        ' 601) differ from the other demos, which pass CP01, CN01 or S01 in the fifth place.
        VirtualXML_SetReceptorInfo_cfdi40(vxml, "CTE940531F58", "EMPRESA DEMO EJEMPLO", "", "", "G03", "53050", "601")

        ' Quantity 1.000 times unit value 6034.48 gives the amount 6034.48, which is the
        ' comprobante subtotal. The final "02" is the value used on every concept in this form
        ' that is followed by tax calls; the untaxed concepts pass "01".
        VirtualXML_AddConcepto_cfdi40(vxml, "43211500", "EQU-0025", "1.000", "H87", "Computadora", "COMPUTADORA HP PORTATIL", "6034.48", "6034.48", "0.00", "02")
        ' Attaches a transferred tax to the concept just added: base 6034.48, the concept amount,
        ' at 0.160000, giving 965.52. It must follow its AddConcepto call and come before the next
        ' one.
        VirtualXML_AddConceptoTraslado_cfdi40(vxml, "6034.48", "002", "Tasa", "0.160000", "965.52")

        ' The summary repeats the single concept's tax: 965.52 on a base of 6034.48 at 0.160000.
        ' It must equal the sum of the concept-level taxes.
        VirtualXML_SetImpuestosInfo_cfdi40(vxml, "965.52", "")
        ' The summary transfer takes its arguments in a different order from the concept-level
        ' call: code, type, rate, amount, and base last. Here that is 965.52 on a base of 6034.48.
        VirtualXML_AddTraslado_cfdi40(vxml, "002", "Tasa", "0.160000", "965.52", "6034.48")

        ' Procesar documento CFDI
        exitCode = VirtualXML_ProcesaDocumento(vxml, "CSD_EKU9003173C9.cer", "CSD_EKU9003173C9.key", "12345678a", "demoIngresoCFDI40.xml")
        ' Zero means the document was processed. Any other code leaves the failing field name in
        ' value 1 and the message in value 2, which the Else branch reads.
        If (exitCode = 0) Then

            ' Shows result values 1 through 21, one message box each.
            For index As Integer = 1 To 21
                ' PtrToStringUni copies the UTF-16 text into a managed string, so value stays
                ' usable after the handle is freed.
                Dim value = Marshal.PtrToStringUni(VirtualXML_GetValue(vxml, index))
                ' MessageBox.Show is modal, so the 21 values appear one after another and the
                ' handler stops at each until the box is closed.
                MessageBox.Show(value, $"GetValue [{index}]", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Next
        Else

            ' Value 1 becomes the dialog caption in the error branch, so the field name shows in
            ' the title bar.
            Dim campo = Marshal.PtrToStringUni(VirtualXML_GetValue(vxml, 1))
            ' Value 2 holds the message that is placed after the fixed "Error en el CFDI:" prefix.
            Dim value = Marshal.PtrToStringUni(VirtualXML_GetValue(vxml, 2))
            ' Only values 1 and 2 are read on failure. The other indexes are not shown in this
            ' branch.
            MessageBox.Show($"Error en el CFDI: {value}", campo, MessageBoxButtons.OK, MessageBoxIcon.Error)

        End If

        ' Every GetValue read is copied into a managed string before this call, and the handle is
        ' not used afterwards. Keep any new reads above it.
        VirtualXML_Free(vxml)

    End Sub

    ''' <summary>
    ''' Builds a payment receipt (type "P") with the Pagos20 complement. After the zero-value
    ''' comprobante, emisor, receptor and one concept, SetPagos20 sets the grand totals. Each
    ''' payment is then added as a group of four calls in a fixed order: AddPago, its related
    ''' document, that document's tax, then the payment-level tax. The next AddPago begins a new
    ''' group, so each call depends on the calls just before it.
    ''' </summary>
    Private Sub btnGeneraPagos20_Click(sender As Object, e As EventArgs) Handles btnGeneraPagos20.Click
        ' Starts as IntPtr.Zero and is replaced by the handle from VirtualXML_NewWithLog.
        Dim vxml As IntPtr = Nothing
        ' Receives the ProcesaDocumento result, which selects between the results loop and the
        ' error dialog.
        Dim exitCode As Integer = 0

        ' Version "4.0" is the same in every builder demo. Each demo passes its own log name, so
        ' runs of different buttons don't share a log file.
        vxml = VirtualXML_NewWithLog("4.0", "demoPagos20CFDI40.log")
        ' Set before the comprobante data, as in every handle-based demo.
        VirtualXML_SetVirtualPACInfo(vxml, "demo_dallanex", "demo")

        ' Payment-type document: the amounts here are 0 and the currency is XXX. The money is
        ' carried in the Pagos20 nodes below.
        VirtualXML_SetComprobanteInfo_cfdi40(vxml,
              "",
              "12629",
              "%cb_date",
              "",
              "",
              "0",
              "",
              "XXX",
              "",
              "0",
              "P",
              "",
              "72150",
              "",
              "01")

        ' Same emisor as the other demos, which keeps it matching the CSD_EKU9003173C9 signing
        ' files.
        VirtualXML_SetEmisorInfo_cfdi40(vxml, "EKU9003173C9", "ESCUELA KEMPER URGATE", "601", "")

        ' Same receptor RFC and name as the first income invoice, but with CP01 in the fifth place
        ' where that invoice passes G03.
        VirtualXML_SetReceptorInfo_cfdi40(vxml, "CTE940531F58", "EMPRESA DEMO EJEMPLO", "", "", "CP01", "53050", "601")


        ' The single concept has quantity 1 and zero value, in keeping with the zero totals above.
        VirtualXML_AddConcepto_cfdi40(vxml,
             "84111506",
             "",
             "1",
             "ACT",
             "",
             "Pago",
             "0",
             "0",
             "",
             "01")

        ' Payment totals worked through: base 8620.69 + 10000.00 = 18620.69 and tax 1379.31 +
        ' 1600.00 = 2979.31. Then 18620.69 + 2979.31 = 21600.00, which also equals the two payment
        ' amounts, 10000.00 + 11600.00. Changing any payment below means recomputing all three
        ' figures here.
        VirtualXML_SetPagos20(vxml, "",
              "",
              "",
              "18620.69",
              "2979.31",
              "",
              "",
              "",
              "",
              "",
              "21600.00")

        ' This first payment of 10000.00 splits into a base of 8620.69 and a 16% tax of 1379.31
        ' (8620.69 × 0.16 = 1379.3104, rounded). 8620.69 + 1379.31 = 10000.00.
        VirtualXML_Pagos20AddPago(vxml,
                "2022-01-10T01:01:01",
                "03",
                "MXN",
                "1",
                "10000.00",
                "0000842",
                "",
                "",
                "",
                "",
                "",
                "",
                "",
                "",
                "")

        ' Previous balance, amount paid and remaining balance must agree: 15000.00 − 10000.00 =
        ' 5000.00. The 10000.00 paid matches the amount of the payment just added.
        VirtualXML_Pagos20AddPagoDoctoRelacionado(vxml,
                                                      "8ADC78F8-4444-4444-4444-121212121212",
                                                      "Serie",
                                                      "0001",
                                                      "MXN",
                                                      "1",
                                                      "1",
                                                      "15000.00",
                                                      "10000.00",
                                                      "5000.00",
                                                      "02")

        ' Repeats the base 8620.69 and tax 1379.31 of the first payment at document level. It
        ' follows the document it belongs to, and the payment-level call below carries the same
        ' figures.
        VirtualXML_Pagos20AddPagoDoctoRelacionadoTrasladoDR(vxml,
                                                                "8620.69",
                                                                "002",
                                                                "Tasa",
                                                                "0.160000",
                                                                "1379.31")

        ' Payment-level tax for the first payment, with the same 8620.69 base and 1379.31 tax as
        ' the document-level call above. It closes the first group before the second AddPago.
        VirtualXML_Pagos20AddPagoImpuestosPTrasladoP(vxml,
                                                         "8620.69",
                                                         "002",
                                                         "Tasa",
                                                         "0.160000",
                                                         "1379.31")


        ' Second payment: a 10000.00 base plus 1600.00 tax (10000.00 × 0.16) gives 11600.00.
        VirtualXML_Pagos20AddPago(vxml,
                "2022-01-01T10:01:01",
                "03",
                "MXN",
                "1",
                "11600.00",
                "0000843",
                "",
                "",
                "",
                "",
                "",
                "",
                "",
                "",
                 "")

        ' This document is paid in full: 11600.00 − 11600.00 = 0.00 remaining.
        VirtualXML_Pagos20AddPagoDoctoRelacionado(vxml, "8ADC78F8-4AB4-44FC-34AD-121212121212",
                                                              "Serie",
                                                              "00002",
                                                              "MXN",
                                                              "1",
                                                              "1",
                                                              "11600.00",
                                                              "11600.00",
                                                              "0.00",
                                                              "02")

        ' Same 10000.00 base and 1600.00 tax as the payment-level call below; both follow the
        ' second payment they describe.
        VirtualXML_Pagos20AddPagoDoctoRelacionadoTrasladoDR(vxml,
                                                                "10000.00",
                                                                "002",
                                                                "Tasa",
                                                                "0.160000",
                                                                "1600.00")

        ' Payment-level tax for the second payment. 1379.31 + 1600.00 = 2979.31 and 8620.69 +
        ' 10000.00 = 18620.69, the two sums passed to SetPagos20.
        VirtualXML_Pagos20AddPagoImpuestosPTrasladoP(vxml,
                                                            "10000.00",
                                                            "002",
                                                            "Tasa",
                                                            "0.160000",
                                                            "1600.00")

        ' Procesar documento CFDI
        exitCode = VirtualXML_ProcesaDocumento(vxml, "CSD_EKU9003173C9.cer", "CSD_EKU9003173C9.key", "12345678a", "demoPagos20CFDI40.xml")
        ' Zero selects the results loop, and any other code selects the two-value error display.
        If (exitCode = 0) Then

            ' Same fixed range 1 to 21 as in every builder handler.
            For index As Integer = 1 To 21
                ' The string is copied before VirtualXML_Free runs at the end of the handler.
                Dim value = Marshal.PtrToStringUni(VirtualXML_GetValue(vxml, index))
                ' Each value gets its own modal box, titled with its index.
                MessageBox.Show(value, $"GetValue [{index}]", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Next
        Else

            ' Value 1 gives the field that the caption shows.
            Dim campo = Marshal.PtrToStringUni(VirtualXML_GetValue(vxml, 1))
            ' Value 2 gives the text that follows the error prefix.
            Dim value = Marshal.PtrToStringUni(VirtualXML_GetValue(vxml, 2))
            ' Shows the failure in a single dialog with the error icon.
            MessageBox.Show($"Error en el CFDI: {value}", campo, MessageBoxButtons.OK, MessageBoxIcon.Error)

        End If

        ' Runs after either branch, so both the success reads and the error reads happen while the
        ' handle is still valid.
        VirtualXML_Free(vxml)

    End Sub


    ''' <summary>
    ''' Builds a transfer document (type "T") with the CartaPorte20 complement. After the
    ''' comprobante, emisor and receptor come two zero-value concepts. SetCartaPorte20 then opens
    ''' the complement, and three locations follow. SetMercancias comes next, then two goods, each
    ''' followed at once by its CantidadTransporta. The vehicle data and three transport figures
    ''' close the complement. Because CantidadTransporta refers back to location IDs, the locations
    ''' must be added before the goods.
    ''' </summary>
    Private Sub btnGeneraCartaPorte20_Click(sender As Object, e As EventArgs) Handles btnGeneraCartaPorte20.Click
        ' IntPtr.Zero until the handle is created.
        Dim vxml As IntPtr = Nothing
        ' Receives the code from ProcesaDocumento.
        Dim exitCode As Integer = 0
        ' Own log file for this demo, separate from the Carta Porte income demo.
        vxml = VirtualXML_NewWithLog("4.0", "DemoCfdi40TrasladoCartaPorte20.log")
        ' PAC settings go first, as in the other builders.
        VirtualXML_SetVirtualPACInfo(vxml, "demo_dallanex", "demo")

        ' Transfer-type document: total 0 and currency XXX, and the concepts below carry zero
        ' value. The receptor is the emisor's own RFC.
        VirtualXML_SetComprobanteInfo_cfdi40(vxml,
               "CP",
               "001",
               "%cb_date",
               "",
               "",
               "0",
               "",
               "XXX",
               "",
               "0",
               "T",
               "",
               "02760",
               "",
               "01")

        ' The emisor RFC here is also the receptor RFC below and the RFC on the origin location.
        VirtualXML_SetEmisorInfo_cfdi40(vxml, "EKU9003173C9", "ESCUELA KEMPER URGATE", "601", "")

        ' S01 and postal code 26015 fill the fifth and sixth places, where the first income
        ' invoice passes G03 and 53050.
        VirtualXML_SetReceptorInfo_cfdi40(vxml,
               "EKU9003173C9",
               "ESCUELA KEMPER URGATE",
               "",
               "",
               "S01",
               "26015",
               "601")

        ' Quantity 1 at value 0 gives amount 0. The final "01" means no tax call follows, matching
        ' the zero total.
        VirtualXML_AddConcepto_cfdi40(vxml,
               "12164502",
               "1158D10887",
               "1",
               "H87",
               "Pza",
               "Articulo 1",
               "0",
               "0",
               "",
               "01")
        ' Quantity 330 at value 0 still gives 330 × 0 = 0, so the total stays 0.
        VirtualXML_AddConcepto_cfdi40(vxml,
               "12164502",
               "1158D10887",
               "330",
               "H87",
               "Pza",
               "Articulo 2",
               "0",
               "0",
               "",
               "01")

        ' Opens the complement. Every location, goods and figure call below comes after it, and
        ' both Carta Porte demos pass the same five values.
        VirtualXML_SetCartaPorte20(vxml, "No", "", "", "", "2")

        ' The IDs OR101010, DE202020 and DE202021 given to these locations are what
        ' CantidadTransporta refers to below. Renaming one means renaming it there too.
        VirtualXML_CartaPorte20AddUbicacion(vxml,
               "Origen",
               "OR101010",
               "EKU9003173C9",
               "", "", "", "", "", "",
               "2021-11-01T00:00:00",
               "", "",
               "calle origen 1",
               "211", "", "0347", "23", "", "004",
               "COA",
               "MEX",
               "25350")

        ' First destination, DE202020. The location times step one hour apart: origin at 00:00,
        ' this destination at 01:00 and the next at 02:00.
        VirtualXML_CartaPorte20AddUbicacion(vxml,
                        "Destino",
                        "DE202020",
                        "AAA010101AAA",
                        "",
                        "",
                        "",
                        "",
                        "",
                        "",
                        "2021-11-01T01:00:00",
                        "",
                        "1",
                        "calle destino 1",
                        "214",
                        "",
                        "0347",
                        "23",
                        "entre av. lazaro cardenas y calle 32",
                        "004",
                        "COA",
                        "MEX",
                        "25350")

        ' Second destination, DE202021, with the last of the three times. Mercancia 2 is moved
        ' here.
        VirtualXML_CartaPorte20AddUbicacion(vxml,
                       "Destino",
                       "DE202021",
                       "AAA010101AAA",
                       "",
                       "",
                       "",
                       "",
                       "",
                       "",
                       "2021-11-01T02:00:00",
                       "",
                       "1",
                       "calle destino 2",
                       "125",
                       "",
                       "0347",
                       "23",
                       "Zorro Abarrotero",
                       "004",
                       "COA",
                       "MEX",
                       "25350")

        ' The first value, 2.0, equals 1.0 + 1.0 from the fourth argument of the two AddMercancia
        ' calls. The fourth value, "2", equals the number of goods added below.
        VirtualXML_CartaPorte20SetMercancias(vxml, "2.0", "XBX", "", "2", "")

        ' First good. Its CantidadTransporta call comes right after it, so the movement attaches
        ' to this item before the second good is added.
        VirtualXML_CartaPorte20AddMercancia(vxml,
                      "11121900",
                      "",
                      "Mercancia 1",
                      "1.0",
                      "XBX",
                      "",
                      "",
                      "Sí",
                      "1266",
                      "4H2",
                      "",
                      "1.0",
                      "",
                      "",
                      "",
                      "",
                      "",
                      "",
                      "",
                      "",
                      "")
        ' Moves this item from OR101010 to DE202020. Both IDs must exist among the locations added
        ' above.
        VirtualXML_CartaPorte20AddMercanciaCantidadTransporta(vxml,
                                         "1",
                                         "OR101010",
                                         "DE202020",
                                         "")

        ' Second good, the same as the first except for its description. It is added only after
        ' the first good's CantidadTransporta call.
        VirtualXML_CartaPorte20AddMercancia(vxml,
                      "11121900",
                      "",
                      "Mercancia 2",
                      "1.0",
                      "XBX",
                      "",
                      "",
                      "Sí",
                      "1266",
                      "4H2",
                      "",
                      "1.0",
                      "",
                      "",
                      "",
                      "",
                      "",
                      "",
                      "",
                      "",
                      "")
        ' The second item goes from OR101010 to DE202021, the second destination.
        VirtualXML_CartaPorte20AddMercanciaCantidadTransporta(vxml,
                                     "1",
                                     "OR101010",
                                     "DE202021",
                                     "")

        ' Vehicle, permit and insurance data, set once for the whole shipment after both goods and
        ' before the transport figures.
        VirtualXML_CartaPorte20SetMercanciasAutotransporte(vxml,
                     "TPAF01",
                      "NumPermisoSCT",
                      "VL",
                      "PLAC892",
                      "2009",
                      "Seguros Atlas",
                      "123456789",
                      "GNP Seguros",
                      "123456789",
                      "ABA Seguros",
                      "",
                      "",
                      "CTR003",
                      "PAX1234",
                      "",
                      "")

        ' Type 01 figure. It is the only one with a value in the third place and both a name and a
        ' reference text.
        VirtualXML_CartaPorte20AddFiguraTransporteTiposFigura(vxml,
                                                               "01",
                                                               "PEMJ420113SG1",
                                                               "a234567890",
                                                               "Perez Gomez Juan",
                                                               "",
                                                               "",
                                                               "",
                                                               "Calle Uno",
                                                               "423",
                                                               "",
                                                               "0347",
                                                               "23",
                                                               "Atras del estadio",
                                                               "004",
                                                               "COA",
                                                               "MEX",
                                                               "25350")

        ' Type 02 figure, with PT01 given inline. The PT02 call after it adds a second code.
        VirtualXML_CartaPorte20AddFiguraTransporteTiposFigura(vxml,
                                                               "02",
                                                               "PEMJ420113SG1",
                                                               "",
                                                               "Lopez Ruiz Pedro",
                                                               "",
                                                               "",
                                                               "PT01",
                                                               "Calle Dos",
                                                               "523",
                                                               "",
                                                               "0347",
                                                               "23",
                                                               "",
                                                               "004",
                                                               "COA",
                                                               "MEX",
                                                               "25350")

        ' Comes directly after the type 02 figure, the only figure that already lists a transport
        ' part code (PT01).
        VirtualXML_CartaPorte20AddFiguraTransporteTiposFiguraPartesTransporte(vxml, "PT02")

        ' Type 04 figure with no name. All three figures use the same RFC and the same address
        ' codes.
        VirtualXML_CartaPorte20AddFiguraTransporteTiposFigura(vxml,
                                                               "04",
                                                               "PEMJ420113SG1",
                                                               "",
                                                               "",
                                                               "",
                                                               "",
                                                               "",
                                                               "Otra calle de prueba",
                                                               "45",
                                                               "",
                                                               "0347",
                                                               "23",
                                                               "",
                                                               "004",
                                                               "COA",
                                                               "MEX",
                                                               "25350")

        ' Writes DemoCfdi40TrasladoCartaPorte20.xml using the same certificate, key and password
        ' as the other builders.
        exitCode = VirtualXML_ProcesaDocumento(vxml, "CSD_EKU9003173C9.cer", "CSD_EKU9003173C9.key", "12345678a", "DemoCfdi40TrasladoCartaPorte20.xml")
        ' Zero leads to the 21-value loop. Anything else leads to the field and message display.
        If (exitCode = 0) Then

            ' Shows indexes 1 through 21.
            For index As Integer = 1 To 21
                ' Copies each value into a managed string before the handle is freed.
                Dim value = Marshal.PtrToStringUni(VirtualXML_GetValue(vxml, index))
                ' One modal box per index.
                MessageBox.Show(value, $"GetValue [{index}]", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Next
        Else

            ' The field name, used as the caption.
            Dim campo = Marshal.PtrToStringUni(VirtualXML_GetValue(vxml, 1))
            ' The message text.
            Dim value = Marshal.PtrToStringUni(VirtualXML_GetValue(vxml, 2))
            ' Single error dialog for this demo.
            MessageBox.Show($"Error en el CFDI: {value}", campo, MessageBoxButtons.OK, MessageBoxIcon.Error)

        End If

        ' Frees the handle after either branch has finished reading.
        VirtualXML_Free(vxml)


    End Sub

    ''' <summary>
    ''' Requests the cancellation of one UUID with a single call and no document handle, so nothing
    ''' needs freeing. The integer code selects one of four messages, and the INI results file is
    ''' then shown if it exists.
    ''' </summary>
    Private Sub btnCancelaCFDI2022_Click(sender As Object, e As EventArgs) Handles btnCancelaCFDI2022.Click
        ' Passed as the last argument. Despite the variable name it is a .log file, and this
        ' handler never reads it back.
        Dim strOutputFilename As String = "CancelaCFDI2022.log"
        ' The INI file the call writes. It is the only output shown after the code is classified.
        Dim strOutputIniFilename As String = "CancelaCFDI2022.ini"
        ' Takes the emisor RFC, a "02" code, the UUID, an empty fifth value, the certificate, key
        ' and password, and "DEMO", then the INI and log names. Relative names resolve against the
        ' current working directory.
        Dim intExitCode = VirtualXML_CancelaCFDI2022("demo_dallanex", "EKU9003173C9", "02", "00000000-48f6-45ed-9e96-69afb8adeae0", "", "CSD_EKU9003173C9.cer", "CSD_EKU9003173C9.key", "12345678a", "DEMO", strOutputIniFilename, strOutputFilename)
        ' 201 (request received) and 202 (already cancelled) are both treated as success. 205
        ' means the UUID does not exist, and every other code points to the results file.
        Select Case intExitCode
            ' Request accepted.
            Case 201
                MessageBox.Show($"ExitCode: {intExitCode}{System.Environment.NewLine}Solicitud de cancelacion recibida exitosamente.", "Success", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Treated like 201, with the same Success caption and information icon.
            Case 202
                MessageBox.Show($"ExitCode: {intExitCode}{System.Environment.NewLine}UUID Previamente Cancelado.", "Success", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Only this code gets the "No Cancelable" caption.
            Case 205
                MessageBox.Show($"ExitCode: {intExitCode}{System.Environment.NewLine}Error, El UUID no existe", "No Cancelable", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Catches every code other than 201, 202 and 205, including zero and negative values.
            Case Else
                MessageBox.Show($"ExitCode: {intExitCode}{System.Environment.NewLine}Error, consulte el archivo de resultados para mayor informacion", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Select
        ' The results file is shown whenever it exists, whatever the exit code. It is read with
        ' the same relative name that was passed to the call.
        If (System.IO.File.Exists(strOutputIniFilename)) Then
            ' ReadAllText loads the whole INI into one string, so its full text appears in one
            ' dialog.
            MessageBox.Show(System.IO.File.ReadAllText(strOutputIniFilename), "Archivo de Resultados", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' Queries the status of one invoice by emisor RFC, receptor RFC, total and UUID, with no
    ''' handle. Each code from -3 to 2 has its own message and any other value gets a fallback,
    ''' after which the results INI is shown if present.
    ''' </summary>
    Private Sub btnGetStatusCFDI_Click(sender As Object, e As EventArgs) Handles btnGetStatusCFDI.Click
        ' Passed as the log argument and not read back here.
        Dim strLogFilename As String = "log.txt"
        ' Passed as the output argument and read back after the code is handled.
        Dim strOutputFilename As String = "resultados.ini"

        ' The total is passed as the string "5000.00". The last argument is empty.
        Dim intExitCode = VirtualXML_GetStatusCFDI("demo_dallanex", "AAA010101AAA", "VEME800513DU2", "5000.00", "D3DB77B4-C328-4B13-8162-1C0142C73213", strOutputFilename, strLogFilename, "")
        ' Negative codes mean process error, not found, or cancelled. 0 to 2 mean a valid invoice
        ' with cancellation in progress, not cancellable, or cancellable.
        Select Case intExitCode
            ' -3 is the only code treated as a process failure.
            Case -3
                MessageBox.Show($"ExitCode: {intExitCode}{System.Environment.NewLine}Error en el proceso.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' -2 uses the warning icon rather than the error icon.
            Case -2
                MessageBox.Show($"ExitCode: {intExitCode}{System.Environment.NewLine}CFDI No encontrado", "NotFounded", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' -1: cancelled.
            Case -1
                MessageBox.Show($"ExitCode: {intExitCode}{System.Environment.NewLine}CFDI Cancelado (Con o sin aceptacion)", "Cancelado", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' 0: still valid, with cancellation in progress.
            Case 0
                MessageBox.Show($"ExitCode: {intExitCode}{System.Environment.NewLine}CFDI Vigente, Cancelacion en Proceso (Con o sin aceptacion)", "Cancelacion en Proceso", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' 1: valid but not cancellable.
            Case 1
                MessageBox.Show($"ExitCode: {intExitCode}{System.Environment.NewLine}CFDI Vigente No Cancelable", "No Cancelable", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' 2: valid and cancellable.
            Case 2
                MessageBox.Show($"ExitCode: {intExitCode}{System.Environment.NewLine}CFDI Vigente Cancelable (Con o sin aceptacion)", "Cancelable", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Any value outside -3 to 2 lands here.
            Case Else
                MessageBox.Show($"ExitCode: {intExitCode}{System.Environment.NewLine}CFDI ??? valor inesperado", "Valor Inesperado", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Select
        ' Shown whenever the file exists, whatever the exit code. It uses the same relative name
        ' that was passed to the call.
        If (System.IO.File.Exists(strOutputFilename)) Then
            ' Shows the INI contents after the status message, whichever code came back.
            MessageBox.Show(System.IO.File.ReadAllText(strOutputFilename), "Archivo de Resultados", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' Despite the handler name, the code builds a payroll document of type "N" and logs to
    ''' DemoCfdi40Nomina12.log. After the comprobante, emisor, receptor and one concept, SetNomina12
    ''' opens the payroll complement, followed by its emisor and receptor. Each total-setting call
    ''' then comes before its detail lines: SetPercepciones before the four perceptions and
    ''' SetDeducciones before the five deductions. One other payment closes the group. The amounts
    ''' across these calls must reconcile, as the worked sums show.
    ''' </summary>
    Private Sub btnGeneraHonorarios_Click(sender As Object, e As EventArgs) Handles btnGeneraHonorarios.Click
        ' IntPtr.Zero until NewWithLog.
        Dim vxml As IntPtr = Nothing
        ' ProcesaDocumento result.
        Dim exitCode As Integer = 0
        ' The log and the XML written later share the DemoCfdi40Nomina12 name.
        vxml = VirtualXML_NewWithLog("4.0", "DemoCfdi40Nomina12.log")
        VirtualXML_SetVirtualPACInfo(vxml, "demo_dallanex", "demo")

        ' Payroll totals: 8628.40 in perceptions less a 2315.83 discount gives 6312.57. The same
        ' 8628.40 and 2315.83 appear in the concept and in SetNomina12.
        VirtualXML_SetComprobanteInfo_cfdi40(vxml,
                 "NOM",
                 "1234",
                 "%cb_date",
                 "",
                 "",
                 "8628.40",
                 "2315.83",
                 "MXN",
                 "",
                 "6312.57",
                 "N",
                 "PUE",
                 "07270",
                 "",
                 "01")

        ' Same emisor and signing pair as the other demos.
        VirtualXML_SetEmisorInfo_cfdi40(vxml,
                      "EKU9003173C9",
                      "ESCUELA KEMPER URGATE",
                      "601",
                      "")

        ' The receptor RFC and name appear again as the receptor of the Carta Porte income demo.
        VirtualXML_SetReceptorInfo_cfdi40(vxml,
                         "FOSM380609Q76",
                       "JOSE RAMIREZ TORRES",
                        "",
                       "",
                       "CN01",
                       "53050",
                       "605")

        ' Value and amount equal the perception total 8628.40, and the discount 2315.83 equals
        ' total deductions.
        VirtualXML_AddConcepto_cfdi40(vxml,
                                                            "84111505",
                                                            "",
                                                            "1",
                                                            "ACT",
                                                            "",
                                                            "Pago de nómina",
                                                            "8628.40",
                                                            "8628.40",
                                                            "2315.83",
                                                            "01")

        ' The period passed here runs 15 days when both end days are counted, which matches the
        ' "15" argument after it. 8628.40 and 2315.83 repeat the comprobante totals.
        VirtualXML_SetNomina12(vxml,
                                        "O",
                                        "2022-01-01",
                                        "2022-01-15",
                                        "2022-01-15",
                                        "15",
                                        "8628.40",
                                        "2315.83",
                                        "0.00")

        ' Only the second of the five values is filled. The other four are empty strings.
        VirtualXML_Nomina12SetEmisor(vxml,
                                            "",
                                            "20035",
                                            "",
                                            "",
                                            "")

        ' The start value matches the period start given to SetNomina12, and P15D is an ISO 8601
        ' duration of 15 days, in line with the "15" days there. The amounts 8302.95 and 546.00
        ' are not part of the perception or deduction sums.
        VirtualXML_Nomina12SetReceptor(vxml,
                                            "FOSM380609HDFLLR08",
                                            "01186258",
                                            "2022-01-01",
                                            "P15D",
                                            "01",
                                            "",
                                            "01",
                                            "02",
                                            "164",
                                            "UNIDAD DE APOYO ADMINISTRATIVA",
                                            "Director",
                                            "1",
                                            "04",
                                            "012",
                                            "2785594979",
                                            "8302.95",
                                            "546.00",
                                            "MEX")

        ' 5560.80 + 1581.15 + 1068.45 = 8210.40 taxed, plus 418.00 exempt from the DESPENSA line,
        ' gives the total of 8628.40.
        VirtualXML_Nomina12SetPercepciones(vxml,
                                                "8628.40",
                                                "0.00",
                                                "0.00",
                                                "8210.40",
                                                "418.00")

        ' The fifth value is the taxed part and the sixth the exempt part, which is how the
        ' 8210.40 taxed and 418.00 exempt totals are built. This line adds 5560.80 taxed.
        VirtualXML_Nomina12AddPercepcion(vxml,
                                                    "001",
                                                    "001",
                                                    "SUELDO BASE",
                                                    "5560.80",
                                                    "0.00",
                                                    "",
                                                    "",
                                                    "",
                                                    "",
                                                    "",
                                                    "")

        ' Adds 1581.15 taxed. The first two codes are both 002 here, as they are both 001 above.
        VirtualXML_Nomina12AddPercepcion(vxml,
                                                    "002",
                                                    "002",
                                                    "GRATIFICACION",
                                                    "1581.15",
                                                    "0.00",
                                                    "",
                                                    "",
                                                    "",
                                                    "",
                                                    "",
                                                    "")

        ' Adds 1068.45 taxed, and here the two codes differ (038 and 016). 5560.80 + 1581.15 +
        ' 1068.45 = 8210.40.
        VirtualXML_Nomina12AddPercepcion(vxml,
                                                    "038",
                                                    "016",
                                                    "COMPENSACION POR RETABULACION",
                                                    "1068.45",
                                                    "0.00",
                                                    "",
                                                    "",
                                                    "",
                                                    "",
                                                    "",
                                                    "")

        ' The only exempt line. 0.00 taxed and 418.00 exempt supply the exempt total.
        VirtualXML_Nomina12AddPercepcion(vxml,
                                                    "029",
                                                    "029",
                                                    "DESPENSA",
                                                    "0.00",
                                                    "418.00",
                                                    "",
                                                    "",
                                                    "",
                                                    "",
                                                    "",
                                                    "")

        ' 349.65 + 461.16 + 105.84 + 200.00 = 1116.65 in other deductions, and ISR is 1199.18.
        ' Together they make 1116.65 + 1199.18 = 2315.83, the discount on the comprobante.
        VirtualXML_Nomina12SetDeducciones(vxml,
                                                    "1116.65",
                                                    "1199.18")

        ' The first of three deductions that repeat codes 001/001. Each call adds a separate line,
        ' so the repeats are summed, not merged.
        VirtualXML_Nomina12AddDeduccion(vxml,
                                                    "001",
                                                    "001",
                                                    "CUOTAS DE SERVICIO DE SALUD",
                                                    "349.65")

        ' 349.65 + 461.16 = 810.81 so far in the 001 lines.
        VirtualXML_Nomina12AddDeduccion(vxml,
                                                    "001",
                                                    "001",
                                                         "CUOTAS AL SISTEMA SOLIDARIO DE REPARTO",
                                                    "461.16")
        ' 810.81 + 105.84 = 916.65 for the three 001 lines.
        VirtualXML_Nomina12AddDeduccion(vxml,
                                                    "001",
                                                    "001",
                                                         "CUOTAS AL SISTEMA DE CAPITALIZACION INDIVIDUAL",
                                                    "105.84")
        ' The only 002 line. Its 1199.18 is the second value passed to SetDeducciones, kept apart
        ' from the other deductions.
        VirtualXML_Nomina12AddDeduccion(vxml,
                                                    "002",
                                                   "002",
                                                   "ISR",
                                                   "1199.18")

        ' 916.65 + 200.00 = 1116.65, the first value passed to SetDeducciones.
        VirtualXML_Nomina12AddDeduccion(vxml,
                                                    "004",
                                                   "004",
                                                   "AHORRO VOLUNTARIO",
                                                   "200.00")

        ' This other payment carries 0.00 in its amount fields, so it leaves the totals above
        ' unchanged.
        VirtualXML_Nomina12AddOtroPago(vxml,
                                                    "002",
                                                         "CredSal",
                                                               "Credito al Salario",
                                                               "0.00",
                                                               "",
                                                               "",
                                                               "",
                                                               "0.00")

        ' Writes DemoCfdi40Nomina12.xml with the same certificate, key and password.
        exitCode = VirtualXML_ProcesaDocumento(vxml, "CSD_EKU9003173C9.cer", "CSD_EKU9003173C9.key", "12345678a", "DemoCfdi40Nomina12.xml")
        ' Zero shows the 21 values, and anything else shows the error.
        If (exitCode = 0) Then

            ' Same 1 to 21 loop as the other builders.
            For index As Integer = 1 To 21
                ' Copied before the handle is freed.
                Dim value = Marshal.PtrToStringUni(VirtualXML_GetValue(vxml, index))
                ' One modal box per value.
                MessageBox.Show(value, $"GetValue [{index}]", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Next
        Else

            ' Field name for the caption.
            Dim campo = Marshal.PtrToStringUni(VirtualXML_GetValue(vxml, 1))
            ' Message text.
            Dim value = Marshal.PtrToStringUni(VirtualXML_GetValue(vxml, 2))
            ' Single error dialog.
            MessageBox.Show($"Error en el CFDI: {value}", campo, MessageBoxButtons.OK, MessageBoxIcon.Error)

        End If

        ' Frees the handle once both branches are done with it.
        VirtualXML_Free(vxml)

    End Sub

    ''' <summary>
    ''' Builds an income freight invoice ("I", PUE) that also carries the CartaPorte20 complement.
    ''' The concept has one withholding and one transfer, which are summarised at document level
    ''' before the complement opens. The location, goods, vehicle and figure calls follow the same
    ''' order as the transfer demo, with different destination RFCs. The taxes must reconcile with
    ''' the comprobante total.
    ''' </summary>
    Private Sub btnGeneraCartaPorte20Ingreso_Click(sender As Object, e As EventArgs) Handles btnGeneraCartaPorte20Ingreso.Click
        ' IntPtr.Zero until the handle is created.
        Dim vxml As IntPtr = Nothing
        ' ProcesaDocumento result.
        Dim exitCode As Integer = 0
        ' Separate log from the transfer Carta Porte demo.
        vxml = VirtualXML_NewWithLog("4.0", "DemoCfdi40IngresoCartaPorte20.log")
        ' PAC settings before the document data.
        VirtualXML_SetVirtualPACInfo(vxml, "demo_dallanex", "demo")

        ' Freight totals: 25000.00 subtotal plus 16% transferred tax (4000.00) minus 4% withheld
        ' (1000.00) gives 28000.00.
        VirtualXML_SetComprobanteInfo_cfdi40(vxml,
                                                "CP2",
                                                "001",
                                                "%cb_date",
                                                "01",
                                                "",
                                                "25000.00",
                                                "",
                                                "MXN",
                                                "1",
                                                "28000.00",
                                                "I",
                                                "PUE",
                                                "06300",
                                                "",
                                                "01")

        ' Same emisor and signing pair.
        VirtualXML_SetEmisorInfo_cfdi40(vxml, "EKU9003173C9", "ESCUELA KEMPER URGATE", "601", "")

        ' The receptor RFC here is also used on the second destination, DE202021, below.
        VirtualXML_SetReceptorInfo_cfdi40(vxml, "FOSM380609Q76", "JOSE RAMIREZ TORRES", "", "", "G03", "53050", "612")

        ' Quantity 1 at 25000.00 gives the 25000.00 subtotal. The final "02" is followed by both a
        ' withholding and a transfer call.
        VirtualXML_AddConcepto_cfdi40(vxml,
                "78101500",
                "01",
                "1",
                "E48",
                "SERVICIO",
                "Flete de mercancias",
                "25000.00",
                "25000.00",
                "",
                "02")

        ' 25000.00 × 0.04 = 1000.00 withheld. This is the figure repeated in SetImpuestosInfo and
        ' AddRetencion below.
        VirtualXML_AddConceptoRetencion_cfdi40(vxml,
                                          "25000.00",
                                          "002",
                                          "Tasa",
                                          "0.040000",
                                          "1000.00")

        ' 25000.00 × 0.16 = 4000.00 transferred.
        VirtualXML_AddConceptoTraslado_cfdi40(vxml,
                                          "25000.00",
                                          "002",
                                          "Tasa",
                                          "0.160000",
                                          "4000.00")

        ' Transferred 4000.00 and withheld 1000.00 match the concept-level calls above. The
        ' withholding summary below carries only the tax code and amount.
        VirtualXML_SetImpuestosInfo_cfdi40(vxml, "4000.00", "1000.00")

        ' The 1000.00 here is what gets subtracted in 25000.00 + 4000.00 − 1000.00 = 28000.00.
        VirtualXML_AddRetencion_cfdi40(vxml, "002", "1000.00")

        ' Base last, as in the other summary transfers: 4000.00 on 25000.00 at 0.160000.
        VirtualXML_AddTraslado_cfdi40(vxml, "002", "Tasa", "0.160000", "4000.00", "25000.00")

        ' Complemento Carta Porte 2.0
        VirtualXML_SetCartaPorte20(vxml, "No", "", "", "", "2")

        ' Same location IDs as the transfer demo, and the CantidadTransporta calls below depend on
        ' them.
        VirtualXML_CartaPorte20AddUbicacion(vxml,
               "Origen",
               "OR101010",
               "EKU9003173C9",
               "", "", "", "", "", "",
               "2021-11-01T00:00:00",
               "", "",
               "calle origen 1",
               "211", "", "0347", "23", "", "004",
               "COA",
               "MEX",
               "25350")

        ' Unlike the transfer demo, this destination uses the receptor RFC of the first income
        ' invoice.
        VirtualXML_CartaPorte20AddUbicacion(vxml,
                        "Destino",
                        "DE202020",
                        "CTE940531F58",
                        "",
                        "",
                        "",
                        "",
                        "",
                        "",
                        "2021-11-01T01:00:00",
                        "",
                        "1",
                        "calle destino 1",
                        "214",
                        "",
                        "0347",
                        "23",
                        "entre av. lazaro cardenas y calle 32",
                        "004",
                        "COA",
                        "MEX",
                        "25350")

        ' The second destination uses this invoice's own receptor RFC.
        VirtualXML_CartaPorte20AddUbicacion(vxml,
                       "Destino",
                       "DE202021",
                       "FOSM380609Q76",
                       "",
                       "",
                       "",
                       "",
                       "",
                       "",
                       "2021-11-01T02:00:00",
                       "",
                       "1",
                       "calle destino 2",
                       "125",
                       "",
                       "0347",
                       "23",
                       "Zorro Abarrotero",
                       "004",
                       "COA",
                       "MEX",
                       "25350")

        ' Same values as the transfer demo: 2.0 = 1.0 + 1.0, and 2 goods follow.
        VirtualXML_CartaPorte20SetMercancias(vxml, "2.0", "XBX", "", "2", "")

        ' First good, identical to the transfer demo.
        VirtualXML_CartaPorte20AddMercancia(vxml,
                      "11121900",
                      "",
                      "Mercancia 1",
                      "1.0",
                      "XBX",
                      "",
                      "",
                      "Sí",
                      "1266",
                      "4H2",
                      "",
                      "1.0",
                      "",
                      "",
                      "",
                      "",
                      "",
                      "",
                      "",
                      "",
                      "")
        ' Moves the first good from OR101010 to DE202020. Both IDs are defined above.
        VirtualXML_CartaPorte20AddMercanciaCantidadTransporta(vxml,
                                         "1",
                                         "OR101010",
                                         "DE202020",
                                         "")

        ' Second good, added after the first good's movement.
        VirtualXML_CartaPorte20AddMercancia(vxml,
                      "11121900",
                      "",
                      "Mercancia 2",
                      "1.0",
                      "XBX",
                      "",
                      "",
                      "Sí",
                      "1266",
                      "4H2",
                      "",
                      "1.0",
                      "",
                      "",
                      "",
                      "",
                      "",
                      "",
                      "",
                      "",
                      "")
        ' Moves the second good from OR101010 to DE202021.
        VirtualXML_CartaPorte20AddMercanciaCantidadTransporta(vxml,
                                     "1",
                                     "OR101010",
                                     "DE202021",
                                     "")

        ' The same vehicle and insurance data as the transfer demo, set once after the goods.
        VirtualXML_CartaPorte20SetMercanciasAutotransporte(vxml,
                     "TPAF01",
                      "NumPermisoSCT",
                      "VL",
                      "PLAC892",
                      "2009",
                      "Seguros Atlas",
                      "123456789",
                      "GNP Seguros",
                      "123456789",
                      "ABA Seguros",
                      "",
                      "",
                      "CTR003",
                      "PAX1234",
                      "",
                      "")

        ' Type 01 figure, identical to the transfer demo.
        VirtualXML_CartaPorte20AddFiguraTransporteTiposFigura(vxml,
                                                               "01",
                                                               "PEMJ420113SG1",
                                                               "a234567890",
                                                               "Perez Gomez Juan",
                                                               "",
                                                               "",
                                                               "",
                                                               "Calle Uno",
                                                               "423",
                                                               "",
                                                               "0347",
                                                               "23",
                                                               "Atras del estadio",
                                                               "004",
                                                               "COA",
                                                               "MEX",
                                                               "25350")

        ' Type 02 figure with PT01 inline, followed by PT02.
        VirtualXML_CartaPorte20AddFiguraTransporteTiposFigura(vxml,
                                                               "02",
                                                               "PEMJ420113SG1",
                                                               "",
                                                               "Lopez Ruiz Pedro",
                                                               "",
                                                               "",
                                                               "PT01",
                                                               "Calle Dos",
                                                               "523",
                                                               "",
                                                               "0347",
                                                               "23",
                                                               "",
                                                               "004",
                                                               "COA",
                                                               "MEX",
                                                               "25350")

        ' Placed right after the type 02 figure, as in the transfer demo.
        VirtualXML_CartaPorte20AddFiguraTransporteTiposFiguraPartesTransporte(vxml,
                                                                 "PT02")

        ' Type 04 figure, the last call before processing.
        VirtualXML_CartaPorte20AddFiguraTransporteTiposFigura(vxml,
                                                               "04",
                                                               "PEMJ420113SG1",
                                                               "",
                                                               "",
                                                               "",
                                                               "",
                                                               "",
                                                               "Otra calle de prueba",
                                                               "45",
                                                               "",
                                                               "0347",
                                                               "23",
                                                               "",
                                                               "004",
                                                               "COA",
                                                               "MEX",
                                                               "25350")

        ' Writes DemoCfdi40IngresoCartaPorte20.xml.
        exitCode = VirtualXML_ProcesaDocumento(vxml, "CSD_EKU9003173C9.cer", "CSD_EKU9003173C9.key", "12345678a", "DemoCfdi40IngresoCartaPorte20.xml")
        ' Zero shows the results, and any other code shows the error.
        If (exitCode = 0) Then

            ' Indexes 1 to 21.
            For index As Integer = 1 To 21
                ' Copied before the handle is freed.
                Dim value = Marshal.PtrToStringUni(VirtualXML_GetValue(vxml, index))
                ' One modal box each.
                MessageBox.Show(value, $"GetValue [{index}]", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Next
        Else

            ' Field name for the caption.
            Dim campo = Marshal.PtrToStringUni(VirtualXML_GetValue(vxml, 1))
            ' Message text.
            Dim value = Marshal.PtrToStringUni(VirtualXML_GetValue(vxml, 2))
            ' Single error dialog.
            MessageBox.Show($"Error en el CFDI: {value}", campo, MessageBoxButtons.OK, MessageBoxIcon.Error)

        End If

        ' Frees the handle after the branches.
        VirtualXML_Free(vxml)

    End Sub

    ''' <summary>
    ''' Builds a global daily-sales income invoice. Three ticket concepts each carry their own 16%
    ''' transfer, and the summary adds them up. SetInformacionGlobal is called before the emisor and
    ''' receptor.
    ''' </summary>
    Private Sub btnVentasDia_Click(sender As Object, e As EventArgs) Handles btnVentasDia.Click
        ' IntPtr.Zero until NewWithLog.
        Dim vxml As IntPtr = Nothing
        ' ProcesaDocumento result.
        Dim exitCode As Integer = 0

        ' Own log and XML names for this demo.
        vxml = VirtualXML_NewWithLog("4.0", "DemoIngresoCfdi40VentasDiarias.log")
        ' PAC settings before the document data.
        VirtualXML_SetVirtualPACInfo(vxml, "demo_dallanex", "demo")

        ' Subtotal 1000.00 + 500.00 + 10000.00 = 11500.00, tax 160.00 + 80.00 + 1600.00 = 1840.00,
        ' total 11500.00 + 1840.00 = 13340.00. Adding or changing a ticket changes all three, plus
        ' the tax summary below.
        VirtualXML_SetComprobanteInfo_cfdi40(vxml,
                                                 "CJZ",
                                                 "7303",
                                                 "%cb_date",
                                                 "99",
                                                 "CREDITO",
                                                 "11500.00",
                                                 "0.00",
                                                 "MXN",
                                                 "1",
                                                 "13340.00",
                                                 "I",
                                                 "PPD",
                                                 "07270",
                                                 "",
                                                 "01")

        ' Global-information node, set together with the generic public receptor below.
        VirtualXML_SetInformacionGlobal_cfdi40(vxml, "01", "01", "2022")

        ' Same emisor and signing pair.
        VirtualXML_SetEmisorInfo_cfdi40(vxml, "EKU9003173C9", "ESCUELA KEMPER URGATE", "601", "")

        ' Postal code 07270 is also the value passed to SetComprobanteInfo above. Receptor RFC,
        ' use S01 and regime 616 are the same in the public-general demo.
        VirtualXML_SetReceptorInfo_cfdi40(vxml, "XAXX010101000", "PUBLICO EN GENERAL", "", "", "S01", "07270", "616")

        ' The second value, TKT-001, tells this concept apart from the other two, which carry the
        ' same product code. Quantity 1 makes value equal amount.
        VirtualXML_AddConcepto_cfdi40(vxml, "01010101", "TKT-001", "1", "ACT", "", "Venta", "1000.00", "1000.00", "0.00", "02")
        ' 1000.00 × 0.16 = 160.00.
        VirtualXML_AddConceptoTraslado_cfdi40(vxml, "1000.00", "002", "Tasa", "0.160000", "160.00")
        ' Second ticket, 500.00. Each AddConcepto is followed by its own tax before the next
        ' concept.
        VirtualXML_AddConcepto_cfdi40(vxml, "01010101", "TKT-002", "1", "ACT", "", "Venta", "500.00", "500.00", "0.00", "02")
        ' 500.00 × 0.16 = 80.00.
        VirtualXML_AddConceptoTraslado_cfdi40(vxml, "500.00", "002", "Tasa", "0.160000", "80.00")
        ' Third ticket, 10000.00.
        VirtualXML_AddConcepto_cfdi40(vxml, "01010101", "TKT-003", "1", "ACT", "", "Venta", "10000.00", "10000.00", "0.00", "02")
        ' 10000.00 × 0.16 = 1600.00.
        VirtualXML_AddConceptoTraslado_cfdi40(vxml, "10000.00", "002", "Tasa", "0.160000", "1600.00")

        ' 1840.00 is the sum of the three concept taxes, each 16% of its own base, and 11500.00 is
        ' the sum of those bases.
        VirtualXML_SetImpuestosInfo_cfdi40(vxml, "1840.00", "")
        ' One summary line covers all three tickets because they share code, type and rate:
        ' 1840.00 on a base of 11500.00.
        VirtualXML_AddTraslado_cfdi40(vxml, "002", "Tasa", "0.160000", "1840.00", "11500.00")

        ' Writes DemoIngresoCfdi40VentasDiarias.xml.
        exitCode = VirtualXML_ProcesaDocumento(vxml, "CSD_EKU9003173C9.cer", "CSD_EKU9003173C9.key", "12345678a", "DemoIngresoCfdi40VentasDiarias.xml")
        ' Zero shows the results, and any other code shows the error.
        If (exitCode = 0) Then

            ' Indexes 1 to 21.
            For index As Integer = 1 To 21
                ' Copied before the handle is freed.
                Dim value = Marshal.PtrToStringUni(VirtualXML_GetValue(vxml, index))
                ' One modal box each.
                MessageBox.Show(value, $"GetValue [{index}]", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Next
        Else

            ' Field name for the caption.
            Dim campo = Marshal.PtrToStringUni(VirtualXML_GetValue(vxml, 1))
            ' Message text.
            Dim value = Marshal.PtrToStringUni(VirtualXML_GetValue(vxml, 2))
            ' Single error dialog.
            MessageBox.Show($"Error en el CFDI: {value}", campo, MessageBoxButtons.OK, MessageBoxIcon.Error)

        End If

        ' Frees the handle after either branch.
        VirtualXML_Free(vxml)
    End Sub

    ''' <summary>
    ''' The same single-concept invoice as the first income demo, with the same amounts, but with
    ''' the generic public receptor. It has no related documents and no global-information call.
    ''' </summary>
    Private Sub btnPublicoGeneral_Click(sender As Object, e As EventArgs) Handles btnPublicoGeneral.Click
        ' IntPtr.Zero until NewWithLog.
        Dim vxml As IntPtr = Nothing
        ' ProcesaDocumento result.
        Dim exitCode As Integer = 0

        ' Own log and XML names.
        vxml = VirtualXML_NewWithLog("4.0", "DemoIngresoCfdi40PublicoGeneral.log")
        ' PAC settings before the document data.
        VirtualXML_SetVirtualPACInfo(vxml, "demo_dallanex", "demo")

        ' Same figures as the basic invoice: 6034.48 + 965.52 = 7000.00.
        VirtualXML_SetComprobanteInfo_cfdi40(vxml, "CJZ", "7303", "%cb_date", "99", "CREDITO", "6034.48", "0.00", "MXN", "1", "7000.00", "I", "PPD", "07270", "", "01")

        ' Same emisor and signing pair.
        VirtualXML_SetEmisorInfo_cfdi40(vxml, "EKU9003173C9", "ESCUELA KEMPER URGATE", "601", "")

        ' Same RFC, use, postal code and regime as the daily-sales receptor. Only the name
        ' differs.
        VirtualXML_SetReceptorInfo_cfdi40(vxml, "XAXX010101000", "PONER CUALQUIER NOMBRE AQUI", "", "", "S01", "07270", "616")


        ' Identical to the first income demo: 1.000 × 6034.48.
        VirtualXML_AddConcepto_cfdi40(vxml, "43211500", "EQU-0025", "1.000", "H87", "Computadora", "COMPUTADORA HP PORTATIL", "6034.48", "6034.48", "0.00", "02")
        ' 6034.48 × 0.16 gives 965.52 after rounding.
        VirtualXML_AddConceptoTraslado_cfdi40(vxml, "6034.48", "002", "Tasa", "0.160000", "965.52")

        ' Transferred 965.52 with no withholding, so the second value is empty.
        VirtualXML_SetImpuestosInfo_cfdi40(vxml, "965.52", "")
        ' Base last: 965.52 on 6034.48.
        VirtualXML_AddTraslado_cfdi40(vxml, "002", "Tasa", "0.160000", "965.52", "6034.48")

        ' Writes DemoIngresoCfdi40PublicoGeneral.xml.
        exitCode = VirtualXML_ProcesaDocumento(vxml, "CSD_EKU9003173C9.cer", "CSD_EKU9003173C9.key", "12345678a", "DemoIngresoCfdi40PublicoGeneral.xml")
        ' Zero shows the results, and any other code shows the error.
        If (exitCode = 0) Then

            ' Indexes 1 to 21.
            For index As Integer = 1 To 21
                ' Copied before the handle is freed.
                Dim value = Marshal.PtrToStringUni(VirtualXML_GetValue(vxml, index))
                ' One modal box each.
                MessageBox.Show(value, $"GetValue [{index}]", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Next
        Else

            ' Field name for the caption.
            Dim campo = Marshal.PtrToStringUni(VirtualXML_GetValue(vxml, 1))
            ' Message text.
            Dim value = Marshal.PtrToStringUni(VirtualXML_GetValue(vxml, 2))
            ' Single error dialog.
            MessageBox.Show($"Error en el CFDI: {value}", campo, MessageBoxButtons.OK, MessageBoxIcon.Error)

        End If

        ' Frees the handle after the branches.
        VirtualXML_Free(vxml)

    End Sub

    ''' <summary>
    ''' Runs three validations of a taxpayer's RFC, name, regime and postal code, all signed with
    ''' the same certificate and key. Each handler path reads back the INI or log file named in its
    ''' own call, so a file name changed in a call must change in the matching ReadAllText too. The
    ''' three cases test the result differently: = 0, = 1 and &lt; 0.
    ''' </summary>
    Private Sub btnValidaDatosFiscales_Click(sender As Object, e As EventArgs) Handles btnValidaDatosFiscales.Click
        ' Tienda Chedrahui
        Dim ex As Integer
        ' Three calls with different RFCs show the three outcomes: 0 for a full match, 1 for
        ' corrected data, and negative for an error. Each call writes its own INI and LOG pair.
        ex = VirtualXML_MicroValidaDatosFiscales("YOUR_API_TOKEN", "Microservices", "EKU9003173C9",
                                   "TCH850701RM1", "TIENDAS CHEDRAUI", "601", "11950", "CSD_EKU9003173C9.cer", "CSD_EKU9003173C9.key",
                                   "12345678a", "ValidadoOK.ini", "ValidadoOK.log", "")
        ' Only exactly zero shows the INI. Any other code, positive or negative, falls to the log.
        If ex = 0 Then
            ' The names passed to the library ("ValidadoOK.ini", "ValidadoOK.log") must be
            ' spelled exactly as they are read back here: on a case-sensitive volume
            ' "ValidadoOK.INI" and "ValidadoOK.ini" are different files.
            MessageBox.Show(System.IO.File.ReadAllText("ValidadoOK.ini"), "Datos Validados Correctamente", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            ' Reads the log of this first call, which holds the error details.
            MessageBox.Show(System.IO.File.ReadAllText("ValidadoOK.log"), "Error en validación de datos fiscales", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

        ' Walmart
        ex = VirtualXML_MicroValidaDatosFiscales("YOUR_API_TOKEN", "Microservices", "EKU9003173C9",
                                   "NWM9709244W4", "WALMART", "601", "11950", "CSD_EKU9003173C9.cer", "CSD_EKU9003173C9.key",
                                   "12345678a", "ValidadoErrorParcial.ini", "ValidadoErrorParcial.log", "")
        ' 1 means the supplied name or data did not match, but correct taxpayer data came back.
        ' Both files are therefore read and shown together.
        If ex = 1 Then
            ' On 1 the INI holds the taxpayer data that came back.
            Dim strIni As String = System.IO.File.ReadAllText("ValidadoErrorParcial.ini")
            ' The log explains what did not match.
            Dim strLog As String = System.IO.File.ReadAllText("ValidadoErrorParcial.log")
            ' The two texts are joined with two blank lines into one warning dialog.
            MessageBox.Show($"{strIni}{Environment.NewLine}{Environment.NewLine}{strLog}", "Datos Proporcionados incorrectos, pero tenemos los datos fiscales correctos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Else
            ' Any code other than 1, zero included, shows only the log.
            MessageBox.Show(System.IO.File.ReadAllText("ValidadoErrorParcial.log"), "Error en validación de datos fiscales", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If


        ' Persona Fisica
        ex = VirtualXML_MicroValidaDatosFiscales("YOUR_API_TOKEN", "Microservices", "EKU9003173C9",
                                   "FOLR670417KD6", "CARLOS MENDEZ ORTIZ", "605", "07270", "CSD_EKU9003173C9.cer", "CSD_EKU9003173C9.key",
                                   "12345678a", "ValidadoError.ini", "ValidadoError.log", "")

        ' Only a negative result is reported. Zero or a positive result shows nothing for this
        ' case.
        If ex < 0 Then
            ' Reads the log only on a negative code. The INI of this call is never read.
            MessageBox.Show($"Valor devuelto < 0{Environment.NewLine}{Environment.NewLine}{System.IO.File.ReadAllText("ValidadoError.log")}", "Error en validación de datos fiscales", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

    End Sub

    ''' <summary>
    ''' Two direct lookups of taxpayer data by RFC alone, without name or regime. The first expects
    ''' data to be found, and the second always shows its log.
    ''' </summary>
    Private Sub btnConsultaDirectaRfc_Click(sender As Object, e As EventArgs) Handles btnConsultaDirectaRfc.Click
        ' Datos Fiscales Encontrados
        Dim ex As Integer
        ' Passes the emisor RFC, the RFC to look up, the signing files and password, then the INI
        ' and log names, with an empty last value.
        ex = VirtualXML_MicroConsultaDatosFiscales("YOUR_API_TOKEN", "Microservices", "EKU9003173C9", "NES220325179", "CSD_EKU9003173C9.cer", "CSD_EKU9003173C9.key", "12345678a", "ConsultaOK.ini", "ConsultaOK.log", "")
        ' Zero means data was found and written to the INI. Otherwise only the log is read.
        If ex = 0 Then
            ' The INI holds the data found for the RFC.
            MessageBox.Show(System.IO.File.ReadAllText("ConsultaOK.ini"), "Datos Fiscales encontrados", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            ' No tenemos informacion
            MessageBox.Show(System.IO.File.ReadAllText("ConsultaOK.log"), "No tenemos información sobre el RFC", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

        ' No existe informacion al respecto
        ex = VirtualXML_MicroConsultaDatosFiscales("YOUR_API_TOKEN", "Microservices", "EKU9003173C9", "LODJ360912Q76", "CSD_EKU9003173C9.cer", "CSD_EKU9003173C9.key", "12345678a", "ConsultaError.ini", "ConsultaError.log", "")
        ' The log is shown whatever the call returns. This case expects no data for the RFC.
        MessageBox.Show(System.IO.File.ReadAllText("ConsultaError.log"), "No tenemos información sobre el RFC", MessageBoxButtons.OK, MessageBoxIcon.Error)

    End Sub

End Class
End Namespace
