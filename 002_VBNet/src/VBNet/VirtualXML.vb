' The project's binding to the native library VirtualXML ("VirtualXML.dll"; under Mono the
' libVirtualXML.so beside the program). One declaration for each function that Form1 calls.
' Strings go as UTF-16; the handle and GetValue's result (a UTF-16 string owned by the
' handle, valid until VirtualXML_Free) are IntPtr. DllImport with CharSet.Unicode rather
' than Declare: Declare passes each String as a VBByRefStr, which Mono marshals as 8-bit
' text. Builder calls fill the CFDI 4.0 node or complement node that they name; each
' parameter is the attribute it stands for, and an empty string leaves that attribute out.
Imports System.Runtime.InteropServices

Namespace VBNet
''' <summary>
''' Each body-less declaration is bound by DllImport to the export of the same name in Dll at its
''' first call, so a missing library or export shows up only then, as DllNotFoundException or
''' EntryPointNotFoundException. Nearly every argument is a positional String, so swapped arguments
''' still compile. To leave an attribute out, pass "", since Nothing reaches the library as a null
''' pointer.
''' </summary>
Public Module VirtualXML

    ' The library's file name; Mono loads libVirtualXML.so from the program's folder.
    Private Const Dll As String = "VirtualXML.dll"

    ' --- Handle, log and stamping service ---
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_NewWithLog(version As String, logFile As String) As IntPtr
    End Function
    ''' <summary>
    ''' Call it once per handle, after every GetValue pointer has been copied into a managed String.
    ''' The caller's IntPtr keeps its old value afterwards and must not be passed again.
    ''' </summary>
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Sub VirtualXML_Free(handle As IntPtr)
    End Sub
    ''' <summary>
    ''' The account goes with the handle, while the service functions at the end take usuario or a
    ''' token on each call and no handle.
    ''' </summary>
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_SetVirtualPACInfo(handle As IntPtr, usuario As String, password As String) As Integer
    End Function
    ''' <summary>
    ''' Works on what the builder calls put on the handle. In DocumentTests a missing .key file
    ''' gives one error naming that path and no XML file.
    ''' </summary>
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_ProcesaDocumento(handle As IntPtr, archivoCer As String, archivoKey As String, password As String, archivoXml As String) As Integer
    End Function
    ''' <summary>
    ''' IntPtr rather than String, because a String return would make the marshaller free a buffer
    ''' the handle owns; copy it with Marshal.PtrToStringUni before Free. DocumentTests read index 1
    ''' as the stamp's UUID, 8 as the cadena original, 20 as the file name and 21 as the XML text.
    ''' </summary>
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_GetValue(handle As IntPtr, index As Integer) As IntPtr
    End Function

    ' --- CFDI 4.0 ---
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_SetComprobanteInfo_cfdi40(handle As IntPtr, serie As String, folio As String, fecha As String, formaPago As String, condicionesDePago As String, subTotal As String, descuento As String, moneda As String, tipoCambio As String, total As String, tipoDeComprobante As String, metodoPago As String, lugarExpedicion As String, confirmacion As String, exportacion As String) As Integer
    End Function
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_SetInformacionGlobal_cfdi40(handle As IntPtr, periodicidad As String, meses As String, anio As String) As Integer
    End Function
    ''' <summary>
    ''' The ten UUID slots are fixed, so further related documents go through AddCfdiRelacionado.
    ''' The CFDI 4.0 test expects two CfdiRelacionados groups with six CfdiRelacionado entries in
    ''' all.
    ''' </summary>
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_AddCfdiRelacionados_cfdi40(handle As IntPtr, tipoRelacion As String, uuid1 As String, uuid2 As String, uuid3 As String, uuid4 As String, uuid5 As String, uuid6 As String, uuid7 As String, uuid8 As String, uuid9 As String, uuid10 As String) As Integer
    End Function
    ''' <summary>
    ''' No tipoRelacion and no group argument: which group receives the UUID is up to the library.
    ''' </summary>
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_AddCfdiRelacionado_cfdi40(handle As IntPtr, uuid As String) As Integer
    End Function
    ''' <summary>
    ''' In every document test the issuer Rfc is EKU9003173C9, the RFC in the names of the CSD files
    ''' given to ProcesaDocumento.
    ''' </summary>
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_SetEmisorInfo_cfdi40(handle As IntPtr, rfc As String, nombre As String, regimenFiscal As String, facAtrAdquirente As String) As Integer
    End Function
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_SetReceptorInfo_cfdi40(handle As IntPtr, rfc As String, nombre As String, residenciaFiscal As String, numRegIdTrib As String, usoCFDI As String, domicilioFiscalReceptor As String, regimenFiscalReceptor As String) As Integer
    End Function
    ''' <summary>
    ''' In the CFDI 4.0 test the one concepto has Importe 6034.48 and IVA 965.52, and 6034.48 +
    ''' 965.52 = 7000.00, the document's Total.
    ''' </summary>
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_AddConcepto_cfdi40(handle As IntPtr, claveProdServ As String, noIdentificacion As String, cantidad As String, claveUnidad As String, unidad As String, descripcion As String, valorUnitario As String, importe As String, descuento As String, objetoImp As String) As Integer
    End Function
    ''' <summary>
    ''' base comes first here but last in AddTraslado, so arguments moved between the two must be
    ''' reordered. As a worked case, 6034.48 at 16% is 965.5168, written as 965.52.
    ''' </summary>
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_AddConceptoTraslado_cfdi40(handle As IntPtr, base As String, impuesto As String, tipoFactor As String, tasaOCuota As String, importe As String) As Integer
    End Function
    ''' <summary>
    ''' Same parameters in the same order as AddConceptoTraslado.
    ''' </summary>
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_AddConceptoRetencion_cfdi40(handle As IntPtr, base As String, impuesto As String, tipoFactor As String, tasaOCuota As String, importe As String) As Integer
    End Function
    ''' <summary>
    ''' Both totals are arguments, so the caller keeps them equal to the sum of the traslados and
    ''' retenciones it adds.
    ''' </summary>
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_SetImpuestosInfo_cfdi40(handle As IntPtr, totalImpuestosTrasladados As String, totalImpuestosRetenidos As String) As Integer
    End Function
    ''' <summary>
    ''' Here base comes last, after importe.
    ''' </summary>
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_AddTraslado_cfdi40(handle As IntPtr, impuesto As String, tipoFactor As String, tasaOCuota As String, importe As String, base As String) As Integer
    End Function
    ''' <summary>
    ''' Only impuesto and importe; no base, factor or rate.
    ''' </summary>
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_AddRetencion_cfdi40(handle As IntPtr, impuesto As String, importe As String) As Integer
    End Function

    ' --- Complemento para recepción de Pagos 2.0 ---
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_SetPagos20(handle As IntPtr, totalRetencionesIVA As String, totalRetencionesISR As String, totalRetencionesIEPS As String, totalTrasladosBaseIVA16 As String, totalTrasladosImpuestoIVA16 As String, totalTrasladosBaseIVA8 As String, totalTrasladosImpuestoIVA8 As String, totalTrasladosBaseIVA0 As String, totalTrasladosImpuestoIVA0 As String, totalTrasladosBaseIVAExento As String, montoTotalPagos As String) As Integer
    End Function
    ''' <summary>
    ''' With MontoTotalPagos 21600.00 and one pago of 11600.00, the Pagos test's other pago comes to
    ''' 21600.00 − 11600.00 = 10000.00.
    ''' </summary>
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_Pagos20AddPago(handle As IntPtr, fechaPago As String, formaDePagoP As String, monedaP As String, tipoCambioP As String, monto As String, numOperacion As String, rfcEmisorCtaOrd As String, nomBancoOrdExt As String, ctaOrdenante As String, rfcEmisorCtaBen As String, ctaBeneficiario As String, tipoCadPago As String, certPago As String, cadPago As String, selloPago As String) As Integer
    End Function
    ''' <summary>
    ''' No pago index, so which pago the document joins is up to the library. ImpSaldoInsoluto is
    ''' passed in, for example the 5000.00 the Pagos test expects.
    ''' </summary>
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_Pagos20AddPagoDoctoRelacionado(handle As IntPtr, idDocumento As String, serie As String, folio As String, monedaDR As String, equivalenciaDR As String, numParcialidad As String, impSaldoAnt As String, impPagado As String, impSaldoInsoluto As String, objetoImpDR As String) As Integer
    End Function
    ''' <summary>
    ''' The Pagos test's ImporteDR 1379.31 is 16% of a base of 8620.69, and 8620.69 + 1379.31 =
    ''' 10000.00, the second pago.
    ''' </summary>
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_Pagos20AddPagoDoctoRelacionadoTrasladoDR(handle As IntPtr, baseDR As String, impuestoDR As String, tipoFactorDR As String, tasaOCuotaDR As String, importeDR As String) As Integer
    End Function
    ''' <summary>
    ''' The Pagos test's TotalTrasladosImpuestoIVA16 of 2979.31 is 1600.00 + 1379.31, the IVA inside
    ''' the pagos of 11600.00 and 10000.00.
    ''' </summary>
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_Pagos20AddPagoImpuestosPTrasladoP(handle As IntPtr, baseP As String, impuestoP As String, tipoFactorP As String, tasaOCuotaP As String, importeP As String) As Integer
    End Function

    ' --- Complemento Carta Porte 2.0 ---
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_SetCartaPorte20(handle As IntPtr, transpInternac As String, entradaSalidaMerc As String, paisOrigenDestino As String, viaEntradaSalida As String, totalDistRec As String) As Integer
    End Function
    ''' <summary>
    ''' The address fields, calle to codigoPostal, travel in this call. The traslado test expects
    ''' three Ubicacion elements and IDDestino DE202021 in CantidadTransporta.
    ''' </summary>
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_CartaPorte20AddUbicacion(handle As IntPtr, tipoUbicacion As String, idUbicacion As String, rfcRemitenteDestinatario As String, nombreRemitenteDestinatario As String, numRegIdTrib As String, residenciaFiscal As String, numEstacion As String, nombreEstacion As String, navegacionTrafico As String, fechaHoraSalidaLlegada As String, tipoEstacion As String, distanciaRecorrida As String, calle As String, numeroExterior As String, numeroInterior As String, colonia As String, localidad As String, referencia As String, municipio As String, estado As String, pais As String, codigoPostal As String) As Integer
    End Function
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_CartaPorte20SetMercancias(handle As IntPtr, pesoBrutoTotal As String, unidadPeso As String, pesoNetoTotal As String, numTotalMercancias As String, cargoPorTasacion As String) As Integer
    End Function
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_CartaPorte20AddMercancia(handle As IntPtr, bienesTransp As String, claveSTCC As String, descripcion As String, cantidad As String, claveUnidad As String, unidad As String, dimensiones As String, materialPeligroso As String, cveMaterialPeligroso As String, embalaje As String, descripEmbalaje As String, pesoEnKg As String, valorMercancia As String, moneda As String, fraccionArancelaria As String, uuidComercioExt As String, unidadPesoMerc As String, pesoBruto As String, pesoNeto As String, pesoTara As String, numPiezas As String) As Integer
    End Function
    ''' <summary>
    ''' idOrigen and idDestino take the ids given to AddUbicacion.
    ''' </summary>
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_CartaPorte20AddMercanciaCantidadTransporta(handle As IntPtr, cantidad As String, idOrigen As String, idDestino As String, cvesTransporte As String) As Integer
    End Function
    ''' <summary>
    ''' There are only two trailer slots, subTipoRem1 with placa1 and subTipoRem2 with placa2, so
    ''' this call describes at most two remolques.
    ''' </summary>
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_CartaPorte20SetMercanciasAutotransporte(handle As IntPtr, permSCT As String, numPermisoSCT As String, configVehicular As String, placaVM As String, anioModeloVM As String, aseguraRespCivil As String, polizaRespCivil As String, aseguraMedAmbiente As String, polizaMedAmbiente As String, aseguraCarga As String, polizaCarga As String, primaSeguro As String, subTipoRem1 As String, placa1 As String, subTipoRem2 As String, placa2 As String) As Integer
    End Function
    ''' <summary>
    ''' The figura's address travels inline, as in AddUbicacion; the traslado test expects three
    ''' TiposFigura.
    ''' </summary>
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_CartaPorte20AddFiguraTransporteTiposFigura(handle As IntPtr, tipoFigura As String, rfcFigura As String, numLicencia As String, nombreFigura As String, numRegIdTribFigura As String, residenciaFiscalFigura As String, parteTransporte As String, calle As String, numeroExterior As String, numeroInterior As String, colonia As String, localidad As String, referencia As String, municipio As String, estado As String, pais As String, codigoPostal As String) As Integer
    End Function
    ''' <summary>
    ''' One parteTransporte per call and no figura index; the traslado test expects two
    ''' PartesTransporte.
    ''' </summary>
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_CartaPorte20AddFiguraTransporteTiposFiguraPartesTransporte(handle As IntPtr, parteTransporte As String) As Integer
    End Function

    ' --- Complemento Nómina 1.2 ---
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_SetNomina12(handle As IntPtr, tipoNomina As String, fechaInicialPago As String, fechaFinalPago As String, fechaPago As String, numDiasPagados As String, totalPercepciones As String, totalDeducciones As String, totalOtrosPagos As String) As Integer
    End Function
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_Nomina12SetEmisor(handle As IntPtr, curp As String, registroPatronal As String, rfcPatronOrigen As String, origenRecurso As String, montoRecursoPropio As String) As Integer
    End Function
    ''' <summary>
    ''' The nómina test expects Antigüedad "P15D", an ISO 8601 duration of fifteen days.
    ''' </summary>
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_Nomina12SetReceptor(handle As IntPtr, curp As String, numSeguridadSocial As String, fechaInicioRelLaboral As String, antiguedad As String, tipoContrato As String, sindicalizado As String, tipoJornada As String, tipoRegimen As String, numEmpleado As String, departamento As String, puesto As String, riesgoPuesto As String, periodicidadPago As String, banco As String, cuentaBancaria As String, salarioBaseCotApor As String, salarioDiarioIntegrado As String, claveEntFed As String) As Integer
    End Function
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_Nomina12SetPercepciones(handle As IntPtr, totalSueldos As String, totalSeparacionIndemnizacion As String, totalJubilacionPensionRetiro As String, totalGravado As String, totalExento As String) As Integer
    End Function
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_Nomina12AddPercepcion(handle As IntPtr, tipoPercepcion As String, clave As String, concepto As String, importeGravado As String, importeExento As String, valorMercado As String, precioAlOtorgarse As String, dias As String, tipoHoras As String, horasExtra As String, importePagado As String) As Integer
    End Function
    ''' <summary>
    ''' The nómina test's Total 6312.57 is TotalPercepciones 8628.40 minus TotalDeducciones 2315.83.
    ''' </summary>
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_Nomina12SetDeducciones(handle As IntPtr, totalOtrasDeducciones As String, totalImpuestosRetenidos As String) As Integer
    End Function
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_Nomina12AddDeduccion(handle As IntPtr, tipoDeduccion As String, clave As String, concepto As String, importe As String) As Integer
    End Function
    ''' <summary>
    ''' The nómina test expects one OtroPago whose SubsidioAlEmpleo has SubsidioCausado 0.00.
    ''' </summary>
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_Nomina12AddOtroPago(handle As IntPtr, tipoOtroPago As String, clave As String, concepto As String, importe As String, saldoAFavor As String, anio As String, remanenteSalFav As String, subsidioCausado As String) As Integer
    End Function

    ' --- Services: each returns the exit code that Form1 reads ---
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_CancelaCFDI2022(usuario As String, rfcEmisor As String, motivo As String, uuid As String, folioSustitucion As String, archivoCer As String, archivoKey As String, password As String, ambiente As String, archivoIni As String, archivoLog As String) As Integer
    End Function
    ''' <summary>
    ''' In ServiceTests the status call gives -2 for a UUID absent from the ledger, 2 for a Vigente
    ''' one and -1 for a Cancelado one. CancelaCFDI2022 gives 205, then 201, then 202.
    ''' </summary>
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_GetStatusCFDI(usuario As String, rfcEmisor As String, rfcReceptor As String, total As String, uuid As String, archivoIni As String, archivoLog As String, extra As String) As Integer
    End Function
    ''' <summary>
    ''' A token and servicio replace usuario; in ServiceTests one click shows three outcomes, the
    ''' last a value below zero.
    ''' </summary>
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_MicroValidaDatosFiscales(token As String, servicio As String, rfcEmisor As String, rfc As String, nombre As String, regimenFiscal As String, codigoPostal As String, archivoCer As String, archivoKey As String, password As String, archivoIni As String, archivoLog As String, extra As String) As Integer
    End Function
    ''' <summary>
    ''' The MicroValidaDatosFiscales parameters without nombre, regimenFiscal and codigoPostal.
    ''' </summary>
    <DllImport(Dll, CharSet:=CharSet.Unicode)>
    Public Function VirtualXML_MicroConsultaDatosFiscales(token As String, servicio As String, rfcEmisor As String, rfc As String, archivoCer As String, archivoKey As String, password As String, archivoIni As String, archivoLog As String, extra As String) As Integer
    End Function

End Module
End Namespace
