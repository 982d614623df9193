Namespace VBNet
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btnGeneraPagos20 = New System.Windows.Forms.Button()
        Me.btnGeneraHonorarios = New System.Windows.Forms.Button()
        Me.btnGeneraCFDI40 = New System.Windows.Forms.Button()
        Me.btnCancelaCFDI2022 = New System.Windows.Forms.Button()
        Me.btnGetStatusCFDI = New System.Windows.Forms.Button()
        Me.btnGeneraCartaPorte20 = New System.Windows.Forms.Button()
        Me.btnGeneraCartaPorte20Ingreso = New System.Windows.Forms.Button()
        Me.btnVentasDia = New System.Windows.Forms.Button()
        Me.btnPublicoGeneral = New System.Windows.Forms.Button()
        Me.btnValidaDatosFiscales = New System.Windows.Forms.Button()
        Me.btnConsultaDirectaRfc = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'btnGeneraPagos20
        '
        Me.btnGeneraPagos20.Location = New System.Drawing.Point(56, 61)
        Me.btnGeneraPagos20.Name = "btnGeneraPagos20"
        Me.btnGeneraPagos20.Size = New System.Drawing.Size(233, 43)
        Me.btnGeneraPagos20.TabIndex = 8
        Me.btnGeneraPagos20.Text = "CFDI 4.0 con Complemento  Pagos 2.0"
        Me.btnGeneraPagos20.UseVisualStyleBackColor = True
        '
        'btnGeneraHonorarios
        '
        Me.btnGeneraHonorarios.Location = New System.Drawing.Point(56, 208)
        Me.btnGeneraHonorarios.Name = "btnGeneraHonorarios"
        Me.btnGeneraHonorarios.Size = New System.Drawing.Size(233, 43)
        Me.btnGeneraHonorarios.TabIndex = 7
        Me.btnGeneraHonorarios.Text = "CFDI 4.0 con Nomina 1.2"
        Me.btnGeneraHonorarios.UseVisualStyleBackColor = True
        '
        'btnGeneraCFDI40
        '
        Me.btnGeneraCFDI40.Location = New System.Drawing.Point(56, 12)
        Me.btnGeneraCFDI40.Name = "btnGeneraCFDI40"
        Me.btnGeneraCFDI40.Size = New System.Drawing.Size(233, 43)
        Me.btnGeneraCFDI40.TabIndex = 6
        Me.btnGeneraCFDI40.Text = "CFDI 4.0 Básico"
        Me.btnGeneraCFDI40.UseVisualStyleBackColor = True
        '
        'btnCancelaCFDI2022
        '
        Me.btnCancelaCFDI2022.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCancelaCFDI2022.Location = New System.Drawing.Point(56, 355)
        Me.btnCancelaCFDI2022.Name = "btnCancelaCFDI2022"
        Me.btnCancelaCFDI2022.Size = New System.Drawing.Size(233, 43)
        Me.btnCancelaCFDI2022.TabIndex = 9
        Me.btnCancelaCFDI2022.Text = "CancelaCFDI2022"
        Me.btnCancelaCFDI2022.UseVisualStyleBackColor = True
        '
        'btnGetStatusCFDI
        '
        Me.btnGetStatusCFDI.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnGetStatusCFDI.Location = New System.Drawing.Point(56, 404)
        Me.btnGetStatusCFDI.Name = "btnGetStatusCFDI"
        Me.btnGetStatusCFDI.Size = New System.Drawing.Size(233, 43)
        Me.btnGetStatusCFDI.TabIndex = 10
        Me.btnGetStatusCFDI.Text = "GetStatusCFDI"
        Me.btnGetStatusCFDI.UseVisualStyleBackColor = True
        '
        'btnGeneraCartaPorte20
        '
        Me.btnGeneraCartaPorte20.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.btnGeneraCartaPorte20.Location = New System.Drawing.Point(56, 110)
        Me.btnGeneraCartaPorte20.Name = "btnGeneraCartaPorte20"
        Me.btnGeneraCartaPorte20.Size = New System.Drawing.Size(233, 43)
        Me.btnGeneraCartaPorte20.TabIndex = 12
        Me.btnGeneraCartaPorte20.Text = "CFDI 4.0 de Traslado con Carta Porte 2.0"
        Me.btnGeneraCartaPorte20.UseVisualStyleBackColor = True
        '
        'btnGeneraCartaPorte20Ingreso
        '
        Me.btnGeneraCartaPorte20Ingreso.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.btnGeneraCartaPorte20Ingreso.Location = New System.Drawing.Point(56, 159)
        Me.btnGeneraCartaPorte20Ingreso.Name = "btnGeneraCartaPorte20Ingreso"
        Me.btnGeneraCartaPorte20Ingreso.Size = New System.Drawing.Size(233, 43)
        Me.btnGeneraCartaPorte20Ingreso.TabIndex = 13
        Me.btnGeneraCartaPorte20Ingreso.Text = "CFDI 4.0 Ingreso con Carta Porte 2.0"
        Me.btnGeneraCartaPorte20Ingreso.UseVisualStyleBackColor = True
        '
        'btnVentasDia
        '
        Me.btnVentasDia.Location = New System.Drawing.Point(56, 257)
        Me.btnVentasDia.Name = "btnVentasDia"
        Me.btnVentasDia.Size = New System.Drawing.Size(233, 43)
        Me.btnVentasDia.TabIndex = 14
        Me.btnVentasDia.Text = "CFDI 4.0 Ventas del dia"
        Me.btnVentasDia.UseVisualStyleBackColor = True
        '
        'btnPublicoGeneral
        '
        Me.btnPublicoGeneral.Location = New System.Drawing.Point(56, 306)
        Me.btnPublicoGeneral.Name = "btnPublicoGeneral"
        Me.btnPublicoGeneral.Size = New System.Drawing.Size(233, 43)
        Me.btnPublicoGeneral.TabIndex = 15
        Me.btnPublicoGeneral.Text = "CFDI 4.0 Publico en general"
        Me.btnPublicoGeneral.UseVisualStyleBackColor = True
        '
        'btnValidaDatosFiscales
        '
        Me.btnValidaDatosFiscales.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnValidaDatosFiscales.Location = New System.Drawing.Point(56, 453)
        Me.btnValidaDatosFiscales.Name = "btnValidaDatosFiscales"
        Me.btnValidaDatosFiscales.Size = New System.Drawing.Size(233, 43)
        Me.btnValidaDatosFiscales.TabIndex = 16
        Me.btnValidaDatosFiscales.Text = "Valida Datos Fiscales"
        Me.btnValidaDatosFiscales.UseVisualStyleBackColor = True
        '
        'btnConsultaDirectaRfc
        '
        Me.btnConsultaDirectaRfc.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnConsultaDirectaRfc.Location = New System.Drawing.Point(56, 502)
        Me.btnConsultaDirectaRfc.Name = "btnConsultaDirectaRfc"
        Me.btnConsultaDirectaRfc.Size = New System.Drawing.Size(233, 43)
        Me.btnConsultaDirectaRfc.TabIndex = 17
        Me.btnConsultaDirectaRfc.Text = "Consulta Directa por RFC"
        Me.btnConsultaDirectaRfc.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(348, 578)
        Me.Controls.Add(Me.btnConsultaDirectaRfc)
        Me.Controls.Add(Me.btnValidaDatosFiscales)
        Me.Controls.Add(Me.btnPublicoGeneral)
        Me.Controls.Add(Me.btnVentasDia)
        Me.Controls.Add(Me.btnGeneraCartaPorte20Ingreso)
        Me.Controls.Add(Me.btnGeneraCartaPorte20)
        Me.Controls.Add(Me.btnGetStatusCFDI)
        Me.Controls.Add(Me.btnCancelaCFDI2022)
        Me.Controls.Add(Me.btnGeneraPagos20)
        Me.Controls.Add(Me.btnGeneraHonorarios)
        Me.Controls.Add(Me.btnGeneraCFDI40)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(364, 617)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(364, 505)
        Me.Name = "Form1"
        Me.Text = "CFDI40 - VB.NET"
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents btnGeneraPagos20 As Button
    Private WithEvents btnGeneraHonorarios As Button
    Private WithEvents btnGeneraCFDI40 As Button
    Private WithEvents btnCancelaCFDI2022 As Button
    Private WithEvents btnGetStatusCFDI As Button
    Private WithEvents btnGeneraCartaPorte20 As Button
    Private WithEvents btnGeneraCartaPorte20Ingreso As Button
    Private WithEvents btnVentasDia As Button
    Private WithEvents btnPublicoGeneral As Button
    Private WithEvents btnValidaDatosFiscales As Button
    Private WithEvents btnConsultaDirectaRfc As Button
End Class
End Namespace
