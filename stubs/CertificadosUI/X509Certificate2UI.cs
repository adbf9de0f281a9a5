// Stand-in for Windows' certificate selection dialog (X509Certificate2UI of System.Security.dll),
// which Mono does not implement: a plain WinForms dialog with the one member that LorroRa calls.
// It is compiled into the part on builds that are not for Windows, where a type of the project's
// own sources takes precedence over the library's, so the calls stay as written.
using System.Windows.Forms;

namespace System.Security.Cryptography.X509Certificates
{
    internal sealed class X509Certificate2UI
    {
        /// <summary>
        /// Shows the certificates in a modal dialog, the first one selected. Aceptar returns the
        /// chosen ones; Cancelar or closing the window returns an empty collection.
        /// </summary>
        public static X509Certificate2Collection SelectFromCollection(X509Certificate2Collection certificates, string title, string message, X509SelectionFlag selectionFlag)
        {
            ListView lista = new ListView { Dock = DockStyle.Fill, View = View.Details, FullRowSelect = true, HideSelection = false, MultiSelect = selectionFlag == X509SelectionFlag.MultiSelection };
            foreach (string columna in new[] { "Emitido para", "Emitido por", "Número de serie", "Caduca" })
                lista.Columns.Add(columna, 140);
            foreach (X509Certificate2 cert in certificates)
                lista.Items.Add(new ListViewItem(new[] { cert.Subject, cert.Issuer, cert.SerialNumber, cert.NotAfter.ToShortDateString() }) { Tag = cert });
            if (lista.Items.Count > 0)
                lista.Items[0].Selected = true;

            Button aceptar = new Button { Text = "Aceptar", DialogResult = DialogResult.OK };
            Button cancelar = new Button { Text = "Cancelar", DialogResult = DialogResult.Cancel };
            FlowLayoutPanel botones = new FlowLayoutPanel { Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, AutoSize = true };
            botones.Controls.AddRange(new Control[] { cancelar, aceptar });

            X509Certificate2Collection elegidos = new X509Certificate2Collection();
            using (Form dialogo = new Form { Text = title, Width = 600, Height = 300, StartPosition = FormStartPosition.CenterScreen, AcceptButton = aceptar, CancelButton = cancelar })
            {
                // Docking is laid out from the last control added, so the list fills what is left.
                dialogo.Controls.AddRange(new Control[] { lista, botones, new Label { Text = message, Dock = DockStyle.Top } });
                if (dialogo.ShowDialog() == DialogResult.OK)
                    foreach (ListViewItem elegido in lista.SelectedItems)
                        elegidos.Add((X509Certificate2)elegido.Tag);
            }
            return elegidos;
        }
    }
}
