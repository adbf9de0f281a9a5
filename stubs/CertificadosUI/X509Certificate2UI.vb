' Stand-in for Windows' certificate selection dialog (X509Certificate2UI of System.Security.dll),
' which Mono does not implement: a plain WinForms dialog with the one member that SoltaNor and
' RalraNix call. It is compiled into the part on builds that are not for Windows, where a type of
' the project's own sources takes precedence over the library's, so the calls stay as written.
Imports System.Windows.Forms

Namespace Global.System.Security.Cryptography.X509Certificates

    Friend NotInheritable Class X509Certificate2UI

        ''' <summary>
        ''' Shows the certificates in a modal dialog, the first one selected. Aceptar returns the
        ''' chosen ones; Cancelar or closing the window returns an empty collection.
        ''' </summary>
        Public Shared Function SelectFromCollection(ByVal certificates As X509Certificate2Collection, ByVal title As String, ByVal message As String, ByVal selectionFlag As X509SelectionFlag) As X509Certificate2Collection
            Dim lista As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .HideSelection = False, .MultiSelect = selectionFlag = X509SelectionFlag.MultiSelection}
            For Each columna As String In {"Emitido para", "Emitido por", "Número de serie", "Caduca"}
                lista.Columns.Add(columna, 140)
            Next
            For Each cert As X509Certificate2 In certificates
                lista.Items.Add(New ListViewItem({cert.Subject, cert.Issuer, cert.SerialNumber, cert.NotAfter.ToShortDateString()}) With {.Tag = cert})
            Next
            If lista.Items.Count > 0 Then lista.Items(0).Selected = True

            Dim aceptar As New Button With {.Text = "Aceptar", .DialogResult = DialogResult.OK}
            Dim cancelar As New Button With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel}
            Dim botones As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .AutoSize = True}
            botones.Controls.AddRange({cancelar, aceptar})

            Dim elegidos As New X509Certificate2Collection()
            Using dialogo As New Form With {.Text = title, .Width = 600, .Height = 300, .StartPosition = FormStartPosition.CenterScreen, .AcceptButton = aceptar, .CancelButton = cancelar}
                ' Docking is laid out from the last control added, so the list fills what is left.
                dialogo.Controls.AddRange({lista, botones, New Label With {.Text = message, .Dock = DockStyle.Top}})
                If dialogo.ShowDialog() = DialogResult.OK Then
                    For Each elegido As ListViewItem In lista.SelectedItems
                        elegidos.Add(CType(elegido.Tag, X509Certificate2))
                    Next
                End If
            End Using
            Return elegidos
        End Function

    End Class

End Namespace
