' Stand-in for the ASCOM Platform's ASCOM.DriverAccess.Focuser and for its driver, which
' here is a simulated focuser: the platform needs Windows COM and its drivers drive a device.
' The one driver ID it provides is FocusSim.Focuser; any other ID throws, as an unregistered
' driver does. Its settings, link and position belong to the driver ID for the whole process,
' so every Focuser made for it drives the same simulator. A move takes time at its speed.

Namespace DriverAccess

    Public Class Focuser
        Implements IDisposable

        Friend Const SimID As String = "FocusSim.Focuser"

        Private Shared ReadOnly Sim As New Object
        Private Shared ReadOnly Horloge As Stopwatch = Stopwatch.StartNew()
        Private Shared FLink As Boolean = False
        Private Shared FAbsolute As Boolean = True
        Private Shared FMaxIncrement As Integer = 10000
        Private Shared FMaxStep As Integer = 50000
        Private Shared FVitesse As Integer = 1000 ' pas par seconde
        Private Shared Pos As Double = 25000
        Private Shared Cible As Double = 25000
        Private Shared Derniere As Double = 0

        Public Sub New(ByVal id As String)
            If id <> SimID Then Throw New ArgumentException("Pilote ASCOM non enregistré : " & id)
        End Sub

        Public Property Link() As Boolean
            Get
                Return FLink
            End Get
            Set(ByVal value As Boolean)
                FLink = value
            End Set
        End Property

        Public ReadOnly Property Absolute() As Boolean
            Get
                Return FAbsolute
            End Get
        End Property

        Public ReadOnly Property MaxIncrement() As Integer
            Get
                Return FMaxIncrement
            End Get
        End Property

        Public ReadOnly Property Position() As Integer
            Get
                SyncLock Sim
                    Avancer()
                    If Not FAbsolute Then Throw New InvalidOperationException("Position : focuser relatif")
                    Return CInt(Pos)
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property IsMoving() As Boolean
            Get
                SyncLock Sim
                    Avancer()
                    Return Pos <> Cible
                End SyncLock
            End Get
        End Property

        ' Absolu : va à la position value ; relatif : se déplace de value pas, MaxIncrement au plus.
        Public Sub Move(ByVal value As Integer)
            SyncLock Sim
                Avancer()
                If Not FAbsolute Then value = CInt(Pos) + Math.Max(-FMaxIncrement, Math.Min(FMaxIncrement, value))
                Cible = Math.Max(0, Math.Min(FMaxStep, value))
            End SyncLock
        End Sub

        Public Sub Halt()
            SyncLock Sim
                Avancer()
                Cible = Pos
            End SyncLock
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            FLink = False
        End Sub

        ' Brings the simulated position up to now; throws while the link is down.
        Private Shared Sub Avancer()
            If Not FLink Then Throw New InvalidOperationException("Focuser non connecté")
            Dim t As Double = Horloge.Elapsed.TotalSeconds
            Dim pas As Double = FVitesse * (t - Derniere)
            Derniere = t
            If Math.Abs(Cible - Pos) <= pas Then Pos = Cible Else Pos += Math.Sign(Cible - Pos) * pas
        End Sub

        Public Sub SetupDialog()
            Dim f As New Form With {.Text = SimID, .FormBorderStyle = FormBorderStyle.FixedDialog, .MaximizeBox = False, .MinimizeBox = False,
                                    .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .StartPosition = FormStartPosition.CenterScreen}
            Dim t As New TableLayoutPanel With {.ColumnCount = 2, .AutoSize = True, .Padding = New Padding(8)}
            Dim abs As New CheckBox With {.Name = "Absolute", .Text = "Absolu", .Checked = FAbsolute, .AutoSize = True}
            t.Controls.Add(abs) : t.SetColumnSpan(abs, 2)
            Dim inc As NumericUpDown = Champ(t, "MaxIncrement", FMaxIncrement)
            Dim max As NumericUpDown = Champ(t, "MaxStep", FMaxStep)
            Dim vit As NumericUpDown = Champ(t, "Vitesse", FVitesse)
            Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
            Dim annuler As New Button With {.Text = "Annuler", .DialogResult = DialogResult.Cancel}
            t.Controls.Add(ok) : t.Controls.Add(annuler)
            f.Controls.Add(t) : f.AcceptButton = ok : f.CancelButton = annuler
            If f.ShowDialog() = DialogResult.OK Then
                SyncLock Sim
                    FAbsolute = abs.Checked : FMaxIncrement = CInt(inc.Value) : FMaxStep = CInt(max.Value) : FVitesse = CInt(vit.Value)
                End SyncLock
            End If
            f.Dispose()
        End Sub

        Private Shared Function Champ(ByVal t As TableLayoutPanel, ByVal nom As String, ByVal valeur As Integer) As NumericUpDown
            Dim n As New NumericUpDown With {.Name = nom, .Minimum = 1, .Maximum = 1000000, .Value = valeur}
            t.Controls.Add(New Label With {.Text = nom, .AutoSize = True, .Anchor = AnchorStyles.Left})
            t.Controls.Add(n)
            Return n
        End Function
    End Class
End Namespace
