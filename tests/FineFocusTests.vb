' Each test drives the FineFocus window as a user would, on the stand-in driver FocusSim.Focuser,
' whose position and settings last for the whole run; the Sim handle reads them back.
Public Class FineFocusTests
    Implements IDisposable

    ''' <summary>
    ''' Registry key the window reads its driver and last direction from; each test writes it before
    ''' the window is built, so every test starts from known values.
    ''' </summary>
    Private Const Cle As String = "HKEY_CURRENT_USER\Software\MiteZo\FineFocus"
    Private Const Pilote As String = "FocusSim.Focuser"
    Private ReadOnly Sim As New ASCOM.DriverAccess.Focuser(Pilote)
    Private F As Global.FineFocus.FineFocus

    Private Sub Ouvrir(ByVal driver As String)
        ' As under a debugger, a control touched from another thread than the window's throws.
        Control.CheckForIllegalCrossThreadCalls = True
        Registry.SetValue(Cle, "Driver", driver)
        ' Resetting the last direction to "0" keeps a move from an earlier test from counting as a
        ' reversal; the backlash test relies on its first FocusOut not showing "Backlash".
        Registry.SetValue(Cle, "LastSens", "0")
        F = New Global.FineFocus.FineFocus()
        F.Show()
        ' Pumps the queued messages so the window has finished showing before any control is read.
        Application.DoEvents()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If F IsNot Nothing Then F.Close() : F.Dispose()
    End Sub

    Private Function C(Of T As Control)(ByVal nom As String) As T
        ' Searches nested controls too, such as those inside group boxes; an unknown name throws
        ' on the (0) index.
        Return CType(F.Controls.Find(nom, True)(0), T)
    End Function

    Private Sub Clic(ByVal nom As String)
        C(Of Button)(nom).PerformClick()
    End Sub

    ' Raises the button's MouseDown or MouseUp, as pressing or releasing it does.
    Private Sub Souris(ByVal nom As String, ByVal methode As String)
        ' OnMouseDown and OnMouseUp are protected, so they are reached by reflection; this raises
        ' the button's handlers without real mouse input.
        GetType(Control).GetMethod(methode, BindingFlags.Instance Or BindingFlags.NonPublic) _
            .Invoke(C(Of Button)(nom), {New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)})
    End Sub

    Private Shared Sub Attendre(ByVal condition As Func(Of Boolean))
        ' Waits on the UI thread, pumping messages about every 5 ms so the window's timers and
        ' handlers keep running; after 20 seconds the assertion fails the test.
        Dim fin As Date = Date.Now.AddSeconds(20)
        ' A running timer keeps Mono's DoEvents from waiting on an empty message queue.
        Dim reveil As New Timer With {.Interval = 10, .Enabled = True}
        Do Until condition()
            Assert.True(Date.Now < fin, "délai dépassé")
            Application.DoEvents() : Threading.Thread.Sleep(5)
        Loop
        reveil.Dispose()
    End Sub

    ' Answers the next modal dialog from inside its own loop.
    Private Shared Sub Repondre(ByVal reponse As Action(Of Form))
        ' Must be called before the click that opens the dialog, because ShowDialog blocks until
        ' the dialog closes. The timer ticks inside the dialog's own message loop, picks the last
        ' visible modal form and stops, so it answers exactly one dialog.
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               Dim d As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(x) x.Modal AndAlso x.Visible)
                               If d Is Nothing Then Return
                               t.Stop() : reponse(d)
                           End Sub
        t.Start()
    End Sub

    Private Sub Connecter()
        Clic("Connect")
        Attendre(Function() Sim.Link AndAlso C(Of Button)("FocusOut").Enabled AndAlso C(Of TextBox)("LabPosition").Text = Sim.Position.ToString)
    End Sub

    ' Sets the driver through Propriétés and its setup dialog.
    Private Sub Regler(ByVal absolu As Boolean, ByVal maxIncrement As Integer)
        Repondre(Sub(d)
                     CType(d.Controls.Find("Absolute", True)(0), CheckBox).Checked = absolu
                     CType(d.Controls.Find("MaxIncrement", True)(0), NumericUpDown).Value = maxIncrement
                     d.AcceptButton.PerformClick()
                 End Sub)
        ' Waits until Properties is enabled, so the click opens the setup dialog, which applies
        ' the values under the simulator's lock when OK is pressed.
        Attendre(Function() C(Of Button)("Properties").Enabled)
        Clic("Properties")
    End Sub

    Private Sub Arrete()
        ' Both the simulator and the window must be idle, so the next action starts from a settled
        ' state.
        Attendre(Function() Not Sim.IsMoving AndAlso C(Of Button)("ButtGo").Enabled)
    End Sub

    <Fact>
    Public Sub SansPiloteSeulLeBoutonASCOM()
        Ouvrir("Inconnu.Focuser")
        Assert.True(C(Of Button)("ASCOM").Visible)
        Assert.False(C(Of Button)("Connect").Visible)
        Assert.False(C(Of Button)("Properties").Visible)
        Assert.False(C(Of GroupBox)("GroupFoc").Visible)
    End Sub

    <Fact>
    Public Sub PiloteASCOMEnregistreLeChoixEtAnnulerGardeLePrecedent()
        Ouvrir("Inconnu.Focuser")
        Repondre(Sub(d)
                     ' The chooser lists only FocusSim.Focuser for the Focuser type; selecting it
                     ' and pressing OK returns that ID.
                     CType(d.Controls.Find("Pilotes", True)(0), ListBox).SelectedItem = Pilote
                     d.AcceptButton.PerformClick()
                 End Sub)
        Clic("ASCOM")
        Assert.Equal(Pilote, Registry.GetValue(Cle, "Driver", ""))
        Assert.StartsWith(Pilote, C(Of Label)("LabPilote").Text)
        Assert.True(C(Of Button)("Connect").Visible)

        ' Cancel makes the chooser return "", and the previously saved driver must stay.
        Repondre(Sub(d) d.CancelButton.PerformClick())
        Clic("ASCOM")
        Assert.Equal(Pilote, Registry.GetValue(Cle, "Driver", ""))
        Assert.StartsWith(Pilote, C(Of Label)("LabPilote").Text)
    End Sub

    <Fact>
    Public Sub ConnecterPuisDeconnecter()
        Ouvrir(Pilote)
        Assert.False(C(Of Button)("FocusOut").Enabled)
        Connecter()
        Attendre(Function() C(Of Label)("LabPilote").Text = Pilote & " (connecté)" AndAlso C(Of Button)("Connect").Text = "Déconnecter")
        Clic("Connect")
        ' No wait is needed: disconnecting takes effect within the click.
        Assert.False(Sim.Link)
        Assert.Equal(Pilote & " (déconnecté)", C(Of Label)("LabPilote").Text)
        Assert.Equal("Connecter", C(Of Button)("Connect").Text)
        Assert.False(C(Of Button)("FocusOut").Enabled)
        Assert.False(C(Of Button)("FocusIn").Enabled)
    End Sub

    <Fact>
    Public Sub FocusOutEtFocusInTantQueLeBoutonEstTenu()
        Ouvrir(Pilote)
        Connecter()
        Dim depart As Integer = Sim.Position
        Souris("FocusOut", "OnMouseDown")
        Attendre(Function() Sim.Position > depart + 50)
        Souris("FocusOut", "OnMouseUp")
        Arrete()
        Dim relache As Integer = Sim.Position
        Threading.Thread.Sleep(200)
        Assert.Equal(relache, Sim.Position)

        Souris("FocusIn", "OnMouseDown")
        Attendre(Function() Sim.Position < relache - 50)
        Souris("FocusIn", "OnMouseUp")
        Arrete()
    End Sub

    <Fact>
    Public Sub GoAtteintLaCibleEtLAffiche()
        Ouvrir(Pilote)
        Connecter()
        ' Positions carry over from earlier tests, so the target is taken relative to the current
        ' position.
        Dim cible As Integer = Sim.Position - 300
        C(Of TextBox)("PositionToGo").Text = cible.ToString
        Clic("ButtGo")
        Attendre(Function() Sim.Position = cible AndAlso C(Of TextBox)("LabPosition").Text = cible.ToString)
    End Sub

    <Fact>
    Public Sub StopArreteLeDeplacement()
        Ouvrir(Pilote)
        Connecter()
        ' At the default 1000 steps a second this move needs about five seconds, leaving time for
        ' Stop to land short of the target.
        Dim cible As Integer = Sim.Position + 5000
        C(Of TextBox)("PositionToGo").Text = cible.ToString
        Clic("ButtGo")
        Attendre(Function() Sim.IsMoving)
        Clic("ButStop")
        Arrete()
        Assert.True(Sim.Position < cible)
    End Sub

    <Fact>
    Public Sub ProprietesOuvreLeReglageDuPilote()
        Ouvrir(Pilote)
        Dim titre As String = Nothing
        Repondre(Sub(d)
                     titre = d.Text
                     d.CancelButton.PerformClick()
                 End Sub)
        Clic("Properties")
        Assert.Equal(Pilote, titre)
    End Sub

    <Fact>
    Public Sub FermerLaFenetreCoupeLaLiaison()
        Ouvrir(Pilote)
        Connecter()
        F.Close()
        Assert.False(Sim.Link)
    End Sub

    <Fact>
    Public Sub UneInversionAfficheBacklashEtEnregistreLeSens()
        Ouvrir(Pilote)
        Connecter()
        Souris("FocusOut", "OnMouseDown")
        ' LastSens was reset to "0", so the first move is not a reversal.
        Assert.NotEqual("Backlash", C(Of TextBox)("LabPosition").Text)
        Souris("FocusOut", "OnMouseUp")
        Assert.Equal("1", Registry.GetValue(Cle, "LastSens", ""))
        Arrete()

        Souris("FocusIn", "OnMouseDown")
        ' Pressing the opposite button after an outward move is a reversal.
        Assert.Equal("Backlash", C(Of TextBox)("LabPosition").Text)
        Souris("FocusIn", "OnMouseUp")
        Assert.Equal("-1", Registry.GetValue(Cle, "LastSens", ""))
        Arrete()
    End Sub

    <Fact>
    Public Sub UnGoPlusLoinQueMaxIncrementNeFaitQueMaxIncrement()
        Ouvrir(Pilote)
        Connecter()
        Dim depart As Integer = Sim.Position
        Regler(True, 100)
        Try
            C(Of TextBox)("PositionToGo").Text = (depart + 500).ToString
            Clic("ButtGo")
            Attendre(Function() Sim.Position <> depart AndAlso Not Sim.IsMoving AndAlso C(Of Button)("ButtGo").Enabled)
        Finally
            Regler(True, 10000)
        End Try
        Assert.Equal(depart + 100, Sim.Position)
    End Sub

    <Fact>
    Public Sub UneCibleNegativeRevientALaDerniereAcceptee()
        Ouvrir(Pilote)
        Dim aller As TextBox = C(Of TextBox)("PositionToGo")
        aller.Text = "123"
        ' No connection is needed: the text box itself rejects the negative value.
        aller.Text = "-5"
        Assert.Equal("123", aller.Text)
    End Sub

    <Fact>
    Public Sub UnFocuserRelatifAvanceEtCacheLaPosition()
        Ouvrir(Pilote)
        Connecter()
        Dim depart As Integer = Sim.Position
        Regler(False, 10000)
        Try
            Attendre(Function() Not C(Of GroupBox)("GroupPosition").Visible)
            Souris("FocusOut", "OnMouseDown")
            Attendre(Function() Sim.IsMoving)
            Souris("FocusOut", "OnMouseUp")
            Attendre(Function() Not Sim.IsMoving)
        Finally
            Regler(True, 10000)
        End Try
        ' In relative mode a move goes from the current position by at most MaxIncrement, so any
        ' outward press raises it.
        Assert.True(Sim.Position > depart)
    End Sub
End Class
