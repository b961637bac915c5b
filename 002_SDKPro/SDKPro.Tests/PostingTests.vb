''' <summary>
''' Covers posting and stamping through clsMain. AfectaDocumento on document 10 runs cost
''' calculation and then stock affectation, in the order gXengine.Postings records them. It also
''' rewrites the stored Total from the items: 180 + 28.8 − 7.2 = 201.6. TimbrarDocumentos with a
''' password other than the stored one returns False and raises a single eError. The last test
''' builds the session from configuration: it points a registry value at the test folder and writes
''' the ini and config. Stamping with the right password then fails at token generation with a
''' licence refusal for the company's RFC, and the registry value is restored or removed afterwards.
''' </summary>
Public Class PostingTests

    <Fact>
    Public Sub AfectaDocumentoCostsAffectsStockAndRecalculatesTheTotals()
        Using db As New CompanyDatabase(), sdk As New clsMain(db.ConnectionString)
            db.Db.ExecuteNonQuery("INSERT INTO docDocument (DocumentID) VALUES (10)")
            db.Db.ExecuteNonQuery("INSERT INTO docDocumentItem (DocumentID, UnitPrice, Quantity, DiscountPerc, TaxPerc, RetentionPerc) VALUES (10, 100, 2, 0.1, 0.16, 0.04)")

            sdk.AfectaDocumento(10)

            Assert.Equal({"CalcularCostos 10", "AffectStock 10"}, sdk.gXengine.Postings)
            Assert.Equal(201.6, CDbl(db.Scalar("SELECT Total FROM docDocument WHERE DocumentID = 10")), 6)
        End Using
    End Sub

    <Fact>
    Public Sub StampingWithAWrongCertificatePasswordIsRefused()
        Using db As New CompanyDatabase(), sdk As New clsMain(db.ConnectionString)
            Dim errors As New List(Of String)
            AddHandler sdk.eError, Sub(ex) errors.Add(ex.Message)

            Assert.False(sdk.TimbrarDocumentos("10", "otra-clave"))
            Assert.Equal("El password de él certificado es incorrecto ", errors.Single())
        End Using
    End Sub

    <Fact>
    Public Sub StampingFromTheConfigSessionReachesTheLicenceHelperOfTheRegistryFolderWhichRefuses()
        Using db As New CompanyDatabase(), erp = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\\Computación en Acción, SA CV\\LORLEREL I COMERCIAL SP")
            Dim before = erp.GetValue("DirectorioBase")
            erp.SetValue("DirectorioBase", AppDomain.CurrentDomain.BaseDirectory.TrimEnd(IO.Path.DirectorySeparatorChar))
            db.WriteConfig()
            Try
                Using sdk As New clsMain()
                    Dim errors As New List(Of String)
                    AddHandler sdk.eError, Sub(ex) errors.Add(ex.Message)

                    Assert.False(sdk.TimbrarDocumentos("10", "clave-csd"))
                    Assert.Equal("Ocurrio un error al generar el token: 'Sin licencia: no se emite token de timbrado para el RFC EMP010101AB1'", errors.Single())
                End Using
            Finally
                If before Is Nothing Then erp.DeleteValue("DirectorioBase") Else erp.SetValue("DirectorioBase", before)
            End Try
        End Using
    End Sub

End Class
