' Stand-in for the licence server that PdfNet.ProgLlamante creates with
' CreateObject("NotarLicenciaVb.ClsLicenciavb"). Written here, not the real component.
' It always refuses: no key is accepted and asking for one does nothing.
Namespace NotarLicenciaVb
    Public Class ClsLicenciavb
        Public Property mTipoProgramaLlamante As String

        Public Function validarContraClave() As Boolean
            Return False
        End Function

        Public Sub SolicitarClave()
        End Sub
    End Class
End Namespace
