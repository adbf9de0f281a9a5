' Stand-in for the licence agent that PdfNetLicControlador creates with
' CreateObject("Lorvivex.LicenseManagementSystem.ObmezaAgentWrapper20.Main.AgentWrapper20").
' Written here, not the real component. It always refuses: every answer's Response is False.
Namespace Lorvivex.LicenseManagementSystem.ObmezaAgentWrapper20.Main
    Public Class AgentWrapper20
        Public Function InvokeFunction(ByVal nombreMetodo As String, ByVal parametros As String()) As Respuesta
            Return New Respuesta()
        End Function
    End Class

    Public Class Respuesta
        Public ReadOnly Property Response As Boolean = False
    End Class
End Namespace
