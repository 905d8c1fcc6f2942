' Stand-in for the ASCOM Platform's ASCOM.Utilities.Chooser: a modal dialog that lists the
' drivers of one device type that the stand-in provides (see Focuser.vb) and returns the
' chosen driver ID, or "" when it is cancelled or closed.

Namespace Utilities

    Public Class Chooser
        Public Property DeviceType As String = ""

        Public Function Choose(ByVal currentID As String) As String
            Dim f As New Form With {.Text = "Choix du pilote ASCOM " & DeviceType, .FormBorderStyle = FormBorderStyle.FixedDialog, .MaximizeBox = False,
                                    .MinimizeBox = False, .ClientSize = New Drawing.Size(256, 130), .StartPosition = FormStartPosition.CenterScreen}
            Dim liste As New ListBox With {.Name = "Pilotes", .Location = New Drawing.Point(8, 8), .Size = New Drawing.Size(240, 80)}
            If DeviceType = "Focuser" Then liste.Items.Add(DriverAccess.Focuser.SimID)
            liste.SelectedItem = currentID
            Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Drawing.Point(92, 98)}
            Dim annuler As New Button With {.Text = "Annuler", .DialogResult = DialogResult.Cancel, .Location = New Drawing.Point(173, 98)}
            f.Controls.AddRange({liste, ok, annuler})
            f.AcceptButton = ok : f.CancelButton = annuler
            Choose = ""
            If f.ShowDialog() = DialogResult.OK AndAlso liste.SelectedItem IsNot Nothing Then Choose = CStr(liste.SelectedItem)
            f.Dispose()
        End Function
    End Class
End Namespace
