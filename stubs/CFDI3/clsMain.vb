' Stand-in for the desktop ERP's COM server CFDI3.clsMain, which stamps CFDI documents through a
' PAC. CreateObject("CFDI3.clsMain") finds it by its full name. No PAC can be reached from here:
' each stamping call checks what the caller set up and then fails with the reason in
' CFDRespuestaError, recording the failure on the document's docDocumentCFD row.
Imports System.Runtime.InteropServices

Namespace CFDI3

    Public Enum SoftwareTypes
        SDK_Comercial = 1
    End Enum

    <ProgId("CFDI3.clsMain")>
    Public Class clsMain
        Public Property XengineLib As Object
        Public Property SoftwareType As SoftwareTypes
        Public Property SoftwareName As String
        Public Property SoftwareVersion As String
        Public Property CFDIBusinessEntityID As Long
        Public Property DocumentType As Integer
        Public Property AllIDs As String
        Public Property TestMode As Boolean
        Public Property ShowProgress As Boolean
        Public Property ShowMsg As Boolean
        Public Property SDKMode As Boolean
        Public Property CFDRespuestaError As String = ""
        Public Property Trace As String = ""
        Public Property CFDStatusID As Integer

        Public Function SDKTimbrar33() As Boolean
            Return Timbrar("3.3")
        End Function

        Public Function SDKTimbrar40() As Boolean
            Return Timbrar("4.0")
        End Function

        Private Function Timbrar(version As String) As Boolean
            Trace = String.Format("CFDI {0} IDs {1} modo prueba {2}", version, AllIDs, TestMode)
            If XengineLib Is Nothing Then
                CFDRespuestaError = "No se asignó XengineLib."
            ElseIf String.IsNullOrEmpty(CStr(XengineLib.ComercialDLL_Token)) Then
                CFDRespuestaError = "No hay token de timbrado."
            Else
                CFDRespuestaError = "No hay servicio de timbrado (PAC) disponible."
            End If
            CFDStatusID = -1
            If XengineLib IsNot Nothing AndAlso XengineLib.DataLayer IsNot Nothing AndAlso Not String.IsNullOrEmpty(AllIDs) Then
                For Each id In AllIDs.Split(","c)
                    XengineLib.DataLayer.ExecuteNonQuery("UPDATE docDocumentCFD SET CFDStatusError = @p0 WHERE DocumentID = @p1", CFDRespuestaError, CLng(id))
                Next
            End If
            Return False
        End Function
    End Class

End Namespace
