' Form1's four service buttons, answered by the VirtualXML stand-in from the stamp ledger
' (timbres.txt in the working folder) and from its taxpayer list (contribuyentes.txt).
Public Class ServiceTests
    ''' <summary>
    ''' The UUID the cancel button asks about. With no ledger the answer is 205, and once a Vigente
    ''' line for it is written the answer turns to 201.
    ''' </summary>
    Private Const Cancel As String = "00000000-48F6-45ED-9E96-69AFB8ADEAE0"
    ''' <summary>
    ''' The UUID the status button asks about, written into the ledger below with three different
    ''' states.
    ''' </summary>
    Private Const Status As String = "D3DB77B4-C328-4B13-8162-1C0142C73213"

    ''' <summary>
    ''' expected alternates caption and text fragment, so its length must be twice the box count.
    ''' Each text is only checked to contain its fragment.
    ''' </summary>
    Private Shared Sub AssertBoxes(ByVal shown As List(Of (Caption As String, Text As String)), ParamArray expected As String())
        Assert.Equal(expected.Length \ 2, shown.Count)
        For i = 0 To shown.Count - 1
            Assert.Equal(expected(2 * i), shown(i).Caption)
            Assert.Contains(expected(2 * i + 1), shown(i).Text)
        Next
    End Sub

    <Fact>
    Public Sub CancelAnswersUnknownThenCancelsTheLedgerStampThenReportsItCancelled()
        Using form As New FormDriver
            Dim ledger = Path.Combine(form.Folder, "timbres.txt")
            AssertBoxes(form.Click("btnCancelaCFDI2022"), "No Cancelable", "ExitCode: 205", "Archivo de Resultados", "Codigo=205")

            File.WriteAllText(ledger, $"{Cancel}|EKU9003173C9|CTE940531F58|7000.00|Vigente{vbLf}")
            AssertBoxes(form.Click("btnCancelaCFDI2022"), "Success", "ExitCode: 201", "Archivo de Resultados", "Estatus=Cancelado")
            ' Cancelling rewrites the ledger line's last field from Vigente to Cancelado, which is
            ' why the third click reports 202.
            Assert.Equal($"{Cancel}|EKU9003173C9|CTE940531F58|7000.00|Cancelado", File.ReadAllText(ledger).Trim())
            AssertBoxes(form.Click("btnCancelaCFDI2022"), "Success", "ExitCode: 202", "Archivo de Resultados", "Codigo=202")
        End Using
    End Sub

    <Fact>
    Public Sub StatusIsNotFoundThenCancellableThenCancelled()
        Using form As New FormDriver
            Dim ledger = Path.Combine(form.Folder, "timbres.txt")
            ' A fresh folder has no timbres.txt, so the UUID is not found.
            AssertBoxes(form.Click("btnGetStatusCFDI"), "NotFounded", "ExitCode: -2", "Archivo de Resultados", "Estado=No Encontrado")

            File.WriteAllText(ledger, $"{Status}|AAA010101AAA|VEME800513DU2|5000.00|Vigente{vbLf}")
            AssertBoxes(form.Click("btnGetStatusCFDI"), "Cancelable", "ExitCode: 2", "Archivo de Resultados", "Estado=Vigente")

            File.WriteAllText(ledger, $"{Status}|AAA010101AAA|VEME800513DU2|5000.00|Cancelado{vbLf}")
            ' Rewriting the same line as Cancelado changes the answer to -1 without any cancel
            ' click.
            AssertBoxes(form.Click("btnGetStatusCFDI"), "Cancelado", "ExitCode: -1", "Archivo de Resultados", "Estado=Cancelado")
        End Using
    End Sub

    <Fact>
    Public Sub ValidaShowsTheValidatedDataThenTheCorrectedDataThenTheError()
        Using form As New FormDriver
            Dim shown = form.Click("btnValidaDatosFiscales")
            AssertBoxes(shown,
                        "Datos Validados Correctamente", "Nombre=TIENDAS CHEDRAUI",
                        "Datos Proporcionados incorrectos, pero tenemos los datos fiscales correctos", "Rfc=NWM9709244W4",
                        "Error en validación de datos fiscales", "Valor devuelto < 0")
            ' (?m) makes ^ and $ match at each line and \r? allows CRLF endings, so only a whole
            ' line giving the provided name as Nombre fails. That name may still appear quoted, as
            ' the next check requires.
            Assert.DoesNotMatch("(?m)^Nombre=WALMART\r?$", shown(1).Text)
            Assert.Contains("proporcionado ""WALMART""", shown(1).Text)
            Assert.Contains("FOLR670417KD6", shown(2).Text)
        End Using
    End Sub

    <Fact>
    Public Sub ConsultaShowsTheDataFoundThenTheLogForTheRfcNotFound()
        Using form As New FormDriver
            AssertBoxes(form.Click("btnConsultaDirectaRfc"),
                        "Datos Fiscales encontrados", "Rfc=NES220325179",
                        "No tenemos información sobre el RFC", "No hay datos fiscales del RFC LODJ360912Q76")
            ' After the RFC that is not found, no error file is left in the working folder.
            Assert.False(File.Exists(Path.Combine(form.Folder, "ConsultaError.ini")))
        End Using
    End Sub
End Class
