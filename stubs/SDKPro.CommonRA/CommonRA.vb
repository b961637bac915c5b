' Stand-in for SDKPro.CommonRA.exe, the ERP's licence and stamping-token helper, as an installation
' that holds no licence. Without arguments it writes the licence type to standard output
' ("sinlicencia", which SDKPro refuses); with an RFC it issues no token and writes why to
' standard error.
Module CommonRA
    Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.Out.Write("sinlicencia")
            Return 0
        End If
        Console.Error.Write("Sin licencia: no se emite token de timbrado para el RFC " & args(0))
        Return 1
    End Function
End Module
