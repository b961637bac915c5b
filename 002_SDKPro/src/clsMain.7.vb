' Stamps documents through a late-bound object created from the CFDI3.clsMain ProgID, and offers
' company lookups and customer and supplier creation over K. TimbrarDocumentos checks the
' comma-separated IDs and the certificate password, reads the issuer RFC, and gets a token by
' running SDKPro.CommonRA.exe with that RFC while a thread started by LoadThread runs killIt. It
' then polls Token and TokenError once a second up to _TimeOutToken, stores the token and RFC on
' Xengine, and picks a stamping call for each document from its Anexo20Ver. The lookup methods
' build filter or SQL text for K, and CrearClienteYProveedor puts the company, customer and
' supplier inserts in one K transaction.
Imports SDKPro.Models.Pro

Partial Public Class clsMain
    Implements IDisposable

    ''' <summary>
    ''' Result becomes False only when something inside the Try throws; that exception goes out
    ''' through eError. A failure while stamping one document raises eError without throwing, so the
    ''' loop goes on to the next ID.
    ''' </summary>
    Public Function TimbrarDocumentos(ByVal AllIDs As String,
                                      ByVal CSDPassword As String) As Boolean

        Dim sMessage As String = String.Empty
        Dim sMessages As String = String.Empty
        Dim Result As Boolean = True

        Try

            ' This first pass only checks the IDs. For "12,abc" it throws on "abc" before any
            ' database read, so nothing is stamped unless every ID parses as a Long.
            For Each sDocumentID As String In AllIDs.Split(","c)
                Dim lngDocumentID As Long
                If Not Long.TryParse(sDocumentID, lngDocumentID) Then
                    Throw New Exception(String.Format("El ID '{0}' del comprobante no es valido.", sDocumentID)) With {.Source = "SDKPro.TimbrarDocumentos"}
                End If
            Next

            Dim CSDPasswordDB As String = LookUp("CSDPassword", "orgBusinessEntityCFD", "BusinessEntityID=" & Xengine.OwnedBusinessEntityID)

            ' The plain password from the caller is compared with the decrypted stored value. A
            ' mismatch throws before any token process starts.
            If Not CSDPassword = Xengine.DecryptString(CSDPasswordDB) Then
                Throw New Exception("El password de él certificado es incorrecto ") With {.Source = "SDKPro.TimbrarDocumentos"}
            End If

            _rfcToken = Xengine.DLookup("OfficialNumber", "orgBusinessEntityMainInfo", "BusinessEntityID=" & Xengine.OwnedBusinessEntityID)

            If String.IsNullOrEmpty(_rfcToken) Then
                Throw New Exception("No fue posible recuperar el RFCEmisor ") With {.Source = "SDKPro.TimbrarDocumentos"}
            End If

            ' The killIt thread must be running before RunExternalProcess, which aborts it through
            ' m_killThread once the output has been read.
            LoadThread()

            ' A token already held by this instance from an earlier call is reused, and no process
            ' is started. _rfcToken is non-empty here because of the check above, which
            ' RunExternalProcess needs before it does anything.
            If String.IsNullOrEmpty(Token) Then
                RunExternalProcess()
            End If

            Dim intContador As Integer = 0
            ' The loop exits once Token or TokenError is non-empty, or once the counter reaches
            ' _TimeOutToken. With _TimeOutToken = 30 and neither value set, it sleeps 30 times,
            ' about 30 seconds.
            While Not (Not String.IsNullOrEmpty(Token) Or Not String.IsNullOrEmpty(TokenError) Or intContador >= _TimeOutToken)
                Threading.Thread.Sleep(1000)
                intContador += 1
            End While

            ' The error text is checked before the timeout, so a reported token error gives its
            ' own message.
            If Not String.IsNullOrEmpty(_tokenError) Then
                Throw New Exception("Ocurrio un error al generar el token: '" & _tokenError & "'") With {.Source = "SDKPro.TimbrarDocumentos"}
            End If

            If intContador = _TimeOutToken Then
                Throw New Exception("El tiempo de espera súpero el límite en la generación del token") With {.Source = "SDKPro.TimbrarDocumentos"}
            End If

            ' Both values are trimmed and placed on Xengine before the CFDI3 object is created.
            ' The object then gets Xengine as XengineLib.
            Xengine.ComercialDLL_Token = _token.Trim()
            Xengine.ComercialDLL_TokenRFC = _rfcToken.Trim()

            Xengine.UserID = 1
            ' CreateObject binds by ProgID at run time, so each member used on CFDI3 is resolved
            ' only when its line runs.
            Dim CFDI3 = CreateObject("CFDI3.clsMain")
            CFDI3.XengineLib = Xengine
            CFDI3.SoftwareType = SoftwareTypes.SDK_Comercial
            CFDI3.SoftwareName = "SDKComercialSP"
            CFDI3.SoftwareVersion = "5.0.0"
            CFDI3.CFDIBusinessEntityID = Xengine.DlookupValue("CFDIBusinessEntityID", "orgBusinessEntityCFD", "BusinessEntityID=" & Xengine.OwnedBusinessEntityID)
            CFDI3.DocumentType = 5
            CFDI3.AllIDs = AllIDs

            ' OnTest comes through Datalayer.dlookup and is passed through Getvalue before it is
            ' assigned.
            CFDI3.TestMode = Xengine.Getvalue(Xengine.Datalayer.dlookup("OnTest", "orgBusinessEntityCFD", "BusinessEntityID=" & Xengine.OwnedBusinessEntityID))
            CFDI3.ShowProgress = False
            CFDI3.ShowMsg = False
            CFDI3.SDKMode = True

            ' The same configured CFDI3 object is reused for every ID, and none of its properties
            ' change between iterations.
            Dim ArrayAllIDs As New List(Of String)(AllIDs.Split(","c))

            For Each CreditNoteID As String In ArrayAllIDs
                ' The stored version picks the call: "3.3" goes to SDKTimbrar33 and "4.0" to
                ' SDKTimbrar40. Any other value, including an empty lookup, raises eError and
                ' moves on.
                Select Case LookUp("Anexo20Ver", "docDocumentCFD", "DocumentID=" & Long.Parse(CreditNoteID))

                    Case "3.3"

                        If Not CFDI3.SDKTimbrar33 Then
                            RaiseEvent eError(New Exception(String.Format("Error al momento de timbrar el documento ID{0}:", CreditNoteID) & vbCrLf &
                                CFDI3.CFDRespuestaError & "," & CFDI3.Trace) With {.Source = "XengineLib.TimbrarDocumentos"})
                        End If

                    Case "4.0"

                        If Not CFDI3.SDKTimbrar40 Then
                            RaiseEvent eError(New Exception(String.Format("Error al momento de timbrar el documento ID{0}:", CreditNoteID) & vbCrLf &
                                CFDI3.CFDRespuestaError & "," & CFDI3.Trace) With {.Source = "XengineLib.TimbrarDocumentos"})
                        End If

                    Case Else
                        RaiseEvent eError(New Exception(String.Format("La versión del comprobante ID{0} no es valida.", CreditNoteID)))

                End Select

            Next

            ' After the loop, a CFDStatusID of -1 on the shared object turns CFDRespuestaError
            ' into a thrown exception, so the method returns False.
            If CFDI3.CFDStatusID = -1 Then
                Throw New Exception(CFDI3.CFDRespuestaError) With {.Source = "XengineLib.TimbrarDocumentos"}
            End If

            ' All of AllIDs is joined into the filter. For a single ID such as 15 the filter is
            ' DocumentID=15, and any stored status error for that document is thrown.
            Dim CFDStatusError As String = LookUp("CFDStatusError", "docDocumentCFD", "DocumentID=" & AllIDs)
            If Not String.IsNullOrEmpty(CFDStatusError) Then
                Throw New Exception(LookUp("CFDStatusError", "docDocumentCFD", "DocumentID=" & AllIDs)) With {.Source = "XengineLib.TimbrarDocumentos"}
            End If

            CFDI3 = Nothing

        Catch ex As Exception
            Result = False
            RaiseEvent eError(ex)
        End Try
        Return Result
    End Function

    ' Propiedades
    Public ReadOnly Property Token As String
        Get
            Return Me._token
        End Get
    End Property

    Public ReadOnly Property TokenError As String
        Get
            Return Me._tokenError
        End Get
    End Property

    Public WriteOnly Property RfcToken As String
        Set(value As String)
            _rfcToken = value
        End Set
    End Property

    Public ReadOnly Property LicenseType As String
        Get
            Return Me._LicenseType
        End Get
    End Property

    ''' <summary>
    ''' The thread is kept in m_killThread so that RunExternalProcess can abort it after the token
    ''' has been read.
    ''' </summary>
    Public Sub LoadThread()
        Dim delegado As New Threading.ThreadStart(AddressOf killIt)
        m_killThread = New Threading.Thread(delegado)
        m_killThread.Start()
    End Sub

    ''' <summary>
    ''' Runs only when _rfcToken is non-empty, and passes it as the program's argument. Standard
    ''' output is read to the end and becomes _token, then standard error becomes _tokenError, both
    ''' trimmed. m_killHim stays True while the process runs.
    ''' </summary>
    Public Sub RunExternalProcess()

        If Not String.IsNullOrEmpty(_rfcToken) Then

            m_killHim = True

            Dim MyProcess As New Process()

            Dim commands As New ProcessStartInfo(Me._ApplicationPath & "\SDKPro.CommonRA.exe", _rfcToken)
            commands.UseShellExecute = False
            commands.RedirectStandardOutput = True
            commands.RedirectStandardError = True
            commands.CreateNoWindow = True
            MyProcess.StartInfo = commands
            MyProcess.Start()
            Dim myStreamReader As System.IO.StreamReader = MyProcess.StandardOutput
            Dim myStreamReaderError As System.IO.StreamReader = MyProcess.StandardError
            'reading error streams
            Me._token = myStreamReader.ReadToEnd().Trim()
            Me._tokenError = myStreamReaderError.ReadToEnd().Trim()
            myStreamReader.Close()
            myStreamReaderError.Close()
            MyProcess.Close()

            m_killHim = False
            ' This relies on m_killThread having been set by LoadThread.
            m_killThread.Abort()

        End If

    End Sub

    ''' <summary>
    ''' Runs the same executable with no argument. Its trimmed standard output becomes _LicenseType;
    ''' standard error is read but not kept.
    ''' </summary>
    Private Sub GetLicense()
        Dim MyProcess As New Process()

        Dim commands As New ProcessStartInfo(Me._ApplicationPath & "\SDKPro.CommonRA.exe")
        commands.UseShellExecute = False
        commands.RedirectStandardOutput = True
        commands.RedirectStandardError = True
        commands.CreateNoWindow = True
        MyProcess.StartInfo = commands
        MyProcess.Start()


        Dim myStreamReader As System.IO.StreamReader = MyProcess.StandardOutput
        Dim myStreamReaderError As System.IO.StreamReader = MyProcess.StandardError
        Me._LicenseType = myStreamReader.ReadToEnd().Trim()
        myStreamReader.Close()
        myStreamReaderError.Close()
        MyProcess.Close()

    End Sub

    ''' <summary>
    ''' Calls GetLicense, then polls LicenseType once a second until it is non-empty or
    ''' _TimeOutToken tries have passed. The value found is left in the LicenseType property.
    ''' </summary>
    Private Function ObtenerLicencia() As String
        Dim Result As String = String.Empty
        Try

            GetLicense()

            Dim Counter As Integer = 0
            While Not (Not String.IsNullOrEmpty(LicenseType) Or Counter >= _TimeOutToken)
                Threading.Thread.Sleep(1000)
                Counter += 1
            End While

        Catch ex As Exception
            Result = ""
        End Try

        Return Result

    End Function

    Public Sub MessageHandler(ByVal msg As String)
        RaiseEvent eMessage(msg)
    End Sub

    ''' <summary>
    ''' Sends the title and the current and max counts to eProgress subscribers unchanged.
    ''' </summary>
    Public Sub ProgressHandler(ByVal title As String, ByVal current As Long, ByVal max As Long)
        RaiseEvent eProgress(title, current, max)
    End Sub

    ''' <summary>
    ''' Any exception rolls back the whole transaction and is thrown again, so callers see failure
    ''' as an exception rather than as a False return.
    ''' </summary>
    Public Function CrearClienteYProveedor(ByVal objEmpresa As Models.Pro.BusinessEntity, ByRef IDEmpresa As Long) As Boolean
        Dim Result = True
        Try
            K.BeginTransaction()

            ' IDEmpresa is first set from this lookup, then passed to CrearEmpresa. Its value is
            ' then used as BusinessEntityID for both the customer and the supplier.
            IDEmpresa = ObtenerIDEmpresaPorCodigo(objEmpresa.BusinessEntityKey)

            ' An empty key skips the duplicate check. If CrearEmpresa returns False, neither
            ' record is created, and the method still commits and returns True.
            If IDEmpresa > 0 And objEmpresa.BusinessEntityKey <> "" Then
                Throw New Exception("La empresa con el código: " + objEmpresa.BusinessEntityKey + " ya existe en el sistema!") With {.Source = "SDKPro.CrearCliente"}
            Else
                If CrearEmpresa(objEmpresa, IDEmpresa) Then
                    Dim Client = CrearCliente()
                    With Client
                        .OwnedBusinessEntityID = Xengine.OwnedBusinessEntityID
                        .BusinessEntityID = IDEmpresa
                        .CustomerTypeID = 1

                        .CurrencyID = GetDefaultParameter("CurrencyID")

                        .CreatedBy = Xengine.UserID
                        .TaxTypeID = 5

                        .CreatedOn = Now
                        .SalesUp = True

                        .CreatedOn = Now
                        .CreditLimit = objEmpresa.CreditLimit

                        ' A validation failure throws the object's ExceptionValidation, which also
                        ' rolls back the company insert made earlier in the transaction.
                        If .IsValidData Then
                            .Insert()
                        Else
                            Throw .ExceptionValidation
                        End If
                    End With

                    ' The supplier gets the same company ID, default currency, tax type and credit
                    ' limit as the customer.
                    Dim Supplier = CrearProveedor()

                    With Supplier
                        .OwnedBusinessEntityID = Xengine.OwnedBusinessEntityID
                        .BusinessEntityID = IDEmpresa
                        .CurrencyID = GetDefaultParameter("CurrencyID")
                        .CreatedBy = Xengine.UserID
                        .TaxTypeID = 5

                        .CreditLimit = objEmpresa.CreditLimit
                        .CreatedOn = Now
                        If .IsValidData Then
                            .Insert()
                        Else
                            Throw .ExceptionValidation
                        End If
                    End With

                End If

            End If
            K.CommitTransaction()
        Catch ex As Exception
            K.RollBackTransaction()
            Result = False
            Throw ex
        End Try
        Return Result
    End Function

    Public Function ObtenerDireccionPorIDEmpresa(ByVal BusinessEntityID As Long) As OrgAddress
        Dim Result As OrgAddress = Nothing
        ' The filter has no IsMainAddress condition, unlike ObtenerDireccionPrincipalPorIDEmpresa.
        Result = K.GetCatalogItem(Of OrgAddress)("BusinessEntityID=" & BusinessEntityID)
        Return Result
    End Function

    Public Function ObtenerListaDireccion(ByVal Filtros As String) As List(Of OrgAddress)
        ' Filtros is passed to K unchanged as the filter text.
        Return K.GetCatalogList(Of OrgAddress)(Filtros)
    End Function
    Public Function ObtenerDireccionPrincipalPorIDEmpresa(ByVal BusinessEntityID As Long) As OrgAddress
        Dim Result As OrgAddress = Nothing
        Result = K.GetCatalogItem(Of OrgAddress)("IsMainAddress=1 AND BusinessEntityID=" & BusinessEntityID)
        Return Result
    End Function

    Public Function ObtenerEmpresaPorCodigo(ByVal BusinessEntityKey As String) As BusinessEntity
        Dim Result As BusinessEntity = Nothing
        ' Single quotes are doubled so the key fits in the quoted literal: O'Neil becomes
        ' 'O''Neil'.
        Result = K.GetCatalogItem(Of BusinessEntity)("BusinessEntityKey='" & Replace(BusinessEntityKey, "'", "''") & "'")
        Return Result
    End Function

    Public Function ObtenerIDEmpresaPorRFC(ByVal RFC As String) As Long

        Dim Result As Long

        Try

            ' The BusinessEntityID of the first row is returned. Result stays 0 when there is no
            ' row, and it is set to 0 on any error.
            Dim dtDatos = K.GetDataTable("select BusinessEntityID from orgBusinessEntityMainInfo where OfficialNumber='" & Replace(RFC, "'", "''") & "'")
            If dtDatos.Rows.Count > 0 Then
                Result = dtDatos.Rows(0)("BusinessEntityID")
            End If

        Catch ex As Exception
            Result = 0
        End Try

        Return Result

    End Function

    Public Function ObtenerIDEmpresaPorCodigo(ByVal BusinessEntityKey As String) As Long

        Dim Result As Long

        Try

            ' Same pattern as the RFC lookup, but matched on BusinessEntityKey in
            ' orgBusinessEntity.
            Dim dtDatos = K.GetDataTable("select BusinessEntityID from orgBusinessEntity where BusinessEntityKey='" & Replace(BusinessEntityKey, "'", "''") & "'")
            If dtDatos.Rows.Count > 0 Then
                Result = dtDatos.Rows(0)("BusinessEntityID")
            End If

        Catch ex As Exception
            Result = 0
        End Try

        Return Result

    End Function

    Public Function BuscarOwnedBusinessEntityPorNombre(ByVal OfficialName As String) As Long

        Dim Result As Long

        Try

            Dim SQL As String = "select orgBusinessEntity.BusinessEntityID "
            SQL = SQL & "from orgBusinessEntity "
            ' Only rows with a non-zero IsOwned are matched; the first match's ID is returned, or
            ' 0.
            SQL = SQL & "where orgBusinessEntity.IsOwned <> 0 and orgBusinessEntity.OfficialName='" & Replace(OfficialName, "'", "''") & "'"

            Dim dtDatos = K.GetDataTable(SQL)
            If dtDatos.Rows.Count > 0 Then
                Result = dtDatos.Rows(0)("BusinessEntityID")
            End If

        Catch ex As Exception
            Result = 0
        End Try

        Return Result

    End Function


End Class
